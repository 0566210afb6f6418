' Builds a drillhole survey table. It reads the first collar row and every deviation row from the
' DataSet, then passes the collar position and the deviations to SondeoTrajectory to compute
' station coordinates. Each deviation is joined with its computed point into a six-column Double
' table.
Imports System.Data
Imports System.Globalization
Imports GarmeRen

Public NotInheritable Class SondeoSurveyTable
    Public Shared Function Build(ByVal data As DataSet) As DataTable
        ' Only the first collar row is read, and an empty Collar table throws here.
        Dim collar = data.Tables("Collar").Rows(0)

        Dim desv As New List(Of SondeoDesviacion)()
        For Each r As DataRow In data.Tables("Deviations").Rows
            desv.Add(New SondeoDesviacion With {
                .Distancia = Convert.ToDouble(r("Distance"), CultureInfo.InvariantCulture),
                .Inclinacion = Convert.ToDouble(r("Inclination"), CultureInfo.InvariantCulture),
                .Azimut = Convert.ToDouble(r("Direction"), CultureInfo.InvariantCulture)
            })
        Next

        Dim stationPoints = SondeoTrajectory.CalculateStationCoordinates(
            Convert.ToDouble(collar("East"), CultureInfo.InvariantCulture),
            Convert.ToDouble(collar("North"), CultureInfo.InvariantCulture),
            Convert.ToDouble(collar("Elevation"), CultureInfo.InvariantCulture),
            desv
        )

        Dim res As New DataTable()
        For Each colName In {"Distance", "Inclination", "Direction", "East", "North", "Elevation"}
            res.Columns.Add(colName, GetType(Double))
        Next

        ' Station points are matched to deviations by index, so stationPoints needs at least as
        ' many entries as desv. Output rows keep the order of the Deviations table.
        For i = 0 To desv.Count - 1
            Dim d = desv(i)
            Dim p = stationPoints(i)
            res.Rows.Add(d.Distancia, d.Inclinacion, d.Azimut, p.X, p.Y, p.Z)
        Next

        Return res
    End Function
End Class
