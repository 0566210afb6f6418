' Builds the localized text of a block report and stores per-deposit grade choices for it. Format
' writes a heading and a totals section and, when a cutoff exists, sections for blocks below and
' above it, each through AppendSummary, followed by a factor line and an optional hint.
' BlockReportPreferences turns a deposit's connection parameters into a key, and Load and Save
' read and write a JSON file named after that key. Save writes to a temporary file first and then
' moves it onto the target.
Imports System.Globalization

Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Common
Imports RMFreeCore.Localization
Imports GarmeRen

''' <summary>Formats the structured block report into the window text.</summary>
Public NotInheritable Class BlockReportFormatter

    ''' <summary>
    ''' Every message here is looked up in the "BlockReport" section, with args passed through
    ''' unchanged.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BlockReport", key, args)
    End Function

    ''' <summary>
    ''' The cutoff is shown with G6 in the current culture, so 0.5 prints as "0.5" and 1234567.8 as
    ''' "1.23457E+06". The without-cutoff section appears only when at least one block lacks a
    ''' cutoff value.
    ''' </summary>
    Public Shared Function Format(name As String, result As BlockReportResult, factorName As String) As String
        Dim report As New System.Text.StringBuilder
        report.AppendLine(T("Heading", name))
        AppendSummary(report, T("Total"), result.Total)
        If result.Cutoff.HasValue Then
            Dim cut = result.Cutoff.Value.ToString("G6", CultureInfo.CurrentCulture)
            AppendSummary(report, T("Below", result.CutoffField, cut), result.Below)
            AppendSummary(report, T("Above", result.CutoffField, cut), result.Above)
            If result.MissingCutoff.Blocks > 0 Then AppendSummary(report, T("WithoutCutoff", result.CutoffField), result.MissingCutoff)
        End If
        report.AppendLine(If(String.IsNullOrWhiteSpace(factorName), T("FactorOne"), T("FactorApplied", factorName)))
        ' Only the Total grades are checked, so missing values that occur only in a subsection do
        ' not trigger the hint.
        If result.Total.Grades.Any(Function(g) g.Missing > 0) Then report.AppendLine(T("MissingGradesHint"))
        ' TrimEnd drops the trailing blank line added by the last AppendSummary.
        Return report.ToString.TrimEnd
    End Function

    Private Shared Sub AppendSummary(text As System.Text.StringBuilder, title As String, summary As BlockReportSummary)
        ' Each section starts and ends with a blank line, so two blank lines separate consecutive
        ' sections.
        text.AppendLine()
        text.AppendLine(title)
        text.AppendLine(T("Totals", summary.Blocks, summary.Volume, summary.Tonnes))
        For Each grade In summary.Grades
            ' Percentage grades are multiplied by 100 and get a " %" suffix, so a mean of 0.0123
            ' becomes "1.2300 %" in an en-US culture. Other means print unscaled, and a grade with
            ' no mean prints as a dash.
            Dim value = If(grade.Mean.HasValue, (grade.Mean.Value * If(grade.Percentage, 100, 1)).ToString("N4", CultureInfo.CurrentCulture) & If(grade.Percentage, " %", ""), "—")
            text.AppendLine($"{grade.Name} = {value}" & If(grade.Missing > 0, " " & T("MissingGrade", grade.Missing), ""))
        Next
        text.AppendLine()
    End Sub

End Class
''' <summary>Serialized per-deposit preferences for the block report.</summary>
Public Class BlockReportGradeOptions
    ''' <summary>Full grade order (selected first).</summary>
    Public Property Order() As String() = Array.Empty(Of String)
    ''' <summary>Currently marked for the report, by name.</summary>
    Public Property Selected() As String() = Array.Empty(Of String)
End Class

