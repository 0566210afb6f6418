/*
 * One row of a tabular report, held as display strings (Descarga, Zona, Cantidad) plus a Leyes map
 * of extra named columns. Boolean flags mark the row as header, title, grand total, total, partial
 * total, spacer or report header.
 */
namespace OreControl.Models
{
    public class MiningRow
    {
        public string Descarga { get; set; } = "";
        public string Zona { get; set; } = "";
        public string Cantidad { get; set; } = "";
        public Dictionary<string, string> Leyes { get; set; } = new Dictionary<string, string>();

        public bool IsHeader { get; set; }
        public bool IsTitle { get; set; }
        public bool IsGranTotal { get; set; }
        public bool IsTotal { get; set; }
        public bool IsSpacer { get; set; }
        public bool IsReportHeader { get; set; }
        public bool IsPartialTotal { get; set; }
    }
}
