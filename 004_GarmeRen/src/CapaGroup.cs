using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Text.Json.Serialization;

namespace GarmeRen
{
    /// <summary>
    /// Clas que implementa todo lo necesario para guardar un grupo CAPA, incluye vertices y entidades
    /// </summary>
    public sealed class CapaGroup : IEntityGroup
    {
        /// <summary>
        /// Group name; defaults to empty rather than null, so it can be read without a null check.
        /// </summary>
        public string Name { get; set; } = "";

        /// <summary>
        /// Id and name of the calculation this group belongs to.
        /// </summary>
        public long CalculationId { get; set; }
        public string CalculationName { get; set; } = "";

        /// <summary>
        /// Variant of the CAPA group.
        /// </summary>
        public CapaVariant Variant { get; set; }

        /// <summary>
        /// Visible, Active and Deleted are independent flags; a group starts visible and active and
        /// not deleted.
        /// </summary>
        public bool Visible { get; set; } = true;
        public bool Active { get; set; } = true;
        public bool Deleted { get; set; }
        /// <summary>
        /// Default fill colour as ARGB, alpha FF; unchecked is needed because the value does not
        /// fit in a signed int.
        /// </summary>
        public int ColorArgb { get; set; } = unchecked((int)0xFFDAA520);
        /// <summary>
        /// Opacity from 0 to 1; the default of 1 means fully opaque.
        /// </summary>
        public double Opacity { get; set; } = 1.0;
        public bool UseFixedSideColor { get; set; }
        /// <summary>
        /// Used only when UseFixedSideColor is set; same unchecked ARGB cast as ColorArgb.
        /// </summary>
        public int SideColorArgb { get; set; } = unchecked((int)0xFF808080);
        public bool ExteriorOnly { get; set; }
        /// <summary>
        /// Draw size as a percentage, so 100 means full size.
        /// </summary>
        public double DrawSizePercent { get; set; } = 100.0;
        public bool SmoothSurfaces { get; set; } = true;

        /// <summary>
        /// Definición de campos de los que se encuentren en la entidad
        /// </summary>
        public List<BlockFieldDef> Fields { get; set; } = [];

        /// <summary>
        /// Campo por el que se filtra la coloración
        /// </summary>
        public string ColorFieldName { get; set; } = "";

        /// <summary>
        /// Leyenda de la coloración por campo
        /// </summary>
        public string ColorLegendName { get; set; } = "";

        /// <summary>
        /// Lista de vertices de la CAPA
        /// </summary>
        public List<CapaVertex> Vertices { get; set; } = [];

        /// <summary>
        /// Lista de entidades CAPA
        /// </summary>
        public List<CapaEntity> Units { get; set; } = [];

        /// <summary>
        /// Permite encontrar en el array de campos el indice que tenga el nombre name
        /// </summary>
        /// <param name="name">nombre del campo</param>
        /// <returns></returns>
        public int GetFieldIndex(string name) => Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// Runtime data-source context, excluded from both XML and JSON so it is never persisted.
        /// </summary>
        [XmlIgnore, JsonIgnore]
        public object? DataSourceContext { get; set; }
    }
}