''' <summary>Stores the selection grade in a JSON file alongside the app's Draw/ data, keyed by a hash of the loaded deposit.</summary>
Public NotInheritable Class BlockReportPreferences
    Private ReadOnly _directory As String

    Public Sub New(Optional directory As String = Nothing)
        ' When no directory is given, preference files go to RecMinPaths.AppDrawPath.
        _directory = If(directory, RecMinPaths.AppDrawPath)
    End Sub

    ''' <summary>Deterministic deposit identifier — a hash of its connection parameters, never material content.</summary>
    Public Shared Function DepositKey(project As ProyectoGeom, group As BlockGroup) As String
        Dim parameters() As String = Nothing
        Dim info = TryCast(group.DataSourceContext, RMFreeCore.Models.BlockDataSourceContext)?.DatabaseInfo
        ' Database info from the data source context takes precedence if it names a geodata
        ' database or a project. Otherwise the project's default deposit is used, and with neither
        ' the method returns Nothing.
        If info IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(info.GeodataDb) OrElse Not String.IsNullOrWhiteSpace(info.NombreProject)) Then
            ' For type 0 or MDBFREE the key uses the directory with trailing slashes removed and
            ' uppercased, an empty port and the name uppercased, so differences in case or a
            ' trailing separator yield the same key. For other types the host is trimmed and
            ' lowercased, but the database name keeps its case.
            Dim access = info.TipoDb = 0 OrElse info.TipoDb = RMFreeCore.Models.BlockDatabaseType.MDBFREE
            Dim dbname = If(String.IsNullOrWhiteSpace(info.GeodataDb), info.NombreProject, info.GeodataDb)
            parameters = {If(access, "Access", info.TipoDb.ToString()),
                          If(access, If(info.Directorio, "").TrimEnd("\"c, "/"c).ToUpperInvariant(), info.Conexion?.Host?.Trim.ToLowerInvariant),
                          If(access, "", info.Conexion?.Port),
                          If(access, dbname.ToUpperInvariant, dbname)}
        ElseIf project.DefaultDeposit IsNot Nothing Then
            Dim d = project.DefaultDeposit
            ' A nonzero deposit code identifies the deposit on its own; otherwise type, connection
            ' id, database and the uppercased file path are used.
            parameters = If(d.Codigo <> 0,
                            {"deposit", d.Codigo.ToString(CultureInfo.InvariantCulture)},
                            {d.TipoBd.ToString(), d.IdConnection.ToString(CultureInfo.InvariantCulture), d.Database, d.FileAccess.ToUpperInvariant})
        End If
        If parameters Is Nothing Then Return Nothing
        ' Serializing the array as JSON before hashing keeps element boundaries, so {"ab","c"} and
        ' {"a","bc"} produce different keys.
        Return ToHexString(Sha256HashData(Text.Encoding.UTF8.GetBytes(Text.Json.JsonSerializer.Serialize(parameters))))
    End Function

    Private Function FilePath(key As String) As String
        ' Only exactly 64 uppercase hex characters are accepted, so a Nothing or malformed key
        ' makes Load return Nothing and Save do nothing, and no path characters reach the file
        ' name.
        If key Is Nothing OrElse Not Text.RegularExpressions.Regex.IsMatch(key, "^[A-F0-9]{64}$") Then Return Nothing
        Return IO.Path.Combine(_directory, $"BlockReportGrades-{key}.json")
    End Function

    Public Function Load(key As String) As BlockReportGradeOptions
        Dim path = FilePath(key)
        If path Is Nothing Then Return Nothing
        Try
            If IO.File.Exists(path) Then
                Dim options = Text.Json.JsonSerializer.Deserialize(Of BlockReportGradeOptions)(IO.File.ReadAllText(path))
                ' If the file is absent, unreadable or malformed, or either array is missing, the
                ' result is Nothing. The listed exception types are swallowed.
                If options?.Order IsNot Nothing AndAlso options.Selected IsNot Nothing Then
                    ' Blank names are dropped and case-insensitive duplicates removed, keeping
                    ' each first occurrence in its original order.
                    options.Order = options.Order.Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
                    options.Selected = options.Selected.Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
                    Return options
                End If
            End If
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is ArgumentException
        End Try
        Return Nothing
    End Function

    Public Sub Save(key As String, options As BlockReportGradeOptions)
        Dim path = FilePath(key)
        If path Is Nothing Then Return
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
        ' A unique temporary name in the target folder keeps concurrent saves from overwriting
        ' each other's partial files.
        Dim temp = $"{path}.{Guid.NewGuid():N}.tmp"
        Try
            IO.File.WriteAllText(temp, Text.Json.JsonSerializer.Serialize(options))
            ' The move is tried up to four times with 25 ms pauses. On the last attempt the filter
            ' is false, so the exception propagates.
            For attempt = 0 To 3
                Try
                    FileMove(temp, path, True)
                    Exit Sub
                Catch ex As Exception When (TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException) AndAlso attempt < 3
                    Threading.Thread.Sleep(25)
                End Try
            Next
        Finally
            ' The temporary file is removed if the write or every move failed.
            If IO.File.Exists(temp) Then IO.File.Delete(temp)
        End Try
    End Sub

End Class
