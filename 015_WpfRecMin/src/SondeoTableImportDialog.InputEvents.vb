' Handles the input side of the borehole import dialog: it reads the chosen source files, sends
' control edits to either a full re-read or a preview refresh, builds rows for issue and assay
' review, and fills collar rows for holes the collar file lacks. LoadSources collects each
' source's path, separator and header flag and reads them on a background task under the token
' from BeginWork. It then rebuilds the mapping tabs while _updating is True. Work counts as
' running while _cancelSource is set, which CancelOrClose and OpenElementEditor both check.
' ResolveMissingReferences records holes not found in the database in both
' settings.ExcludedHoleKeys and _skippedReferences.
Option Strict On

Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports GalvaRo.Boreholes

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Wraps a raw window handle as a Windows Forms IWin32Window, so this WPF window can be given
    ''' where a Forms owner is required.
    ''' </summary>
    Private Class DatabaseOwner
        Implements System.Windows.Forms.IWin32Window

        Private ReadOnly value As IntPtr

        Public Sub New(windowHandle As IntPtr)
            value = windowHandle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return value
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Display row built by IssuePreview. RelatedRow is Nothing when the issue has no positive
    ''' related row, and RepairVisibility is Collapsed when no repair can be read.
    ''' </summary>
    Public Class IssuePreviewRow

        Public Property Issue As SondeoImportIssue
        Public Property Kind As String
        Public Property Row As Integer
        Public Property RelatedRow As Integer?
        Public Property Hole As String
        Public Property Severity As String
        Public Property Problem As String
        Public Property RepairVisibility As Visibility

    End Class

    Public Class AssayPreviewRow

        Public Property Hole As String
        Public Property From As Double
        Public Property [To] As Double
        Public Property Values As Object()

        ''' <summary>Values(i) is the value of the group's assay field i, Nothing where the sample has none.</summary>
        Public Sub New(hole As String, sample As GarmeRen.SondeoIntervaloMulti)
            Me.Hole = hole
            From = sample.Desde
            [To] = sample.Hasta
            ' The array has one slot per field index up to the highest one used. For example,
            ' indices 0 and 3 give four slots, with slots 1 and 2 left Nothing. An empty sample
            ' gives New Object(-1) {}, an empty array, so Max never runs on an empty list.
            Values = New Object(If(sample.Valores.Count = 0, -1, sample.Valores.Max(Function(v) v.FieldIndex))) {}
            For Each value In sample.Valores
                Values(value.FieldIndex) = value.Value
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Controls for one source file. _sources keys them by import kind.
    ''' </summary>
    Private Class SourceInput
        Public ReadOnly Path As New TextBox
        Public ReadOnly Separator As New ComboBox
        Public ReadOnly Header As New CheckBox
    End Class

    Public Class OptionItem
        Public Property Value As Object
        Public Property Label As String
    End Class

    Private Function IssuePreview(issue As SondeoImportIssue) As IssuePreviewRow
        Dim sourceFile = _files.FirstOrDefault(Function(file) file.Kind = issue.File)
        ' Repair is offered only when the issue's file is loaded and SondeoIntervalRepair.Read
        ' returns a repair for it.
        Dim canRepair = sourceFile IsNot Nothing AndAlso SondeoIntervalRepair.Read(sourceFile, issue) IsNot Nothing
        ' A related row of 0 or less becomes Nothing. The problem text is the code's message,
        ' followed by ": " and the detail only when the detail is not empty.
        Return New IssuePreviewRow With {
            .Issue = issue,
            .Kind = T(issue.File.ToString),
            .Row = issue.Row,
            .RelatedRow = If(issue.RelatedRow > 0, issue.RelatedRow, CType(Nothing, Integer?)),
            .Hole = issue.Hole,
            .Severity = T(If(issue.Warning, "Warning", "Error")),
            .Problem = $"{ErrorText(issue.Code)}{If(issue.Detail.Length = 0, "", ": " & issue.Detail)}",
            .RepairVisibility = If(canRepair, Visibility.Visible, Visibility.Collapsed)
        }
    End Function

    Private Sub PreviousTab()
        ' Clamped so that stepping back from the first tab stays on it.
        _tabs.SelectedIndex = Math.Max(0, _tabs.SelectedIndex - 1)
    End Sub

    Private Sub CancelOrClose()
        ' With no work running, the button closes the dialog. Otherwise it only requests
        ' cancellation and the dialog stays open.
        If _cancelSource Is Nothing Then
            Close()
            Return
        End If
        _cancelSource.Cancel()
    End Sub

    Private Async Function LoadSources() As Task
        ' Blank paths are skipped. Separator index 0 means no fixed separator (Nothing), and
        ' indices 1 to 5 pick comma, semicolon, tab, pipe and space, so index 3 gives tab.
        Dim input = _sources.Where(Function(p) Not String.IsNullOrWhiteSpace(p.Value.Path.Text)).Select(
            Function(p) (
                p.Key,
                p.Value.Path.Text.Trim,
                If(p.Value.Separator.SelectedIndex > 0, New Char?((New Char() {","c, ";"c, ControlChars.Tab, "|"c, " "c})(p.Value.Separator.SelectedIndex - 1)), Nothing),
                p.Value.Header.IsChecked)).ToArray
        ' Without a database destination, both a collar file and an assays file are required. With
        ' one, any single file is enough, but the check below still requires at least one.
        If Not _databaseDestination.IsChecked AndAlso
            Not (input.Any(Function(r) r.Item1 = SondeoImportKind.Collar) AndAlso
            input.Any(Function(r) r.Item1 = SondeoImportKind.Assays)) Then
            Throw New ArgumentException("RequiredFiles")
        End If
        If input.Length = 0 Then
            Throw New ArgumentException("RequiredFiles")
        End If
        Dim cancel = BeginWork()
        _status.Text = T("Reading")
        Try
            ' The token goes both to the reader and to Task.Run, so a cancel stops the read or
            ' keeps it from starting.
            Dim files = Await Task.Run(Function() SondeoTableReader.ReadInput(input, Nothing, cancel.Token), cancel.Token)
            ' A cancel that arrives just as the read finishes still stops here, before any dialog
            ' state changes.
            cancel.Token.ThrowIfCancellationRequested()
            _updating = True
            _files = files
            BuildMappingTabs()
            ' Inspect runs with CancellationToken.None, so the dialog's cancel cannot interrupt
            ' it.
            UpdateValueSummary(SondeoAssayImport.Inspect(files, CancellationToken.None))
            If String.IsNullOrWhiteSpace(_name.Text) Then
                ' The default name comes from the collar file, or else from the first file given.
                ' With no collar entry, FirstOrDefault returns a default tuple whose Nothing path
                ' fails the whitespace test. For example, "collars.csv" gives "collars".
                Dim source = input.FirstOrDefault(Function(r) r.Item1 = SondeoImportKind.Collar)
                If String.IsNullOrWhiteSpace(source.Item2) Then source = input(0)
                _name.Text = Path.GetFileNameWithoutExtension(source.Item2)
            End If
            CType(_tabs.Items(1), TabItem).IsEnabled = True
            _tabs.SelectedIndex = 1
            _status.Text = T("ReviewMapping")
        Finally
            _updating = False
            EndWork(cancel)
        End Try
    End Function

    ''' <summary>Only the wizard's own page changes count: the selection events of the controls inside bubble up too.</summary>
    Private Sub TabSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.OriginalSource Is _tabs Then UpdateButtons()
    End Sub

    ' A new file, separator or header row needs the files read again; options and mapping edits only the preview.
    Private Sub SetPath(source As Boolean)
        If source Then InvalidateSources() Else InvalidatePreview()
    End Sub

    Private Sub FileInputChanged()
        InvalidateSources()
    End Sub

    Private Sub FileHeaderToggled()
        InvalidateSources()
    End Sub

    Private Sub DipConventionChanged()
        InvalidatePreview()
    End Sub

    Private Sub AngleUnitChanged()
        InvalidatePreview()
    End Sub

    Private Sub ValueConversionChanged()
        InvalidatePreview()
    End Sub

    Private Sub ApplyOptions()
        InvalidatePreview()
    End Sub

    Private Sub ClearDipSelection()
        InvalidatePreview()
    End Sub

    Private Sub RefreshMapping()
        InvalidatePreview()
    End Sub

    Private Sub ChangeTableSet()
        InvalidatePreview()
    End Sub

    Private Sub UpdateDatabaseScope()
        InvalidatePreview()
    End Sub

    ''' <summary>Element names, types and units are not edited while a preview or an import runs.</summary>
    Private Sub OpenElementEditor(sender As Object, e As DataGridBeginningEditEventArgs)
        If _cancelSource IsNot Nothing Then e.Cancel = True
    End Sub

    Private Sub RefreshElementEditor(sender As Object, e As DataGridCellEditEndingEventArgs)
        ElementMetadataChanged()
    End Sub

    ''' <summary>
    ''' Total intervals across the hole's assays, lithology and zones.
    ''' </summary>
    Private Shared Function CountInterval(hole As RMFreeCore.Data.Factory.SondeoDatabaseImportHole) As Integer
        Return hole.Assays.Count + hole.Lithology.Count + hole.Zones.Count
    End Function

    Private Sub Choose(box As TextBox)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = BlockTableImportDialog.T("DataFilter"), .CheckFileExists = True}
        ' ShowDialog returns a nullable Boolean, and only an explicit True changes the box.
        If dialog.ShowDialog(Me) = True Then box.Text = dialog.FileName
    End Sub

    ''' <summary>
    ''' Holes that the data files name but the collars file lacks are looked up in the destination database: those
    ''' found there get a collar row with its coordinates; the others are left out of the import and listed as
    ''' skipped in the review.
    ''' </summary>
    Private Async Function ResolveMissingReferences(files As List(Of SondeoImportFile), destination As SondeoDataSourceContext,
                                                    settings As SondeoImportSettings, token As CancellationToken) As Task(Of List(Of SondeoImportFile))
        ' Cleared on each call, so the review lists only this run's skipped holes.
        _skippedReferences.Clear()
        ' A file without a Hole column yields "" for every row, and such keys are filtered out
        ' below.
        Dim holeCell = Function(file As SondeoImportFile, row As String()) As String
                           Dim column = file.Columns.FirstOrDefault(Function(c) c.Role = SondeoImportRole.Hole)
                           Return If(column Is Nothing, "", GalvaRo.Blocks.BlockTableImport.Cell(row, column.Source).Trim())
                       End Function
        Dim collar = files.FirstOrDefault(Function(f) f.Kind = SondeoImportKind.Collar)
        ' Matching ignores case. With no collar file, the set is empty and every hole named in the
        ' data files counts as missing.
        Dim known As New HashSet(Of String)(If(collar Is Nothing, Enumerable.Empty(Of String)(), collar.Table.Rows.Select(Function(r) holeCell(collar, r))), StringComparer.OrdinalIgnoreCase)
        Dim missing = files.Where(Function(f) f.Kind <> SondeoImportKind.Collar).SelectMany(Function(f) f.Table.Rows.Select(Function(r) holeCell(f, r))).
            Where(Function(key) key.Length > 0 AndAlso Not known.Contains(key)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' Nothing missing means the files are returned unchanged and the database is not queried.
        If missing.Count = 0 Then Return files
        ' A single batched lookup for all missing keys, reading only the "Collar" table of the
        ' result.
        Dim found = Await Task.Run(Function() RMFreeCore.Data.Factory.SondeoDatabaseImportService.References(destination, missing, token, collarsOnly:=True).Tables("Collar"), token)
        If collar Is Nothing Then
            ' Without a collar file, a synthetic one is built with columns Hole, X, Y and Z at
            ' sources 0 to 3, each header named after its role.
            Dim roles = {SondeoImportRole.Hole, SondeoImportRole.X, SondeoImportRole.Y, SondeoImportRole.Z}
            collar = New SondeoImportFile(SondeoImportKind.Collar, New GalvaRo.Blocks.BlockImportTable With {.Headers = roles.Select(Function(role) role.ToString()).ToArray()},
                                          roles.Select(Function(role, i) New SondeoImportColumn With {.Source = i, .Original = role.ToString(), .Name = role.ToString(), .Role = role}).ToList())
        Else
            ' The rows go into a new list, so the rows appended below do not reach the original
            ' file's table.
            collar = New SondeoImportFile(collar.Kind, New GalvaRo.Blocks.BlockImportTable With {.Source = collar.Table.Source, .Headers = collar.Table.Headers, .Rows = collar.Table.Rows.ToList()}, collar.Columns, collar.FirstDataRow)
        End If
        ' The width covers both the headers and the highest mapped source. For example, 5 headers
        ' with a column at source 6 give 7 cells.
        Dim width = Math.Max(collar.Table.Headers.Length, collar.Columns.Max(Function(c) c.Source) + 1)
        For Each key In missing
            ' A hole matches when its trimmed "sondeo" text equals the key, ignoring case, or when
            ' its "idsondeo" text equals the key exactly.
            Dim row = found.Rows.Cast(Of System.Data.DataRow)().FirstOrDefault(Function(r) String.Equals(Number(r("sondeo")).Trim(), key, StringComparison.OrdinalIgnoreCase) OrElse Number(r("idsondeo")) = key)
            If row Is Nothing Then
                ' Holes not found are excluded from the import and reported as skipped.
                settings.ExcludedHoleKeys.Add(key)
                _skippedReferences.Add(key)
                Continue For
            End If
            Dim cells = Enumerable.Repeat("", width).ToArray()
            ' Cells are filled only for roles the collar mapping has. The hole cell takes the key
            ' as spelled in the data files.
            For Each pair In {(SondeoImportRole.Hole, key), (SondeoImportRole.X, Number(row("este"))), (SondeoImportRole.Y, Number(row("norte"))), (SondeoImportRole.Z, Number(row("elevacion")))}
                Dim role = pair.Item1
                Dim column = collar.Columns.FirstOrDefault(Function(c) c.Role = role)
                If column IsNot Nothing Then cells(column.Source) = pair.Item2
            Next
            collar.Table.Rows.Add(cells)
        Next
        ' The rebuilt collar file is placed first and replaces any original collar file.
        Return files.Where(Function(f) f.Kind <> SondeoImportKind.Collar).Prepend(collar).ToList()
    End Function

    Private Shared Function Number(value As Object) As String
        ' The invariant culture makes numbers from the database print with a period decimal point
        ' whatever the UI culture.
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub UpdateProgress(value As Integer)
        ' Leaves indeterminate mode as soon as a numeric value arrives.
        _progress.IsIndeterminate = False
        _progress.Value = value
    End Sub

End Class
