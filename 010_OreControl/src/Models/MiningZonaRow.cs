/*
 * One report row per Zona, holding Cantidad and Porcentaje as display text and a Leyes map of
 * extra named columns. Flags mark title, total, grand total, spacer, report header and column
 * header rows.
 */
namespace OreControl.Models
{
    public class MiningZonaRow
    {
        public string Zona { get; set; } = "";
        public string Cantidad { get; set; } = "";
        public string Porcentaje { get; set; } = "";
        public Dictionary<string, string> Leyes { get; set; } = new();
        public bool IsTitle { get; set; }
        public bool IsTotal { get; set; }
        public bool IsGranTotal { get; set; }
        public bool IsSpacer { get; set; }
        public bool IsReportHeader { get; set; }
        public bool IsColumnHeader { get; set; }
    }
}
