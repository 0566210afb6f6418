/*
 * Holds one hole's original collar and survey rows and derives typed values from them anew on each
 * access: Position from the first collar row, and Stations from every survey row in order, each
 * tagged with its row position.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace RMFreeCore.Data.Factory
{
    public sealed record SondeoSurveyStation(int? OriginalIndex, double Distance, double Direction, double Inclination);

    public sealed record SondeoCollarPosition(double East, double North, double Elevation);

    public sealed record SondeoSurveyEditSnapshot(
        int HoleId,
        string CollarTable,
        string SurveyTable,
        DataTable OriginalCollar,
        DataTable OriginalSurvey)
    {
        public SondeoCollarPosition Position => new(Convert.ToDouble(OriginalCollar.Rows[0]["este"]), Convert.ToDouble(OriginalCollar.Rows[0]["norte"]), Convert.ToDouble(OriginalCollar.Rows[0]["elevacion"]));

        public List<SondeoSurveyStation> Stations => OriginalSurvey.Rows.Cast<DataRow>()
            .Select((r, i) => new SondeoSurveyStation(i, Convert.ToDouble(r["distancia"]), Convert.ToDouble(r["direccion"]), Convert.ToDouble(r["inclinacion"])))
            .ToList();
    }
}
