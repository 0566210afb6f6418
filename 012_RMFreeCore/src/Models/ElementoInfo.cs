/*
 * Holds element metadata; Display gives "Cu (%)" for Nombre "Cu" and Unidad "%", and just Nombre
 * when Unidad is blank.
 */
namespace RMFreeCore.Models
{
    public sealed class ElementoInfo
    {
        public int Elemento { get; set; }
        public string Nombre { get; set; } = "";
        public string Unidad { get; set; } = "";

        // Display automatico
        public string Display =>
            string.IsNullOrWhiteSpace(Unidad) ? Nombre : $"{Nombre} ({Unidad})";
        public bool Tabla { get; set; }        // Tabla
        public bool Calculo { get; set; }        // Calculo

        public string Colores { get; set; } = "";   // Colores

        public int Orden { get; set; }          // Orden
        public int Decimales { get; set; }      // Ndecim
    }

}
