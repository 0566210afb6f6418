using System.Text.Json.Serialization;
using System.Xml.Serialization;

namespace GarmeRen
{
    /// <summary>
    /// Clase que implementa la zona de los datos de entidad de un CAPA
    /// </summary>
    public sealed class CapaEntity
    {
        /// <summary>
        /// ID de la entidad, para trazabilidad y referencia en otras entidades, etc
        /// </summary>
        public long IdPP { get; init; }

        /// <summary>
        /// Indice del vector de vertices del vertice 0 del triangulo
        /// </summary>
        public int V0 { get; init; }

        /// <summary>
        /// Indice del vector de vertices del vertice 1 del triangulo
        /// </summary>
        public int V1 { get; init; }

        /// <summary>
        /// Indice del vector de vertices del vertice 2 del triangulo
        /// </summary>
        public int V2 { get; init; }

        /// <summary>
        /// Valor ARGB del color
        /// </summary>
        public int ColorArgb { get; set; }

        /// <summary>
        /// Area proyectada en la proyección en el grupo CAPA
        /// </summary>
        public double Area { get; init; }

        /// <summary>
        /// Espesor medio de los tres espesores de los vértices del triangulo
        /// </summary>
        public double AverageThickness { get; init; }

        /// <summary>
        /// Densidad media que se puede extraer de los campos de la entidad si se ha discrimnado
        /// </summary>
        public double Density { get; init; }

        /// <summary>
        /// Volumen calculado como área por espesor medio
        /// </summary>
        public double EvaluationVolume => Area * AverageThickness;

        /// <summary>
        /// Peso calculado al aplicar la densidad media al volumen calculado
        /// </summary>
        public double EvaluationWeight => EvaluationVolume * Density;

        /// <summary>
        /// Indica si la entidad está activa o no
        /// </summary>
        public bool Active { get; set; } = true;

        /// <summary>
        /// Array de valores asociados a la entidad obtenidos del DataSource
        /// </summary>
        public object[] Values { get; init; } = [];
    }
}
