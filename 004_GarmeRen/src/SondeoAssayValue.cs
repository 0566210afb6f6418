namespace GarmeRen
{
    /// <summary>
    /// Represents one assay value in a multi-assay interval.
    /// </summary>
    public class SondeoAssayValue
    {
        /// <summary>
        /// Index into the group's assay field list.
        /// </summary>
        public int FieldIndex { get; set; }
        public object Value { get; set; }
        public int ColorArgb { get; set; }
    }
}
