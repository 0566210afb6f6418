Imports System.Globalization
Imports System.IO
Imports GalvaRo.Blocks
Imports WpfRecMin

Public Class BlockReportFormatterTests

    Private Shared Function Summary(blocks As Long, cu As Double?, missing As Long) As BlockReportSummary
        Return New BlockReportSummary(blocks, blocks * 8.0, blocks * 20.0,
            {New BlockReportGrade("CU", cu, missing, 20.0, True), New BlockReportGrade("AU", 1.5, 0, 20.0, False)})
    End Function

    <Fact>
    Public Sub ReportShowsTotalsCutoffClassesAndGradeMeans()
        Dim previous = CultureInfo.CurrentCulture
        ' Invariant culture makes the expected texts use a decimal point whatever the machine's
        ' settings; the Finally block puts the previous culture back so later tests on the same
        ' thread keep theirs.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' The four summaries fill the total, below, above and without-cut-off sections, with
            ' CU as the cut-off grade at 0.01. The total's CU mean of 0.0123 is a percentage
            ' grade, so it prints as 0.0123 × 100 = 1.2300.
            Dim result As New BlockReportResult(Summary(3, 0.0123, 1), Summary(1, 0.005, 0), Summary(1, 0.02, 0), Summary(1, Nothing, 1), "CU", 0.01)
            ' The report is split on NewLine so that each assertion matches a whole line; labels
            ' appear as their bracketed keys.
            Dim lines = BlockReportFormatter.Format("Pit", result, Nothing).Split({Environment.NewLine}, StringSplitOptions.None)

            ' Percentage means are shown times 100; a missing mean as a dash with its missing count.
            Assert.Contains("CU = 1.2300 % [BlockReport.MissingGrade]", lines)
            Assert.Contains("AU = 1.5000", lines)
            Assert.Contains("CU = — [BlockReport.MissingGrade]", lines)
            ' Total, below, above and without-cut-off sections, each with its totals line.
            Assert.Equal(4, lines.Count(Function(l) l = "[BlockReport.Totals]"))
            ' The hint closes the report here because at least one summary has a missing grade
            ' count above zero.
            Assert.Equal("[BlockReport.MissingGradesHint]", lines.Last())
            Assert.Contains("[BlockReport.FactorOne]", lines)

            ' With only a total summary, only one totals line is written. Passing "REC" as the
            ' third argument makes the report end with the applied-factor line instead of the
            ' factor-one line.
            Dim plain As New BlockReportResult(Summary(2, 0.01, 0), Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim text = BlockReportFormatter.Format("Pit", plain, "REC")
            Assert.Equal(1, text.Split({"[BlockReport.Totals]"}, StringSplitOptions.None).Length - 1)
            Assert.EndsWith("[BlockReport.FactorApplied]", text)
        Finally
            CultureInfo.CurrentCulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub GradeChoiceIsKeptPerDepositKey()
        Dim folder = Path.Combine(Path.GetTempPath(), "RecMinBlkPrefs" & Guid.NewGuid().ToString("N"))
        Try
            Dim preferences As New BlockReportPreferences(folder)
            ' A 64-character key has the form of a hash, so it is accepted as a file name.
            Dim key = New String("A"c, 64)
            ' The order holds a blank entry and "cu", a case-only duplicate of "CU". Reading it
            ' back gives {"CU", "AU"}, so both are dropped.
            preferences.Save(key, New BlockReportGradeOptions With {.Order = {"CU", "", "AU", "cu"}, .Selected = {"AU"}})

            ' A fresh instance reads from disk, so nothing can come from an in-memory cache.
            Dim read = New BlockReportPreferences(folder).Load(key)
            Assert.Equal({"CU", "AU"}, read.Order)
            Assert.Equal({"AU"}, read.Selected)
            Assert.Null(preferences.Load(New String("B"c, 64)))

            ' A key that is not a hash never becomes a file name.
            preferences.Save("..\x", New BlockReportGradeOptions())
            Assert.Single(Directory.GetFiles(folder))
            Assert.Null(preferences.Load("..\x"))
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub
End Class
