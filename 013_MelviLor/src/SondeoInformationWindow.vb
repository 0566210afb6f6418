' Shows one drillhole in a non-modal tool window, as a data grid of lithology intervals, zone
' intersections, collar and survey stations, assay samples, or a combined sample view. Data comes
' from a live database context or, when none can be reached, from a local snapshot of the hole.
' The static Show* entry points all go through ShowInformation, which builds the window, attaches
' the project and opens it. The Shown event then runs LoadInformation, which reads a DataTable on
' a worker thread and binds it; the project's Refresh* calls reuse this after batch, survey or
' zone edits, and a load version counter lets only the newest read bind. Grid selection starts a
' short timer that marks the selected depths in the project and, for sample views, shows a
' floating summary panel.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GarmeRen
Imports RMFreeCore
Imports RMFreeCore.Common
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.IO.Xml
Imports QuavaRex.Labels

Partial Public Class SondeoInformationWindow
    Inherits LocalizedToolForm

    ''' <summary>
    ''' Set only when no database context is available. It holds a round-tripped copy of the group
    ''' and this hole, which ReadLocalInformation reads instead of querying a database.
    ''' </summary>
    Private _localSnapshot As SondeoExportSnapshot
    ''' <summary>
    ''' Cloned from the caller's context in the constructor, so later changes to the caller's object
    ''' do not reach this window. Nothing means the window works from local data, and database-only
    ''' actions such as defining zones return early.
    ''' </summary>
    Private ReadOnly _context As SondeoDataSourceContext
    ''' <summary>
    ''' Parsed from the hole's Id with invariant culture, and left at 0 when the Id is not an
    ''' integer. CanRead requires an integer Id whenever a database source is in use.
    ''' </summary>
    Private ReadOnly _idSondeo As Integer
    Private ReadOnly _holeName As String
    ''' <summary>
    ''' Used for survey edits and label printing in local mode. RefreshSurveyInformation compares it
    ''' by reference to decide whether a local refresh concerns this window.
    ''' </summary>
    Private ReadOnly _hole As Sondeo
    ''' <summary>
    ''' Assigned by ShowInformation after construction and may stay Nothing. Every use is
    ''' null-conditional or explicitly checked, and IsDisposed is tested before calling into it.
    ''' </summary>
    Private _project As ProyectoGeom
    ''' <summary>
    ''' Incremented at the start of each LoadInformation. A load binds its table only if its
    ''' captured number still equals this value, so an older, slower read cannot overwrite a newer
    ''' one.
    ''' </summary>
    Private _informationLoadVersion As Integer
    Private ReadOnly _kind As InformationKind
    ''' <summary>
    ''' Field definitions that are passed to the database sample readers. ShowInformation fills them
    ''' from the group, and RefreshBatchInformation appends newly imported elements.
    ''' </summary>
    Private ReadOnly _sampleFields As New List(Of SondeoSampleField)
    ''' <summary>
    ''' Maps a grid column's data property name to its legend, ignoring case. ConfigureSamplesGrid
    ''' rebuilds it on every load, and FormatSampleCell looks it up for each cell.
    ''' </summary>
    Private ReadOnly _sampleLegends As New Dictionary(Of String, LegendDefinition)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The first selection change of a burst starts it, and later changes leave it running. The
    ''' single tick 75 ms later reads whatever is selected by then, so a drag selection is
    ''' summarised about once per interval instead of once per event.
    ''' </summary>
    Private ReadOnly _selectionTimer As New System.Windows.Forms.Timer With {.Interval = 75}
    ''' <summary>
    ''' Summary of two or more selected sample rows. It is reset to Nothing when fewer than two rows
    ''' are selected, and ShowSelectionSummary treats Nothing as nothing to show.
    ''' </summary>
    Private _selectionSummary As SondeoSampleSelectionSummary
    ''' <summary>
    ''' Created on demand, recreated if it was disposed, and disposed together with this window.
    ''' </summary>
    Private _selectionPanel As SondeoSelectionSummaryPanel
    ''' <summary>
    ''' When set, it replaces the confirmation message box in DeleteZoneIntersection.
    ''' </summary>
    Private _confirmZoneDeletion As Func(Of SondeoZoneIntersectionReference, Boolean)
    ''' <summary>
    ''' When set, it replaces the SondeoZoneIntersectionService.Delete call in
    ''' DeleteZoneIntersection. It runs on the worker thread.
    ''' </summary>
    Private _zoneDeletionWriter As Func(Of SondeoZoneIntersectionReference, SondeoZoneDeletionResult)
    ''' <summary>
    ''' Set while a deletion runs. It blocks a second deletion and cancels the zone menu from
    ''' opening.
    ''' </summary>
    Private _deletingZone As Boolean

    ''' <summary>
    ''' ShowInformation calls this with flag 2 (GA_ROOT) to get the top-level window that contains
    ''' the given handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetAncestor")>
    Private Shared Function GetAncestor(handle As IntPtr, flags As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' Reacts to a batch import or edit. It does nothing unless the batch names this hole and uses
    ''' the same database. It closes the window when the hole is no longer in remaining; otherwise
    ''' it reloads. Example: with data.Ids = {5, 7} and remaining = {7}, hole 5's window closes and
    ''' hole 7's window reloads.
    ''' </summary>
    Friend Sub RefreshBatchInformation(data As SondeoBatchSnapshot, remaining As HashSet(Of Integer))
        If IsDisposed OrElse _context Is Nothing OrElse Not data.Ids.Contains(_idSondeo) OrElse Not ProyectoGeom.SameSondeoDatabase(_context, data.Source) Then Return
        If Not remaining.Contains(_idSondeo) Then
            Close()
            Return
        End If

        ' The mark belongs to rows that are about to be replaced, so it is removed before the
        ' reload.
        _project?.ClearSondeoIntervalMark(Me)
        ' Fields are added only when the batch wrote to the same assays table. Matching on
        ' SourceElementId keeps an element that is already listed from being added twice.
        If IsSamples AndAlso String.Equals(_context.AssaysTable, data.Source.AssaysTable, StringComparison.OrdinalIgnoreCase) Then
            For Each element In SondeoBatchService.Elements(data)
                If Not _sampleFields.Any(Function(f) f.SourceElementId.HasValue AndAlso f.SourceElementId.Value = element.Id) Then
                    ' Order is set to the current count, so the new field goes after the existing
                    ' ones. It is visible with 2 decimals by default.
                    _sampleFields.Add(New SondeoSampleField With {.Name = element.Name, .Unit = element.Unit, .Order = _sampleFields.Count, .SourceElementId = element.Id, .SourceColumnName = element.Column,
                        .IsVisible = True, .NumDecimals = 2})
                End If
            Next
        End If
        ' Reuses the Shown handler, with Me and EventArgs.Empty standing in for the event
        ' arguments.
        LoadInformation(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Only sample and combined views get the two label buttons. They sit in a wrapping panel
    ''' docked at the top, and the "selected" button's Enabled state follows whether any grid row is
    ''' selected.
    ''' </summary>
    Private Sub ConfigureSampleLabels()
        If Not IsSamples Then Return
        Dim labelButtons = New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = True, .Padding = New Padding(4)}
        _printSampleLabels = New Button With {.Text = LabelPrintingDialog.T("AllSampleLabels"), .AutoSize = True, .MinimumSize = New Size(190, 32)}
        _printSelectedSampleLabels = New Button With {.Text = LabelPrintingDialog.T("SelectedSampleLabels"), .AutoSize = True, .MinimumSize = New Size(190, 32)}
        labelButtons.Controls.Add(_printSampleLabels)
        labelButtons.Controls.Add(_printSelectedSampleLabels)
        Controls.Add(labelButtons)
        ' An Async Sub lambda lets the click return at once while OpenSampleLabels awaits.
        ' OpenSampleLabels disables and re-enables both buttons itself.
        AddHandler _printSampleLabels.Click, Async Sub() Await OpenSampleLabels(False)
        AddHandler _printSelectedSampleLabels.Click, Async Sub() Await OpenSampleLabels(True)
        AddHandler _grid.SelectionChanged, Sub() _printSelectedSampleLabels.Enabled = _grid.SelectedRows.Count > 0
    End Sub

    ''' <summary>
    ''' Builds, from local data, tables with the same column names that the grid and the other
    ''' methods expect. It runs on the worker thread started by LoadInformation. The Situation
    ''' branch passes the collar caption back through collarText; every other branch leaves it
    ''' Nothing.
    ''' </summary>
    Private Function ReadLocalInformation(ByRef collarText As String) As DataTable
        ' Uses the snapshot's first hole, and falls back to the live hole object when there is no
        ' snapshot.
        Dim sampleGroup = If(_localSnapshot?.Holes.FirstOrDefault(), _hole)

        ' A new, empty group has no assay fields, so in that case the sample table has only the
        ' two depth columns.
        Dim group = If(_localSnapshot?.Group, New SondeoGroup)
        ' One builder serves both lithology and zone tables. The interval column is named "Zone"
        ' or "Lithology" to match the grid column's DataPropertyName, and ColorArgb is read by
        ' FormatLithologyCell.
        Dim intervalTable = Function(rows As IEnumerable(Of SondeoIntervalo), zones As Boolean)
            Dim table As New DataTable
            table.Columns.Add("DepthFrom", GetType(Double))
            table.Columns.Add("DepthTo", GetType(Double))
            table.Columns.Add(If(zones, "Zone", "Lithology"), GetType(String))
            table.Columns.Add("ColorArgb", GetType(Integer))
            For Each row In rows
                table.Rows.Add(row.Desde, row.Hasta, row.Valor, row.ColorArgb)
            Next
            Return table
        End Function

        Select Case _kind
            Case InformationKind.Lithology
                Return intervalTable(sampleGroup.Lithologias, False)
            Case InformationKind.Zones
                Return intervalTable(sampleGroup.Zonas, True)
            Case InformationKind.Situation
                collarText = T("CollarCoordinates", sampleGroup.X0, sampleGroup.Y0, sampleGroup.Z0)
                Dim table = New DataTable
                For Each column In {"Distance", "Inclination", "Direction", "East", "North", "Elevation"}
                    table.Columns.Add(column, GetType(Double))
                Next
                ' Stored 3D points are used when there is exactly one per survey record. Otherwise
                ' station coordinates are recomputed from the collar and the deviations.
                Dim stations = If(sampleGroup.Puntos3D.Count = sampleGroup.Desviaciones.Count,
                   sampleGroup.Puntos3D,
                   SondeoTrajectory.CalculateStationCoordinates(sampleGroup.X0, sampleGroup.Y0, sampleGroup.Z0, sampleGroup.Desviaciones))
                ' Taking the smaller count keeps the index inside both lists if they ever differ
                ' in length.
                For index = 0 To Math.Min(stations.Count, sampleGroup.Desviaciones.Count) - 1
                    Dim survey = sampleGroup.Desviaciones(index)
                    Dim station = stations(index)
                    table.Rows.Add(survey.Distancia, survey.Inclinacion, survey.Azimut, station.X, station.Y, station.Z)
                Next
                Return table
        End Select
        ' Samples and Combined reach this point, because the Select Case above returns for every
        ' other kind.
        Dim depthTable As New DataTable
        depthTable.Columns.Add("DepthFrom", GetType(Double))
        depthTable.Columns.Add("DepthTo", GetType(Double))
        Dim visibleFields As New List(Of (Column As DataColumn, Ordinal As Integer))
        ' Visits field indexes sorted by each field's Order, so columns appear in display order
        ' but keep the field's original index. Example: Order values {2, 0, 1} give ordinals 1, 2,
        ' 0, producing LocalField_1, LocalField_2 and LocalField_0 in that order.
        For Each ordinal In Enumerable.Range(0, group.AssayFields.Count).OrderBy(Function(index) group.AssayFields(index).Order)
            Dim field = group.AssayFields(ordinal)
            If Not field.IsVisible Then Continue For
            ' Typed as Object, so numeric and text assay values can share the column type. The
            ' name embeds the ordinal, which keeps column names unique.
            Dim column = depthTable.Columns.Add("LocalField_" & ordinal, GetType(Object))
            column.Caption = field.Name &
                If(String.IsNullOrWhiteSpace(field.Unit), "", " (" & field.Unit & ")")
            ' These extended properties are formatting hints that ConfigureSamplesGrid reads back.
            ' IsNumeric selects right alignment and a number format, NumDecimals sets the
            ' precision, and LegendName picks the colour legend.
            column.ExtendedProperties("IsNumeric") = field.IsNumeric
            column.ExtendedProperties("NumDecimals") = field.NumDecimals
            column.ExtendedProperties("LegendName") = SondeoSampleLegendResolver.GetLegendName(group, field)
            visibleFields.Add((column, ordinal))
        Next
        For Each sample In sampleGroup.Assays
            Dim row = depthTable.NewRow()
            row("DepthFrom") = sample.Desde
            row("DepthTo") = sample.Hasta
            For Each field In visibleFields
                ' A missing value becomes DBNull, so the cell shows empty and FormatSampleCell
                ' leaves its colours alone.
                row(field.Column) = If(sample.GetAssayValue(field.Ordinal)?.Value, DBNull.Value)
            Next
            depthTable.Rows.Add(row)
        Next
        ' The combined view merges the sample rows with the lithology and zone interval tables.
        ' Other views return the sample table unchanged.
        Return If(_kind = InformationKind.Combined,
            SondeoCombinedSamples.Build(depthTable,
                intervalTable(sampleGroup.Lithologias, False),
                intervalTable(sampleGroup.Zonas, True)),
            depthTable)
    End Function

    ''' <summary>
    ''' The grid's menu over interval rows: define a zone intersection over the selected depths, or
    ''' delete the selected one (ZoneMenuOpening shows what applies).
    ''' </summary>
    Private Sub ConfigureZoneIntersectionMenu()
        ' The situation grid lists survey stations rather than depth intervals, so it gets no zone
        ' menu.
        If _kind = InformationKind.Situation Then Return
        _zoneMenu = New ContextMenuStrip()
        _defineZone = New ToolStripMenuItem(SondeoZoneIntersectionDialog.T("Menu"))
        _deleteZone = New ToolStripMenuItem(SondeoZoneIntersectionDialog.T("DeleteMenu"))
        AddHandler _defineZone.Click, AddressOf DefineZoneIntersection
        AddHandler _deleteZone.Click, AddressOf DeleteZoneIntersection
        AddHandler _zoneMenu.Opening, AddressOf ZoneMenuOpening
        _zoneMenu.Items.Add(_defineZone)
        _zoneMenu.Items.Add(_deleteZone)
        _grid.ContextMenuStrip = _zoneMenu
    End Sub

    ''' <summary>
    ''' Only the situation view offers survey editing. The button sits in its own panel docked at
    ''' the top.
    ''' </summary>
    Private Sub ConfigureSurveyEditing()
        If _kind <> InformationKind.Situation Then Return
        _editSurvey = New Button With {.Text = SondeoSurveyEditDialog.T("Edit"), .AutoSize = True,
            .MinimumSize = New Size(210, 32)}
        Dim panel = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 42,
            .Padding = New Padding(4)}
        panel.Controls.Add(_editSurvey)
        Controls.Add(panel)
        AddHandler _editSurvey.Click, AddressOf EditSurvey
    End Sub

    ''' <summary>
    ''' Builds a survey edit snapshot from in-memory values: a one-row collar table (este, norte,
    ''' elevacion) and an interval table with one row per station. EditSurvey uses it both to seed
    ''' the dialog and as the saved result in local mode.
    ''' </summary>
    Friend Shared Function LocalSurveySnapshot(
            id As Integer,
            position As SondeoCollarPosition,
            stations As IEnumerable(Of SondeoSurveyStation)) As SondeoSurveyEditSnapshot
        Dim collar As New DataTable
        Dim intervals As New DataTable
        For Each column In {"este", "norte", "elevacion"}
            collar.Columns.Add(column, GetType(Double))
        Next
        collar.Rows.Add(position.East, position.North, position.Elevation)
        For Each column In {"distancia", "direccion", "inclinacion"}
            intervals.Columns.Add(column, GetType(Double))
        Next
        ' Sorting by distance lists stations downhole whatever order the caller supplied them in.
        For Each station In stations.OrderBy(Function(x) x.Distance)
            intervals.Rows.Add(station.Distance, station.Direction, station.Inclination)
        Next
        Return New SondeoSurveyEditSnapshot(id, "", "", collar, intervals)
    End Function

    ''' <summary>
    ''' Gives the dialog a loader and a saver. With a context, both go through
    ''' SondeoSurveyEditService. Without one, the loader builds from _hole, and the saver only
    ''' validates and returns a fresh local snapshot, so nothing is persisted.
    ''' </summary>
    Private Sub EditSurvey(sender As Object, e As EventArgs)
        Using dialog As New SondeoSurveyEditDialog(
                _holeName,
                Function() If(_context IsNot Nothing,
                              SondeoSurveyEditService.Load(_context, _idSondeo),
                              LocalSurveySnapshot(
                                  _idSondeo,
                                  New SondeoCollarPosition(_hole.X0, _hole.Y0, _hole.Z0),
                                  _hole.Desviaciones.Select(
                                    Function(s) New SondeoSurveyStation(Nothing, s.Distancia, s.Azimut, s.Inclinacion)))),
                Function(original As SondeoSurveyEditSnapshot, position As SondeoCollarPosition, stations As List(Of SondeoSurveyStation))
                    If _context IsNot Nothing Then
                        Return SondeoSurveyEditService.Save(_context, original, position, stations)
                    End If
                    SondeoSurveyEditService.ValidateChange(original, position, stations)
                    Return LocalSurveySnapshot(_idSondeo, position, stations)
                End Function)
            ' Cancelling, or closing without a saved survey, leaves the hole and the grid
            ' untouched.
            If dialog.ShowDialog(Me) <> DialogResult.OK OrElse dialog.SavedSurvey Is Nothing Then Return
            ' With a live project the edit is handed to it. Otherwise the hole's geometry is
            ' updated directly, and this window reloads itself through RefreshSurveyInformation.
            If _project IsNot Nothing AndAlso Not _project.IsDisposed Then
                _project.ApplySondeoSurveyEdit(_context, _hole, dialog.SavedSurvey)
            Else
                ProyectoGeom.UpdateSondeoSurveyGeometry(_hole, dialog.SavedSurvey)
                RefreshSurveyInformation(_context, _hole)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A Nothing source means a local edit. It applies only to a window that is itself local and
    ''' shows the very same hole object. A database source must match both this hole's id and this
    ''' window's database. When the checks pass, the mark is cleared and the grid reloads.
    ''' </summary>
    Friend Sub RefreshSurveyInformation(source As SondeoDataSourceContext, hole As Sondeo)
        If IsDisposed OrElse Disposing Then Return
        If source Is Nothing Then
            If _context IsNot Nothing OrElse Not ReferenceEquals(_hole, hole) Then Return
            ' The write-then-read round trip rebuilds the snapshot from the updated hole, so
            ' ReadLocalInformation sees the new survey stations.
            If _localSnapshot IsNot Nothing Then _localSnapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(_localSnapshot.Group, {_hole}))
        Else
            Dim id As Integer
            ' The id is parsed with the current culture here, whereas the constructor and CanRead
            ' use invariant culture.
            If _context Is Nothing OrElse Not Integer.TryParse(hole.Id, id) OrElse _idSondeo <> id OrElse Not ProyectoGeom.SameSondeoDatabase(_context, source) Then Return
        End If
        _project?.ClearSondeoIntervalMark(Me)
        LoadInformation(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Looks up every string of this window in the "DrillholeInformation" localization section,
    ''' formatting it with the given arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("DrillholeInformation", key, args)
    End Function

    ''' <summary>
    ''' When the group's source is reported unavailable, the window can still open from local data
    ''' as long as both the hole and the group exist. Otherwise it needs a context with a deposit
    ''' and a hole Id that parses as an integer.
    ''' </summary>
    Public Shared Function CanRead(sondeo As Sondeo, group As SondeoGroup) As Boolean
        Dim context = TryCast(group?.DataSourceContext, SondeoDataSourceContext)
        If SondeoSourceAvailability.IsUnavailable(context) Then
            Return sondeo IsNot Nothing AndAlso group IsNot Nothing
        End If
        Dim id As Integer
        Return sondeo IsNot Nothing AndAlso context?.Deposit IsNot Nothing AndAlso
            Integer.TryParse(sondeo.Id, NumberStyles.Integer, CultureInfo.InvariantCulture, id)
    End Function

    ''' <summary>
    ''' Each Show* wrapper only picks the information kind. A zero ownerHandle opens the window
    ''' without an owner.
    ''' </summary>
    Public Shared Sub ShowLithology(sondeo As Sondeo, group As SondeoGroup, Optional ownerHandle As IntPtr = Nothing, Optional project As ProyectoGeom = Nothing)
        ShowInformation(sondeo, group, ownerHandle, InformationKind.Lithology, project)
    End Sub

    Public Shared Sub ShowZones(sondeo As Sondeo, group As SondeoGroup, Optional ownerHandle As IntPtr = Nothing, Optional project As ProyectoGeom = Nothing)
        ShowInformation(sondeo, group, ownerHandle, InformationKind.Zones, project)
    End Sub

    Public Shared Sub ShowSituation(sondeo As Sondeo, group As SondeoGroup, Optional ownerHandle As IntPtr = Nothing, Optional project As ProyectoGeom = Nothing)
        ShowInformation(sondeo, group, ownerHandle, InformationKind.Situation, project)
    End Sub

    Public Shared Sub ShowSamples(sondeo As Sondeo, group As SondeoGroup, Optional ownerHandle As IntPtr = Nothing, Optional project As ProyectoGeom = Nothing)
        ShowInformation(sondeo, group, ownerHandle, InformationKind.Samples, project)
    End Sub

    Public Shared Sub ShowCombined(sondeo As Sondeo, group As SondeoGroup, Optional ownerHandle As IntPtr = Nothing, Optional project As ProyectoGeom = Nothing)
        ShowInformation(sondeo, group, ownerHandle, InformationKind.Combined, project)
    End Sub

    ''' <summary>
    ''' Combined counts as a sample view for grid building, label buttons, cell colouring and
    ''' selection summaries.
    ''' </summary>
    Private ReadOnly Property IsSamples As Boolean
        Get
            Return _kind = InformationKind.Samples OrElse _kind = InformationKind.Combined
        End Get
    End Property

    ''' <summary>
    ''' Defaults to the lithology view.
    ''' </summary>
    Private Sub New(sondeo As Sondeo, context As SondeoDataSourceContext)
        Me.New(sondeo, context, False)
    End Sub

    ''' <summary>
    ''' Maps showZones to the Zones or the Lithology view.
    ''' </summary>
    Private Sub New(sondeo As Sondeo, context As SondeoDataSourceContext, showZones As Boolean)
        Me.New(sondeo, context, If(showZones, InformationKind.Zones, InformationKind.Lithology))
    End Sub

    ''' <summary>
    ''' Builds a fixed column set for lithology, zone and situation views. Sample views start with
    ''' only the two depth columns, and ConfigureSamplesGrid replaces them once data arrives.
    ''' Starting widths are 900 for sample views, 820 for situation and 620 otherwise;
    ''' FitWindowToTable adjusts the width after each load.
    ''' </summary>
    Private Sub New(sondeo As Sondeo, context As SondeoDataSourceContext, kind As InformationKind)
        _context = context?.Clone()
        Dim id As Integer
        Integer.TryParse(sondeo.Id, NumberStyles.Integer, CultureInfo.InvariantCulture, id)
        _idSondeo = id
        _holeName = sondeo.Nombre
        _hole = sondeo
        _kind = kind
        Text = T(TitleKey(), _holeName)
        TopMost = False
        Width = If(IsSamples, 900, If(_kind = InformationKind.Situation, 820, 620))
        Height = 420
        MinimumSize = New Size(240, 220)
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        _grid.RowTemplate.Height = 24
        _grid.RowTemplate.Resizable = DataGridViewTriState.False
        _grid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        Dim intervalColumn = If(_kind = InformationKind.Zones, "Zone", "Lithology")
        ' Each tuple holds the data property name and the localization key for its header.
        Dim columns = If(_kind = InformationKind.Situation,
            {("Distance", "Distance"), ("Inclination", "Inclination"), ("Direction", "Direction"), ("East", "East"), ("North", "North"), ("Elevation", "Elevation")},
            {("DepthFrom", "From"), ("DepthTo", "To"), (intervalColumn, intervalColumn)})
        If IsSamples Then
            columns = {("DepthFrom", "From"), ("DepthTo", "To")}
        End If
        For Each column In columns
            Dim gridColumn As New DataGridViewTextBoxColumn With {
                .DataPropertyName = column.Item1,
                .HeaderText = T(column.Item2),
                .SortMode = DataGridViewColumnSortMode.Automatic}
            ' Situation columns and the two depth columns are numeric. They are right-aligned with
            ' a fixed two-decimal format; text columns are centred.
            Dim numeric = _kind = InformationKind.Situation OrElse column.Item1 = "DepthFrom" OrElse column.Item1 = "DepthTo"
            Dim alignment = If(numeric, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleCenter)
            gridColumn.DefaultCellStyle.Alignment = alignment
            gridColumn.HeaderCell.Style.Alignment = alignment
            gridColumn.HeaderCell.Style.WrapMode = DataGridViewTriState.False
            gridColumn.MinimumWidth = 40
            If numeric Then
                gridColumn.DefaultCellStyle.Format = "0.00"
            End If
            _grid.Columns.Add(gridColumn)
        Next
        Controls.Add(_grid)
        If _kind = InformationKind.Situation Then
            Controls.Add(_collar)
        End If
        Controls.Add(_status)
        ' Each Configure call returns early for kinds it does not apply to, so the order does not
        ' change which controls exist.
        ConfigureZoneIntersectionMenu()
        ConfigureSurveyEditing()
        ConfigureSampleLabels()
        AddHandler Shown, AddressOf LoadInformation
        ' Both formatting handlers run for every cell, and each checks its own kind and column
        ' before touching the style.
        AddHandler _grid.CellFormatting, AddressOf FormatSampleCell
        AddHandler _grid.CellFormatting, AddressOf FormatLithologyCell
        AddHandler _grid.CellPainting, AddressOf PaintIntervalCell
        AddHandler _grid.CellToolTipTextNeeded, AddressOf IntervalTooltip
        AddHandler _grid.SelectionChanged, AddressOf ScheduleSelectionSummary
        AddHandler _grid.Sorted, AddressOf ScheduleSelectionSummary
        ' Moving the mouse makes the summary panel follow the pointer while a summary exists.
        AddHandler _grid.MouseMove, Sub() ShowSelectionSummary()
        AddHandler _grid.MouseLeave, Sub() _selectionPanel?.Hide()
        AddHandler Deactivate, Sub() _selectionPanel?.Hide()
        AddHandler _selectionTimer.Tick, AddressOf RefreshSelectionSummary
        AddHandler Activated, AddressOf ScheduleSelectionSummary
        ' The summary panel is a separate window, so it is disposed here explicitly. The project's
        ' interval mark owned by this window is also removed.
        AddHandler Disposed, Sub()
                                 _selectionTimer.Dispose()
                                 _selectionPanel?.Dispose()
                                 _project?.ClearSondeoIntervalMark(Me)
                             End Sub
    End Sub

    ''' <summary>
    ''' Lithology, like any unlisted kind, uses the plain "Title" key.
    ''' </summary>
    Private Function TitleKey() As String
        Select Case _kind
            Case InformationKind.Zones
                Return "ZonesTitle"
            Case InformationKind.Situation
                Return "SituationTitle"
            Case InformationKind.Samples
                Return "SamplesTitle"
            Case InformationKind.Combined
                Return "CombinedTitle"
            Case Else
                Return "Title"
        End Select
    End Function

    ''' <summary>
    ''' Reapplies every localized text after a language change. Headers are mapped from data
    ''' property names, so the combined view's interval columns reuse the Lithology and Zone keys.
    ''' The status line is recomputed the same way LoadInformation computes it.
    ''' </summary>
    Protected Overrides Sub RefreshToolLanguage()
        Text = T(TitleKey(), _holeName)
        If _printSampleLabels IsNot Nothing Then
            _printSampleLabels.Text = LabelPrintingDialog.T("AllSampleLabels")
        End If
        If _printSelectedSampleLabels IsNot Nothing Then
            _printSelectedSampleLabels.Text = LabelPrintingDialog.T("SelectedSampleLabels")
        End If
        If _editSurvey IsNot Nothing Then
            _editSurvey.Text = SondeoSurveyEditDialog.T("Edit")
        End If
        Dim table As DataTable
        For Each column As DataGridViewColumn In _grid.Columns
            ' Sample field columns are not matched by any key, so they keep the captions taken
            ' from their field names.
            Dim key As String = Nothing
            Select Case column.DataPropertyName
                Case "DepthFrom"
                    key = "From"
                Case "DepthTo"
                    key = "To"
                Case "Lithology", "CombinedLithology"
                    key = "Lithology"
                Case "Zone", "CombinedZones"
                    key = "Zone"
                Case "Distance", "Inclination", "Direction", "East", "North", "Elevation"
                    key = column.DataPropertyName
            End Select
            If key IsNot Nothing Then
                column.HeaderText = T(key)
            End If
        Next
        table = TryCast(_grid.DataSource, DataTable)
        If table IsNot Nothing Then
            ' Setting the table's Locale to the current culture ties the table's culture-dependent
            ' handling to the new language.
            table.Locale = CultureInfo.CurrentCulture
            _status.Text = If(table.Rows.Count = 0,
                T(ContentKey("Empty")),
                T(If(_kind = InformationKind.Situation, "SituationCount", If(IsSamples, "SamplesCount", "Count")), table.Rows.Count))
        End If
        If _kind = InformationKind.Situation Then
            _collar.Text = T("CollarCoordinates", _hole.X0, _hole.Y0, _hole.Z0)
        End If
        _selectionPanel?.Invalidate()
    End Sub

    ''' <summary>
    ''' Also handles the Sorted and Activated events. With two or more rows selected in a sample
    ''' view, cell tooltips are turned off so they do not compete with the summary panel. With no
    ''' selection, the timer stops and the project mark clears at once, instead of waiting for a
    ''' tick.
    ''' </summary>
    Private Sub ScheduleSelectionSummary(sender As Object, e As EventArgs)
        If _kind = InformationKind.Situation Then Return
        If IsSamples Then
            _grid.ShowCellToolTips = _grid.SelectedRows.Count < 2
        End If
        If _grid.SelectedRows.Count < 2 Then
            _selectionSummary = Nothing
            _selectionPanel?.Hide()
        End If
        If _grid.SelectedRows.Count = 0 Then
            _selectionTimer.Stop()
            _project?.ClearSondeoIntervalMark(Me)
            Return
        End If
        If Not _selectionTimer.Enabled Then
            _selectionTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' A one-shot tick: the timer stops first and is restarted only by the next selection change.
    ''' Rows that are not bound to a DataRowView are skipped.
    ''' </summary>
    Private Sub RefreshSelectionSummary(sender As Object, e As EventArgs)
        _selectionTimer.Stop()
        If IsDisposed OrElse Disposing OrElse _kind = InformationKind.Situation Then Return
        Dim rows = _grid.SelectedRows.Cast(Of DataGridViewRow)().
            Select(Function(row) TryCast(row.DataBoundItem, DataRowView)).
            Where(Function(row) row IsNot Nothing).
            Select(Function(row) row.Row).
            ToArray()
        UpdateIntervalMark(rows)
        ' The mark is updated for every non-situation view, but a summary is computed only for
        ' sample views with at least two rows.
        If IsSamples AndAlso rows.Length >= 2 Then
            _selectionSummary = SondeoSampleSelectionSummary.Calculate(rows)
            ShowSelectionSummary()
        End If
    End Sub

    ''' <summary>
    ''' Only the active information window marks intervals, so two open windows do not fight over
    ''' the project highlight. Rows with a null depth are skipped, and if none remain the mark is
    ''' cleared.
    ''' </summary>
    Private Sub UpdateIntervalMark(rows As IEnumerable(Of DataRow))
        If _project Is Nothing Then Return
        If TypeOf ActiveForm Is SondeoInformationWindow AndAlso ActiveForm IsNot Me Then Return
        Dim intervals As New List(Of SondeoIntervalHighlight.Interval)
        For Each row In rows
            If Not row.IsNull("DepthFrom") AndAlso Not row.IsNull("DepthTo") Then
                intervals.Add(New SondeoIntervalHighlight.Interval(Convert.ToDouble(row("DepthFrom")), Convert.ToDouble(row("DepthTo"))))
            End If
        Next
        If intervals.Count = 0 Then
            _project.ClearSondeoIntervalMark(Me)
            Return
        End If
        _project.SetSondeoIntervalMark(Me, _hole, intervals)
    End Sub

    ''' <summary>
    ''' Shows the panel only while this window is active, the zone menu is closed and the pointer is
    ''' inside the grid. This keeps it from appearing over other windows or menus.
    ''' </summary>
    Private Sub ShowSelectionSummary()
        If Not IsSamples OrElse _selectionSummary Is Nothing OrElse ActiveForm IsNot Me Then Return
        If _zoneMenu IsNot Nothing AndAlso _zoneMenu.Visible Then Return
        If Not _grid.ClientRectangle.Contains(_grid.PointToClient(Cursor.Position)) Then Return
        If _selectionPanel Is Nothing OrElse _selectionPanel.IsDisposed Then
            _selectionPanel = New SondeoSelectionSummaryPanel()
        End If
        Dim pointer = Cursor.Position
        ' The working area of the screen under the pointer is handed to the panel together with
        ' the summary.
        _selectionPanel.SetSummary(_selectionSummary, Screen.FromPoint(pointer).WorkingArea)
        _selectionPanel.FollowPointer(pointer)
        If Not _selectionPanel.Visible Then
            _selectionPanel.Show(Me)
        End If
    End Sub

    ''' <summary>
    ''' Prefixes a key by kind. Samples and Combined share "Samples", and Lithology has no prefix.
    ''' Example: "Empty" becomes "SamplesEmpty" for Combined and stays "Empty" for Lithology.
    ''' </summary>
    Private Function ContentKey(suffix As String) As String
        Return If(IsSamples, "Samples", If(_kind = InformationKind.Zones, "Zones", If(_kind = InformationKind.Situation, "Situation", ""))) & suffix
    End Function

    ''' <summary>
    ''' Widens or narrows the window to fit all columns, while keeping its horizontal centre,
    ''' staying at least MinimumSize and fitting the screen's working area. Example: with an area of
    ''' 0–1920, Left 1500 and Width 400, the centre is 1700. A wanted width of 900 gives Left =
    ''' max(0, min(1250, 1020)) = 1020.
    ''' </summary>
    Private Sub FitWindowToTable()
        ' Layout runs first, so the grid's current size and client area are up to date before they
        ' are measured.
        PerformLayout()
        _grid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        Dim contentWidth = _grid.Columns.GetColumnsWidth(DataGridViewElementStates.Visible)
        Dim gridFrame = _grid.Width - _grid.ClientSize.Width
        ' If the rows overflow the visible height, a vertical scrollbar will take room, so its
        ' width is added.
        If _grid.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + _grid.ColumnHeadersHeight > _grid.ClientSize.Height Then
            contentWidth += SystemInformation.VerticalScrollBarWidth
        End If
        Dim windowFrame = Width - ClientSize.Width
        ' The sum covers the columns, the grid's border, any space beside the grid in the client
        ' area, and the window frame.
        Dim wantedWidth = contentWidth + gridFrame + (ClientSize.Width - _grid.Width) + windowFrame
        Dim area = Screen.FromControl(Me).WorkingArea
        Dim center = Left + Width \ 2
        Width = Math.Min(area.Width, Math.Max(MinimumSize.Width, wantedWidth))
        Left = Math.Max(area.Left, Math.Min(center - Width \ 2, area.Right - Width))
    End Sub

    ''' <summary>
    ''' Rebuilds the grid columns from the loaded table on every load, because the sample column set
    ''' depends on the fields. The legend file is read only if some column names a legend; duplicate
    ''' legend names keep the first definition, and names that are not found are ignored.
    ''' </summary>
    Private Sub ConfigureSamplesGrid(table As DataTable)
        _grid.Columns.Clear()
        _sampleLegends.Clear()
        Dim usesLegends = table.Columns.Cast(Of DataColumn)().Any(Function(field) Not String.IsNullOrWhiteSpace(TryCast(field.ExtendedProperties("LegendName"), String)))
        Dim legends As New Dictionary(Of String, LegendDefinition)(StringComparer.OrdinalIgnoreCase)
        If usesLegends Then
            For Each definition In LegendsXmlReader.LoadLegendDefinitions(RecMinPaths.AppDrawPath)
                If Not legends.ContainsKey(definition.Name) Then
                    legends.Add(definition.Name, definition)
                End If
            Next
        End If
        ' AllCells auto-sizing sizes the columns to their contents.
        _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        For Each column As DataColumn In table.Columns
            Dim legendName = TryCast(column.ExtendedProperties("LegendName"), String)
            Dim legend As LegendDefinition = Nothing
            If Not String.IsNullOrWhiteSpace(legendName) AndAlso legends.TryGetValue(legendName, legend) Then
                _sampleLegends(column.ColumnName) = legend
            End If
            Dim depth = column.ColumnName = "DepthFrom" OrElse column.ColumnName = "DepthTo"
            Dim numeric = depth OrElse Object.Equals(column.ExtendedProperties("IsNumeric"), True)
            Dim gridColumn As New DataGridViewTextBoxColumn With {
                .DataPropertyName = column.ColumnName,
                .HeaderText = If(depth, T(If(column.ColumnName = "DepthFrom", "From", "To")), column.Caption),
                .SortMode = DataGridViewColumnSortMode.Automatic,
                .MinimumWidth = 40}
            Dim alignment = If(numeric, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.MiddleCenter)
            gridColumn.DefaultCellStyle.Alignment = alignment
            gridColumn.HeaderCell.Style.Alignment = alignment
            gridColumn.HeaderCell.Style.WrapMode = DataGridViewTriState.False
            If numeric Then
                ' Depth columns always use two decimals. Other numeric columns take NumDecimals,
                ' and a negative value leaves the default format. Example: NumDecimals 3 gives
                ' "N3", which shows 1234.5678 as 1,234.568 under an English culture.
                Dim decimals = If(depth, 2, Convert.ToInt32(column.ExtendedProperties("NumDecimals"), CultureInfo.InvariantCulture))
                If decimals >= 0 Then
                    gridColumn.DefaultCellStyle.Format = If(depth, "0.00", "N" & decimals.ToString(CultureInfo.InvariantCulture))
                End If
            End If
            _grid.Columns.Add(gridColumn)
            ' Interval-colour columns from the combined build are drawn as bands by
            ' PaintIntervalCell. They cannot be sorted, get a wider minimum width, and take their
            ' header tooltip from the column's Tooltip property.
            If Object.Equals(column.ExtendedProperties("IntervalColor"), True) Then
                gridColumn.HeaderText = If(column.ColumnName = "CombinedLithology", T("Lithology"), column.Caption)
                gridColumn.SortMode = DataGridViewColumnSortMode.NotSortable
                gridColumn.MinimumWidth = 80
                gridColumn.HeaderCell.ToolTipText = CStr(column.ExtendedProperties("Tooltip"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Colours a sample cell from its column's legend, and skips null or blank values. The
    ''' selection colours are set to the same values, so the legend colour stays visible on selected
    ''' rows. The cell's current background is passed as the fallback colour.
    ''' </summary>
    Private Sub FormatSampleCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If Not IsSamples OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.Value Is Nothing OrElse Convert.IsDBNull(e.Value) Then Return
        If TypeOf e.Value Is String AndAlso String.IsNullOrWhiteSpace(CStr(e.Value)) Then Return
        Dim legend As LegendDefinition = Nothing
        If Not _sampleLegends.TryGetValue(_grid.Columns(e.ColumnIndex).DataPropertyName, legend) Then Return
        Dim cellBack = SondeoSampleLegendResolver.OpaqueBackground(Color.FromArgb(SondeoAssayColorResolver.ResolveColor(e.Value, legend, e.CellStyle.BackColor.ToArgb())), e.CellStyle.BackColor)
        Dim cellFore = SondeoSampleLegendResolver.TextColor(cellBack)
        e.CellStyle.BackColor = cellBack
        e.CellStyle.ForeColor = cellFore
        e.CellStyle.SelectionBackColor = cellBack
        e.CellStyle.SelectionForeColor = cellFore
    End Sub

    ''' <summary>
    ''' Applies only to the Lithology column of the lithology view. The stored ColorArgb is
    ''' converted through SondeoIntervalColor before it is made opaque over the default background.
    ''' </summary>
    Private Sub FormatLithologyCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If _kind <> InformationKind.Lithology OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse _grid.Columns(e.ColumnIndex).DataPropertyName <> "Lithology" Then Return
        Dim view = TryCast(_grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If view Is Nothing OrElse Not view.Row.Table.Columns.Contains("ColorArgb") OrElse view.Row.IsNull("ColorArgb") Then Return
        Dim cellBack = SondeoSampleLegendResolver.OpaqueBackground(Color.FromArgb(SondeoIntervalColor.ToArgb(Convert.ToInt32(view.Row("ColorArgb")))), e.CellStyle.BackColor)
        ' The text colour is derived from the final background so the label stays readable.
        Dim cellFore = SondeoSampleLegendResolver.TextColor(cellBack)
        e.CellStyle.BackColor = cellBack
        e.CellStyle.ForeColor = cellFore
        e.CellStyle.SelectionBackColor = cellBack
        e.CellStyle.SelectionForeColor = cellFore
    End Sub

    ''' <summary>
    ''' Returns the cell's value only when it is a combined-view band cell. Header indexes
    ''' (negative) and any other value give Nothing, so the tooltip and paint handlers leave
    ''' ordinary cells alone.
    ''' </summary>
    Private Function IntervalCell(row As Integer, column As Integer) As SondeoCombinedSamples.Cell
        If row < 0 OrElse column < 0 Then Return Nothing
        Return TryCast(_grid.Rows(row).Cells(column).Value, SondeoCombinedSamples.Cell)
    End Function

    Private Sub IntervalTooltip(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
        Dim cell = IntervalCell(e.RowIndex, e.ColumnIndex)
        If cell IsNot Nothing Then
            e.ToolTipText = cell.Tooltip
        End If
    End Sub

    ''' <summary>
    ''' Paints the cell's frame parts, fills a white area inset by 1 px, and then draws each band
    ''' across its fraction of the width. Example: Left 10, Width 100, band Start 0.25, End 0.5
    ''' gives x from 35 to 60, 25 px wide. The border and focus are painted again over the bands,
    ''' and Handled stops the default painting.
    ''' </summary>
    Private Sub PaintIntervalCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
        Dim cell = IntervalCell(e.RowIndex, e.ColumnIndex)
        If cell Is Nothing Then Return
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Border Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus)
        Dim bounds = Rectangle.Inflate(e.CellBounds, -1, -1)
        e.Graphics.FillRectangle(Brushes.White, bounds)
        For Each band In cell.Bands
            Dim startX = bounds.Left + CInt(bounds.Width * band.Start)
            Dim endX = bounds.Left + CInt(bounds.Width * band.[End])
            Dim area As New Rectangle(startX, bounds.Top, Math.Max(0, endX - startX), bounds.Height)
            Dim fill = SondeoSampleLegendResolver.OpaqueBackground(Color.FromArgb(band.ColorArgb), Color.White)
            Using brush As New SolidBrush(fill)
                e.Graphics.FillRectangle(brush, area)
            End Using
            TextRenderer.DrawText(e.Graphics, band.Label, e.CellStyle.Font, area, SondeoSampleLegendResolver.TextColor(fill),
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
        Next
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Border Or DataGridViewPaintParts.Focus)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns a reference only in the zone view, with exactly one selected row that has a positive
    ''' ZoneId and finite depths satisfying 0 ≤ from &lt; to. The intersection id stays Nothing if
    ''' the row does not carry one.
    ''' </summary>
    Private Function SelectedZoneReference() As SondeoZoneIntersectionReference
        If _kind <> InformationKind.Zones OrElse _grid.SelectedRows.Count <> 1 Then Return Nothing
        Dim row = TryCast(_grid.SelectedRows(0).DataBoundItem, DataRowView)?.Row
        If row Is Nothing OrElse Not row.Table.Columns.Contains("ZoneId") OrElse row.IsNull("ZoneId") OrElse row.IsNull("DepthFrom") OrElse row.IsNull("DepthTo") Then Return Nothing
        Dim depthFrom = Convert.ToDouble(row("DepthFrom"))
        Dim depthTo = Convert.ToDouble(row("DepthTo"))
        Dim zoneId = Convert.ToInt32(row("ZoneId"))
        If zoneId <= 0 OrElse Not IsFinite(depthFrom) OrElse Not IsFinite(depthTo) OrElse depthFrom < 0 OrElse depthTo <= depthFrom Then Return Nothing
        Dim intersectionId As Long? = Nothing
        If row.Table.Columns.Contains("ZoneIntersectionId") AndAlso Not row.IsNull("ZoneIntersectionId") Then
            intersectionId = Convert.ToInt64(row("ZoneIntersectionId"))
        End If
        Return New SondeoZoneIntersectionReference(intersectionId, zoneId, Convert.ToString(row("Zone")), depthFrom, depthTo)
    End Function

    Private Sub SelectZoneContextRow(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 OrElse _grid.Rows(e.RowIndex).Selected Then Return
        _grid.ClearSelection()
        If e.ColumnIndex >= 0 Then
            _grid.CurrentCell = _grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        End If
        _grid.Rows(e.RowIndex).Selected = True
    End Sub

    ''' <summary>
    ''' Returns the outer extent of all valid selected rows, including any gaps between them. Rows
    ''' with missing, negative or inverted depths are skipped, and false means none qualified.
    ''' Example: rows 10–12 and 15–18 give first 10 and last 18.
    ''' </summary>
    Private Function SelectedZoneBounds(ByRef first As Double, ByRef last As Double) As Boolean
        first = Double.PositiveInfinity
        last = Double.NegativeInfinity
        For Each gridRow As DataGridViewRow In _grid.SelectedRows
            Dim row = TryCast(gridRow.DataBoundItem, DataRowView)?.Row
            If row IsNot Nothing AndAlso row.Table.Columns.Contains("DepthFrom") AndAlso row.Table.Columns.Contains("DepthTo") AndAlso Not row.IsNull("DepthFrom") AndAlso Not row.IsNull("DepthTo") Then
                Dim depthFrom = Convert.ToDouble(row("DepthFrom"))
                Dim depthTo = Convert.ToDouble(row("DepthTo"))
                If IsFinite(depthFrom) AndAlso IsFinite(depthTo) AndAlso Not (depthFrom < 0) AndAlso Not (depthTo <= depthFrom) Then
                    first = Math.Min(first, depthFrom)
                    last = Math.Max(last, depthTo)
                End If
            End If
        Next
        Return IsFinite(first) AndAlso IsFinite(last) AndAlso last > first
    End Function

    ''' <summary>
    ''' Needs a database context and a valid depth range. The dialog can return a changed zone state
    ''' or a saved intersection; when a live project exists it applies whichever was returned,
    ''' otherwise this window reloads its own zone data.
    ''' </summary>
    Private Sub DefineZoneIntersection(sender As Object, e As EventArgs)
        Dim first, last As Double
        If _context Is Nothing OrElse Not SelectedZoneBounds(first, last) Then Return
        _selectionPanel?.Hide()
        Using dialog As New SondeoZoneIntersectionDialog(_context, _idSondeo, _holeName, first, last, Nothing, Nothing, Nothing, Nothing, Nothing)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            If dialog.SavedIntersection Is Nothing AndAlso dialog.SavedZoneState Is Nothing Then Return
            If _project IsNot Nothing AndAlso Not _project.IsDisposed Then
                If dialog.SavedZoneState IsNot Nothing Then
                    _project.ApplyDatabaseZoneDeletion(_context, dialog.SavedZoneState)
                    Return
                End If
                _project.ApplyDatabaseZoneIntersection(_context, dialog.SavedIntersection)
                Return
            End If
            RefreshZoneInformation(_context, _idSondeo)
        End Using
    End Sub

    ''' <summary>
    ''' Only the zone and combined views show zone data, so the other views ignore this refresh even
    ''' when the hole and database match.
    ''' </summary>
    Friend Sub RefreshZoneInformation(source As SondeoDataSourceContext, holeId As Integer)
        If IsDisposed OrElse Disposing OrElse _context Is Nothing OrElse _idSondeo <> holeId OrElse Not ProyectoGeom.SameSondeoDatabase(_context, source) Then Return
        If _kind = InformationKind.Zones OrElse _kind = InformationKind.Combined Then
            LoadInformation(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Cancels the menu while a deletion runs or when the selection has no valid depth range. The
    ''' delete item shows only for a single valid zone row. Texts are refreshed for the current
    ''' language, colours follow the window's brightness, and the summary timer and panel are
    ''' stopped so they do not cover the menu.
    ''' </summary>
    Private Sub ZoneMenuOpening(sender As Object, e As CancelEventArgs)
        Dim first, last As Double
        e.Cancel = _deletingZone OrElse Not SelectedZoneBounds(first, last)
        If _deleteZone IsNot Nothing Then
            _deleteZone.Visible = SelectedZoneReference() IsNot Nothing
            _deleteZone.Text = SondeoZoneIntersectionDialog.T("DeleteMenu")
            _deleteZone.ForeColor = _zoneMenu.ForeColor
        End If
        _defineZone.Text = SondeoZoneIntersectionDialog.T("Menu")
        ' A window brightness below 0.5 is treated as a dark theme.
        Dim dark = BackColor.GetBrightness() < 0.5F
        _zoneMenu.BackColor = If(dark, Color.FromArgb(45, 45, 48), SystemColors.Control)
        _zoneMenu.ForeColor = If(dark, Color.WhiteSmoke, SystemColors.ControlText)
        _defineZone.ForeColor = _zoneMenu.ForeColor
        If _deleteZone IsNot Nothing Then
            _deleteZone.ForeColor = _zoneMenu.ForeColor
        End If
        _zoneMenu.Renderer = New ToolStripProfessionalRenderer(New ZoneMenuColors(dark))
        _selectionTimer.Stop()
        _selectionPanel?.Hide()
    End Sub

    Private Sub DisposeZoneMenu()
        _zoneMenu.Dispose()
    End Sub

    ''' <summary>
    ''' This is an Async Sub, and the availability check can take time, so the project's disposal is
    ''' checked both before and after the await. An unreachable source sets the context to Nothing,
    ''' and the window then works from a local snapshot.
    ''' </summary>
    Private Shared Async Sub ShowInformation(sondeo As Sondeo, group As SondeoGroup, ownerHandle As IntPtr, kind As InformationKind, project As ProyectoGeom)
        If (project IsNot Nothing AndAlso project.IsDisposed) OrElse Not CanRead(sondeo, group) Then Return
        Dim context = TryCast(group.DataSourceContext, SondeoDataSourceContext)
        If context IsNot Nothing AndAlso Not Await SondeoSourceAvailability.CheckAsync(context, True) Then
            context = Nothing
        End If
        If project IsNot Nothing AndAlso project.IsDisposed Then Return
        Dim window As New SondeoInformationWindow(sondeo, context, kind)
        If context Is Nothing Then
            ' The write-then-read round trip gives the window its own copy of the group with only
            ' this hole.
            window._localSnapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(group, {sondeo}))
        End If
        window._project = project
        If kind = InformationKind.Samples OrElse kind = InformationKind.Combined Then
            For Each field In group.AssayFields
                window._sampleFields.Add(New SondeoSampleField With {
                    .Name = field.Name,
                    .Unit = field.Unit,
                    .Order = field.Order,
                    .NumDecimals = field.NumDecimals,
                    .IsVisible = field.IsVisible,
                    .SourceElementId = field.SourceElementId,
                    .DefaultLegendName = field.DefaultLegendName,
                    .ProjectLegendName = SondeoSampleLegendResolver.GetProjectLegendName(group, field),
                    .SourceColumnName = If(Not String.IsNullOrWhiteSpace(field.SourceColumnName),
                        field.SourceColumnName,
                        If(field.SourceElementId.HasValue, "Elemento " & field.SourceElementId.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), ""))})
            Next
        End If
        If project IsNot Nothing Then
            project.TrackInformationWindow(window)
        End If
        If ownerHandle = IntPtr.Zero Then
            window.Show()
        Else
            ' Flag 2 returns the root window, so the tool window is owned by the top-level window
            ' rather than by whatever child control handed over the handle.
            window.Show(New WindowOwner(GetAncestor(ownerHandle, 2UI)))
        End If
    End Sub

    ''' <summary>
    ''' Reads on a worker thread and binds the result back on the UI thread. collarText is captured
    ''' by the lambda and set only by the situation branches. The version check after the await
    ''' drops results from reads that a newer load has superseded, or that finished after the window
    ''' closed.
    ''' </summary>
    Private Async Sub LoadInformation(sender As Object, e As EventArgs)
        Dim version = Interlocked.Increment(_informationLoadVersion)
        _status.Text = T(ContentKey("Loading"))
        Try
            Dim collarText As String = Nothing
            Dim table = Await Task.Run(
                Function()
                    If _context Is Nothing Then
                        Return ReadLocalInformation(collarText)
                    End If
                    Select Case _kind
                        Case InformationKind.Zones
                            Return SondeoInformationService.ReadZoneIntersections(_context, _idSondeo, True)
                        Case InformationKind.Samples
                            Return SondeoInformationService.ReadSamples(_context, _idSondeo, _sampleFields)
                        Case InformationKind.Combined
                            Return SondeoInformationService.ReadCombinedSamples(_context, _idSondeo, _sampleFields)
                        Case InformationKind.Situation
                            Dim data = SondeoInformationService.ReadSituationAndDeviations(_context, _idSondeo)
                            ' If the collar table has no rows, this throws inside the task. The
                            ' Catch below then shows the message in the status line.
                            Dim collar = data.Tables("Collar").Rows(0)
                            collarText = T("CollarCoordinates", collar("East"), collar("North"), collar("Elevation"))
                            Return SondeoSurveyTable.Build(data)
                    End Select
                    Return SondeoInformationService.ReadLithology(_context, _idSondeo, True)
                End Function)
            If IsDisposed OrElse Disposing OrElse version <> _informationLoadVersion Then Return
            If IsSamples Then
                ' Sample views rebuild their columns before binding, so every data column has a
                ' matching grid column.
                ConfigureSamplesGrid(table)
            End If
            _grid.DataSource = table
            If collarText IsNot Nothing Then
                _collar.Text = collarText
            End If
            _status.Text = If(table.Rows.Count = 0,
                T(ContentKey("Empty")),
                T(If(_kind = InformationKind.Situation, "SituationCount", If(IsSamples, "SamplesCount", "Count")), table.Rows.Count))
            ' Appends the row count to the title, for example "… (12)".
            Text = T(TitleKey(), _holeName) & " (" & table.Rows.Count.ToString() & ")"
            FitWindowToTable()
        Catch ex As Exception
            If Not IsDisposed AndAlso Not Disposing AndAlso version = _informationLoadVersion Then
                _status.Height = 70
                _status.Text = T("Error", ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Collects the selected depth pairs before the first await, while the selection still matches
    ''' the grid. In local mode labels come from the hole's assays; otherwise the batch is loaded on
    ''' a worker thread. The code comes from the first known code column present, or is built from
    ''' the hole name and depths, for example "DH1-10.00-12.50".
    ''' </summary>
    Private Async Function OpenSampleLabels(selectedOnly As Boolean) As Task
        Dim selected = _grid.SelectedRows.Cast(Of DataGridViewRow)().
            Select(Function(r) TryCast(r.DataBoundItem, DataRowView)?.Row).
            Where(Function(r) r IsNot Nothing AndAlso Not r.IsNull("DepthFrom") AndAlso Not r.IsNull("DepthTo")).
            Select(Function(r) (Convert.ToDouble(r("DepthFrom")), Convert.ToDouble(r("DepthTo")))).
            ToArray()
        ' With nothing selected, the selected-labels request ends here, before either button is
        ' disabled.
        If selectedOnly AndAlso selected.Length = 0 Then Return
        _printSampleLabels.Enabled = False
        _printSelectedSampleLabels.Enabled = False
        Try
            Try
                Dim sources As List(Of LabelSource)
                If _context Is Nothing Then
                    sources = _hole.Assays.Select(
                        Function(r) New LabelSource(_hole.Nombre, r.Desde, r.Hasta,
                            _hole.Nombre & "-" & r.Desde.ToString("0.00", CultureInfo.InvariantCulture) & "-" & r.Hasta.ToString("0.00", CultureInfo.InvariantCulture), "")).ToList()
                Else
                    sources = Await Task.Run(
                        Function()
                            Dim batch = SondeoBatchService.Load(_context, {_idSondeo}, False, Nothing)
                            Dim samples = batch.Get(batch.SamplesName)
                            If samples Is Nothing Then
                                Return New List(Of LabelSource)
                            End If
                            Dim codeColumn = {"muestra", "codigo", "sample_id", "num_muestra"}.FirstOrDefault(Function(c) samples.Has(c))
                            Return samples.Draft.Rows.Cast(Of DataRow)().Select(
                                Function(r)
                                    Dim depthFrom = SondeoBatchService.Number(r(samples.Column("desde")))
                                    Dim depthTo = SondeoBatchService.Number(r(samples.Column("hasta")))
                                    Dim code = If(codeColumn Is Nothing,
                                        _holeName & "-" & depthFrom.ToString("0.00", CultureInfo.InvariantCulture) & "-" & depthTo.ToString("0.00", CultureInfo.InvariantCulture),
                                        Convert.ToString(r(samples.Column(codeColumn))))
                                    Return New LabelSource(_holeName, depthFrom, depthTo, code, "")
                                End Function).ToList()
                        End Function)
                End If
                If IsDisposed Then Return
                If selectedOnly Then
                    ' Keeps a source only if its From and To exactly equal a selected row's
                    ' depths, compared as doubles. A missing From or To counts as 0.
                    sources = sources.Where(Function(r) selected.Any(Function(b) r.From.GetValueOrDefault() = b.Item1 AndAlso r.[To].GetValueOrDefault() = b.Item2)).ToList()
                End If
                If sources.Count = 0 Then
                    _status.Text = LabelPrintingDialog.T("NoSources")
                    Return
                End If
                Using dialog As New LabelPrintingDialog(LabelSourceKind.Samples, sources, BackColor.GetBrightness() < 0.5F)
                    dialog.ShowDialog(Me)
                End Using
            Catch ex As Exception
                If Not IsDisposed Then
                    _status.Text = LabelPrintingDialog.T("Failed", ex.Message)
                End If
            End Try
        Finally
            ' Both buttons are re-enabled, and the selected-labels button again follows the
            ' current selection.
            If Not IsDisposed Then
                _printSampleLabels.Enabled = True
                _printSelectedSampleLabels.Enabled = _grid.SelectedRows.Count > 0
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks for confirmation, with No as the default button, then deletes on a worker thread while
    ''' the grid is disabled and a wait cursor shows. The result goes to the project, or the window
    ''' reloads itself. After a failure it warns and reloads so the grid shows what is actually
    ''' stored.
    ''' </summary>
    Private Async Sub DeleteZoneIntersection(sender As Object, e As EventArgs)
        Dim reference = SelectedZoneReference()
        If reference Is Nothing OrElse _deletingZone Then Return
        Dim confirmed As Boolean
        If _confirmZoneDeletion IsNot Nothing Then
            confirmed = _confirmZoneDeletion.Invoke(reference)
        Else
            Dim message = String.Format(SondeoZoneIntersectionDialog.T("ConfirmDelete"), _holeName, reference.ZoneName, reference.From.ToString("0.00"), reference.[To].ToString("0.00"))
            confirmed = MessageBox.Show(Me, message, SondeoZoneIntersectionDialog.T("DeleteMenu"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
        End If
        If Not confirmed Then Return
        _deletingZone = True
        _grid.Enabled = False
        UseWaitCursor = True
        Try
            Try
                Dim result = Await Task.Run(
                    Function()
                        If _zoneDeletionWriter IsNot Nothing Then
                            Return _zoneDeletionWriter.Invoke(reference)
                        End If
                        Return SondeoZoneIntersectionService.Delete(_context, _idSondeo, reference, Nothing)
                    End Function)
                If _project IsNot Nothing AndAlso Not _project.IsDisposed Then
                    _project.ApplyDatabaseZoneDeletion(_context, result)
                ElseIf Not IsDisposed Then
                    RefreshZoneInformation(_context, _idSondeo)
                End If
            Catch ex As Exception
                If Not IsDisposed Then
                    MessageBox.Show(Me, SondeoZoneIntersectionDialog.T("DeleteFailed") & Environment.NewLine & SondeoZoneIntersectionDialog.T(ex.Message), SondeoZoneIntersectionDialog.T("DeleteMenu"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    RefreshZoneInformation(_context, _idSondeo)
                End If
            End Try
        Finally
            ' Runs even when the window is gone, so the deletion flag never stays set.
            _deletingZone = False
            If Not IsDisposed Then
                _grid.Enabled = True
                UseWaitCursor = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a raw window handle as an IWin32Window so it can be passed to Show as the owner.
    ''' </summary>
    Private NotInheritable Class WindowOwner
        Implements IWin32Window

        Public Sub New(handle As IntPtr)
            Me.Handle = handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
    End Class

    ''' <summary>
    ''' Uses one highlight colour for the selected item's background, border and both gradient ends,
    ''' which gives a flat highlight. There is a light and a dark variant.
    ''' </summary>
    Private Class ZoneMenuColors
        Inherits ProfessionalColorTable

        Private ReadOnly _dark As Boolean

        Public Sub New(dark As Boolean)
            _dark = dark
        End Sub

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                If Not _dark Then
                    Return Color.FromArgb(210, 228, 245)
                End If
                Return Color.FromArgb(54, 83, 110)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return MenuItemSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return MenuItemSelected
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return MenuItemSelected
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Samples and Combined are grouped together by IsSamples, and Lithology is the default chosen
    ''' by the shorter constructors.
    ''' </summary>
    Private Enum InformationKind
        Lithology
        Zones
        Situation
        Samples
        Combined
    End Enum
End Class
