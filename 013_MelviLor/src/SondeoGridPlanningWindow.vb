' Provides a tool window for planning a batch of drill holes, either as a regular grid or as
' sections between a first and last collar, and for previewing, saving and undoing those batches.
' Form fields are read into a DrillGridOptions value, holes are generated and name-checked on a
' worker thread, and the preview rows appear in the grid. A saved batch goes through the planning
' service, is applied to the project and is pushed onto the shared session history so it can be
' undone later. The session also carries the last options and surface between windows. Any edit
' discards the preview, so Save only ever writes a batch that was previewed from the current
' inputs. The busy flag serialises preview, save, undo and sector loading.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports GalvaRo.Boreholes
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Keeps every input control, the current preview and the busy and loading flags; the session
''' object outlives the window and holds options, surface and undo history.
''' </summary>
Public NotInheritable Class SondeoGridPlanningWindow
    Inherits LocalizedToolForm

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _groupIndex As Integer
    ''' <summary>
    ''' Cloned in the constructor, so later changes to the caller's context do not reach this
    ''' window's service calls.
    ''' </summary>
    Private ReadOnly _source As SondeoDataSourceContext
    Private ReadOnly _session As SondeoGridPlanningSession
    ''' <summary>
    ''' Text boxes keyed by the names given to Field, such as "OriginE" or "Prefix"; Number, Whole,
    ''' LoadOptions and the enable/disable helpers all look fields up here by those keys.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, TextBox)
    Private ReadOnly _mode As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _stagger As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _order As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _naming As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _coordinateOrder As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _angleAxis As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Index 0 means the typed collar elevations are used; index i greater than 0 refers to
    ''' _targets(i - 1).
    ''' </summary>
    Private ReadOnly _surface As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Holds SondeoPlanningSector items, filled asynchronously by LoadSectors once the window is
    ''' shown; it stays empty until then.
    ''' </summary>
    Private ReadOnly _sector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name"}
    Private ReadOnly _gradeControl As New CheckBox() With {.AutoSize = True}
    Private ReadOnly _fixedEnd As New CheckBox() With {.AutoSize = True}
    Private ReadOnly _grid As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly _previewButton As New Button() With {.AutoSize = True}
    Private ReadOnly _save As New Button() With {.AutoSize = True}
    Private ReadOnly _undo As New Button() With {.AutoSize = True}
    Private ReadOnly _status As New Label() With {.AutoSize = True, .Dock = DockStyle.Fill}
    Private ReadOnly _summary As New Label() With {.AutoSize = True, .Dock = DockStyle.Fill}
    Private ReadOnly _tabs As New TabControl() With {.Dock = DockStyle.Fill}
    Private ReadOnly _gridPanel As TableLayoutPanel
    Private ReadOnly _sectionPanel As TableLayoutPanel
    Private ReadOnly _anglePanel As TableLayoutPanel
    ''' <summary>
    ''' Runs parallel to the _surface entries after the first one, which is why every lookup
    ''' subtracts one from the combo index.
    ''' </summary>
    Private ReadOnly _targets As New List(Of EntityRef)
    ''' <summary>
    ''' The preview and the options that produced it are set together and cleared together, so a
    ''' save uses exactly the options behind the rows on screen.
    ''' </summary>
    Private _preview As IReadOnlyList(Of DrillGridHole)
    Private _previewOptions As DrillGridOptions
    ''' <summary>
    ''' _loading suppresses InvalidatePreview while fields are filled programmatically;
    ''' _closeWhenIdle defers a close requested during a running operation.
    ''' </summary>
    Private _busy As Boolean, _loading As Boolean = True, _closeWhenIdle As Boolean

    ''' <summary>
    ''' Looks up texts under the "SondeoGridPlanning" section and formats any arguments into them.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("SondeoGridPlanning", key, args)
    End Function

    ''' <summary>
    ''' Builds the whole UI, restores the session's options and surface, and only then wires change
    ''' handlers, so filling the fields does not trigger preview invalidation.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, groupIndex As Integer, source As SondeoDataSourceContext, session As SondeoGridPlanningSession)
        _project = project : _groupIndex = groupIndex : _source = source.Clone() : _session = session
        Text = T("Title") & " — " & project.Sondeos.Groups(groupIndex).Name
        ShowInTaskbar = False : StartPosition = FormStartPosition.CenterScreen
        AutoScaleMode = AutoScaleMode.None
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.SizableToolWindow : MaximizeBox = False : MinimizeBox = False
        Dim workingArea = Screen.PrimaryScreen.WorkingArea
        ' Caps the size to the working area, for example 1280x720 gives min(1120, 1220) by
        ' min(740, 620), that is 1120x620.
        ClientSize = New Size(Math.Min(1120, workingArea.Width - 60), Math.Min(740, workingArea.Height - 100))
        MinimumSize = New Size(860, 540)

        Dim mainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4,
            .Padding = New Padding(10)
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 435.0F))
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' Row 0 takes the remaining height for tabs and grid; the summary, status and button rows
        ' size to their content.
        For rowIndex = 1 To 3 : mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : Next
        mainLayout.Controls.Add(_tabs, 0, 0)
        mainLayout.Controls.Add(_grid, 1, 0)
        mainLayout.Controls.Add(_summary, 0, 1) : mainLayout.SetColumnSpan(_summary, 2)
        mainLayout.Controls.Add(_status, 0, 2) : mainLayout.SetColumnSpan(_status, 2)
        _summary.Padding = New Padding(4, 8, 4, 4)
        _status.Padding = New Padding(4)
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        Dim closeButton As New Button() With {.Text = T("Close"), .AutoSize = True}
        _previewButton.Text = T("Preview") : _save.Text = T("Save") : _undo.Text = T("Undo")
        ' With right-to-left flow the first control added, Close, ends up at the far right.
        buttons.Controls.AddRange({closeButton, _save, _previewButton, _undo})
        mainLayout.Controls.Add(buttons, 0, 3) : mainLayout.SetColumnSpan(buttons, 2)
        Controls.Add(mainLayout)
        ' The column names double as localisation keys and as the order in which PreviewAsync
        ' passes cell values to Rows.Add.
        For Each column In {"Name", "East", "North", "Elevation", "EndElevation", "Azimuth", "Inclination", "Length", "Section", "State"}
            _grid.Columns.Add(column, T(column)) : _grid.Columns(column).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        Dim design = Page("Design"), survey = Page("Survey"), names = Page("Names")
        _mode.Items.AddRange({T("Grid"), T("Sections")}) : _mode.SelectedIndex = 0 : Row(design, "Mode", _mode)
        _gridPanel = Panel() : _sectionPanel = Panel() : _anglePanel = Panel()
        Span(design, _gridPanel) : Span(design, _sectionPanel)
        Dim coords As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 5, .Dock = DockStyle.Top}
        ' A five-column panel wraps its controls row by row, so these headers fill the first row
        ' and each axis below contributes a label plus four fields.
        For Each heading In {"Axis", "Origin", "Step", "From", "To"} : coords.Controls.Add(New Label() With {.Text = T(heading), .AutoSize = True}) : Next
        For Each axis In {"E", "N", "Z"}
            coords.Controls.Add(New Label() With {.Text = axis, .AutoSize = True})
            ' Creates keys such as "OriginE", "StepN" and "ToZ", which ReadOptions and LoadOptions
            ' read back by the same names.
            For Each prefix In {"Origin", "Step", "From", "To"} : coords.Controls.Add(Field(prefix & axis, 68)) : Next
        Next
        Span(_gridPanel, coords) : Row(_gridPanel, "Rotation", Field("Rotation")) : Span(_gridPanel, New Label() With {.Text = T("RotationHint"), .AutoSize = True, .MaximumSize = New Size(380, 0)})
        _stagger.Items.AddRange({T("None"), T("OffsetEast"), T("OffsetNorth")}) : _stagger.SelectedIndex = 0 : Row(_gridPanel, "Stagger", _stagger)
        _order.Items.AddRange({T("EastFirst"), T("NorthFirst")}) : _order.SelectedIndex = 0 : Row(_gridPanel, "Traversal", _order)
        Dim sectionCoordinates As New TableLayoutPanel() With {.AutoSize = True, .ColumnCount = 3, .Dock = DockStyle.Top}
        For Each heading In {"Axis", "FirstCollar", "LastCollar"} : sectionCoordinates.Controls.Add(New Label() With {.Text = T(heading), .AutoSize = True}) : Next
        For Each axis In {"E", "N", "Z"}
            ' Creates the "SectionE"/"LastE" style keys used for the first and last collar in
            ' section mode.
            sectionCoordinates.Controls.Add(New Label() With {.Text = axis, .AutoSize = True}) : sectionCoordinates.Controls.Add(Field("Section" & axis, 130)) : sectionCoordinates.Controls.Add(Field("Last" & axis, 130))
        Next
        Span(_sectionPanel, sectionCoordinates) : Row(_sectionPanel, "SectionCount", Field("Sections")) : Row(_sectionPanel, "HolesPerSection", Field("HolesPerSection"))
        _angleAxis.Items.AddRange({T("Inclination"), T("Azimuth")}) : _angleAxis.SelectedIndex = 0 : Row(_anglePanel, "AngleAxis", _angleAxis)
        Row(_anglePanel, "AngleIncrement", Field("AngleIncrement")) : Span(_sectionPanel, _anglePanel)
        Span(_sectionPanel, New Label() With {.Text = T("SectionsHint"), .AutoSize = True, .MaximumSize = New Size(380, 0)})
        _surface.Items.Add(T("EnteredElevations")) : _surface.SelectedIndex = 0
        ' Lists only groups that are not deleted and not empty; each entry added to _surface has
        ' its matching EntityRef added to _targets at the same time, keeping the two lists
        ' aligned.
        For Each tipo In {TipoEntidad.Superficie, TipoEntidad.Triangulo}
            For index = 0 To project.GetGroups(tipo).Count - 1
                ' The group count is read from the surface or triangulation collection that
                ' matches the entity type.
                Dim group = project.GetGroup(tipo, index), count = If(tipo = TipoEntidad.Superficie, project.Superficies.Groups(index).Count, project.Triangulos.Groups(index).Count)
                If Not group.Deleted AndAlso count <> 0 Then _targets.Add(New EntityRef() With {.Tipo = tipo, .GroupIndex = index}) : _surface.Items.Add((If(tipo = TipoEntidad.Superficie, T("Surface"), T("Triangulation"))) & ": " & group.Name)
            Next
        Next
        Row(design, "CollarElevation", _surface) : Span(design, New Label() With {.Text = T("SurfaceHint"), .AutoSize = True, .MaximumSize = New Size(380, 0)})

        For Each key In {"Azimuth", "Inclination", "Length"} : Row(survey, key, Field(key)) : Next
        _fixedEnd.Text = T("FixedEnd") : Span(survey, _fixedEnd) : Row(survey, "EndElevation", Field("EndElevation"))
        Span(survey, New Label() With {.Text = T("EndElevationHint"), .AutoSize = True, .MaximumSize = New Size(380, 0)})
        Row(survey, "Sector", _sector)
        For Each key In {"Priority", "Category"} : Row(survey, key, Field(key)) : Next
        _gradeControl.Text = T("GradeControl") : Span(survey, _gradeControl)

        Row(names, "Prefix", Field("Prefix")) : _naming.Items.AddRange({T("Sequential"), T("Coordinates"), T("Combined")}) : _naming.SelectedIndex = 0 : Row(names, "Naming", _naming)
        For Each key In {"FirstNumber", "NumberDigits", "EastDigits", "NorthDigits", "ElevationDigits"} : Row(names, key, Field(key)) : Next
        _coordinateOrder.Items.AddRange({"ENZ", "EZN", "NEZ", "NZE", "ZEN", "ZNE"}) : _coordinateOrder.SelectedIndex = 0 : Row(names, "CoordinateOrder", _coordinateOrder)
        Span(names, New Label() With {.Text = T("NamesHint"), .AutoSize = True, .MaximumSize = New Size(380, 0)})

        ' Loaded before the sector list exists, so the saved sector is selected later by
        ' LoadSectors.
        LoadOptions(session.Options)
        If session.Surface.HasValue Then
            ' Restores the previous surface only if it is still listed; otherwise the combo stays
            ' on the typed-elevations entry.
            Dim index = _targets.FindIndex(Function(candidate) candidate.Tipo = session.Surface.Value.Tipo AndAlso candidate.GroupIndex = session.Surface.Value.GroupIndex)
            If index >= 0 Then _surface.SelectedIndex = index + 1
        End If
        AddHandler _mode.SelectedIndexChanged, AddressOf UpdateMode
        AddHandler _naming.SelectedIndexChanged, AddressOf UpdateNaming
        ' Any text edit or choice change discards the preview, which disables Save until the user
        ' previews again.
        For Each value In _fields.Values : AddHandler value.TextChanged, AddressOf InvalidatePreview : Next
        For Each value In {_mode, _stagger, _order, _naming, _coordinateOrder, _angleAxis, _surface, _sector} : AddHandler value.SelectedIndexChanged, AddressOf InvalidatePreview : Next
        AddHandler _gradeControl.CheckedChanged, AddressOf InvalidatePreview
        AddHandler _fixedEnd.CheckedChanged, Sub()
                                                 UpdateLengthMode()
                                                 InvalidatePreview()
                                             End Sub
        ' The surface combo also gets InvalidatePreview from the loop above, so a change both
        ' refreshes the length controls and drops the preview.
        AddHandler _surface.SelectedIndexChanged, AddressOf UpdateLengthMode
        AddHandler _previewButton.Click, Async Sub() Await PreviewAsync()
        AddHandler _save.Click, AddressOf SaveBatch
        AddHandler _undo.Click, AddressOf UndoBatch
        AddHandler closeButton.Click, Sub() Close()
        ' Sectors are fetched after the window is shown, so the form appears before that service
        ' call completes.
        AddHandler Shown, AddressOf LoadSectors
        ' The visibility and enabled states are applied by hand once, because the handlers were
        ' attached after LoadOptions set the combos; clearing _loading first lets
        ' InvalidatePreview show the "preview required" text.
        UpdateMode() : UpdateNaming() : UpdateLengthMode() : _loading = False : InvalidatePreview()
    End Sub

    ''' <summary>
    ''' Each page hosts one auto-sizing panel inside a scrolling tab page, and callers add rows to
    ''' that panel.
    ''' </summary>
    Private Function Page(key As String) As TableLayoutPanel
        Dim content = Panel() : Dim pagina As New TabPage(T(key)) With {.AutoScroll = True} : pagina.Controls.Add(content) : _tabs.TabPages.Add(pagina) : Return content
    End Function
    ''' <summary>
    ''' Two columns split 47/53 between labels and inputs; rows are appended by Row and Span.
    ''' </summary>
    Private Shared Function Panel() As TableLayoutPanel
        Dim result As New TableLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Dock = DockStyle.Top, .ColumnCount = 2, .Padding = New Padding(6)}
        result.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 47.0F)) : result.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 53.0F))
        Return result
    End Function
    ''' <summary>
    ''' Appends a new auto-sized row, with a localised label in column 0 and the control filling
    ''' column 1.
    ''' </summary>
    Private Shared Sub Row(layout As TableLayoutPanel, key As String, control As Control)
        Dim rowIndex = layout.RowCount : layout.RowCount += 1 : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(New Label() With {.Text = T(key), .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 5, 6, 5)}, 0, rowIndex)
        control.Dock = DockStyle.Fill : control.Margin = New Padding(3, 4, 3, 4) : layout.Controls.Add(control, 1, rowIndex)
    End Sub
    ''' <summary>
    ''' Appends a new row whose single control spans both columns, used for hints, check boxes and
    ''' nested panels.
    ''' </summary>
    Private Shared Sub Span(layout As TableLayoutPanel, control As Control)
        Dim rowIndex = layout.RowCount : layout.RowCount += 1 : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : control.Margin = New Padding(0, 6, 0, 6) : layout.Controls.Add(control, 0, rowIndex) : layout.SetColumnSpan(control, 2)
    End Sub
    ''' <summary>
    ''' Registers the box in _fields; a repeated key would make Dictionary.Add throw, so each key
    ''' must be created only once.
    ''' </summary>
    Private Function Field(key As String, Optional width As Integer = 150) As TextBox
        Dim value As New TextBox() With {.Width = width, .AccessibleName = T(key), .Name = key} : _fields.Add(key, value) : Return value
    End Function
    ''' <summary>
    ''' Mode index 0 shows the grid inputs and index 1 the section inputs; hidden fields keep their
    ''' values.
    ''' </summary>
    Private Sub UpdateMode()
        _gridPanel.Visible = _mode.SelectedIndex = 0 : _sectionPanel.Visible = _mode.SelectedIndex = 1
    End Sub
    Private Sub UpdateNaming()
        ' Naming index 0 (sequential) enables only the number fields, index 1 (coordinates) only
        ' the coordinate digits and order, and index 2 (combined) enables both.
        Dim showNumber = _naming.SelectedIndex <> 1, showCoordinates = _naming.SelectedIndex <> 0
        For Each key In {"FirstNumber", "NumberDigits"} : _fields(key).Enabled = showNumber : Next
        For Each key In {"EastDigits", "NorthDigits", "ElevationDigits"} : _fields(key).Enabled = showCoordinates : Next : _coordinateOrder.Enabled = showCoordinates
    End Sub
    ''' <summary>
    ''' The end elevation drives the hole only when a surface is chosen and the fixed end box is
    ''' ticked; for example, with typed elevations (index 0), Length stays enabled and the check box
    ''' is disabled even if ticked.
    ''' </summary>
    Private Sub UpdateLengthMode()
        Dim useLength = _surface.SelectedIndex <= 0 OrElse Not _fixedEnd.Checked
        _fixedEnd.Enabled = _surface.SelectedIndex > 0 : _fields("EndElevation").Enabled = Not useLength : _fields("Length").Enabled = useLength
    End Sub
    ''' <summary>
    ''' Clears the preview and its options, empties the grid and disables Save; Undo depends only on
    ''' history and the busy flag.
    ''' </summary>
    Private Sub InvalidatePreview()
        If _loading Then Return
        _preview = Nothing : _previewOptions = Nothing : _save.Enabled = False : _summary.Text = T("PreviewRequired") : _status.Text = ""
        _grid.Rows.Clear() : _undo.Enabled = Not _busy AndAlso _session.History.Count > 0
    End Sub

    ''' <summary>
    ''' And binds tighter than OrElse here: the text fails if neither the current nor the invariant
    ''' culture parses it, or if the parsed value is not finite, and both cases raise
    ''' "InvalidNumbers".
    ''' </summary>
    Private Function Number(key As String) As Double
        Dim value As Double
        If Not Double.TryParse(_fields(key).Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso Not Double.TryParse(_fields(key).Text, NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Not IsFinite(value) Then Throw New ArgumentException("InvalidNumbers")
        Return value
    End Function
    ''' <summary>
    ''' Integers are parsed with the current culture only, and any failure raises the same
    ''' "InvalidNumbers" key.
    ''' </summary>
    Private Function Whole(key As String) As Integer
        Dim value As Integer
        If Not Integer.TryParse(_fields(key).Text, NumberStyles.Integer, CultureInfo.CurrentCulture, value) Then Throw New ArgumentException("InvalidNumbers")
        Return value
    End Function
    ''' <summary>
    ''' Reads the grid and section fields regardless of mode, so an unparsable value in a hidden
    ''' panel still makes this throw; origin comes from the "Section" fields in section mode and
    ''' from the "Origin" fields otherwise.
    ''' </summary>
    Private Function ReadOptions() As DrillGridOptions
        Dim origin = If(_mode.SelectedIndex = 1, "Section", "Origin"), fixedEnd = _surface.SelectedIndex > 0 AndAlso _fixedEnd.Checked, sector = TryCast(_sector.SelectedItem, SondeoPlanningSector)
        ' No selected sector, for example before LoadSectors has finished or when none exist,
        ' stops the read with "RequiredSector".
        If sector Is Nothing Then Throw New ArgumentException("RequiredSector")
        ' Combo indices are cast directly to the option enums, so the item order in each combo
        ' must match the enum order; with a fixed end, Length is set to 100 and the Length box is
        ' not read, while EndElevation comes from its field.
        Return New DrillGridOptions() With {.Mode = CType(_mode.SelectedIndex, DrillGridMode), .Origin = New Point3D(Number(origin & "E"), Number(origin & "N"), Number(origin & "Z")), .LastCollar = New Point3D(Number("LastE"), Number("LastN"), Number("LastZ")), .StepE = Number("StepE"), .StepN = Number("StepN"), .StepZ = Number("StepZ"), .FromE = Whole("FromE"), .FromN = Whole("FromN"), .FromZ = Whole("FromZ"), .ToE = Whole("ToE"), .ToN = Whole("ToN"), .ToZ = Whole("ToZ"), .Rotation = Number("Rotation"), .Stagger = CType(_stagger.SelectedIndex, DrillGridStagger), .EastFirst = _order.SelectedIndex = 0, .Sections = Whole("Sections"), .HolesPerSection = Whole("HolesPerSection"), .AngleAxis = CType(_angleAxis.SelectedIndex, DrillGridAngle), .AngleIncrement = Number("AngleIncrement"), .Azimuth = Number("Azimuth"), .Inclination = Number("Inclination"), .Length = If(fixedEnd, 100.0, Number("Length")), .EndElevation = If(Not fixedEnd, Nothing, CType(Number("EndElevation"), Double?)), .Prefix = _fields("Prefix").Text, .Naming = CType(_naming.SelectedIndex, DrillGridNaming), .FirstNumber = Whole("FirstNumber"), .NumberDigits = Whole("NumberDigits"), .EastDigits = Whole("EastDigits"), .NorthDigits = Whole("NorthDigits"), .ElevationDigits = Whole("ElevationDigits"), .CoordinateOrder = CStr(_coordinateOrder.SelectedItem), .Sector = sector.Id, .Priority = Whole("Priority"), .Category = Whole("Category"), .GradeControl = _gradeControl.Checked}
    End Function
    ''' <summary>
    ''' Writes every option back into the controls with _loading set, so none of these assignments
    ''' invalidates the preview.
    ''' </summary>
    Private Sub LoadOptions(o As DrillGridOptions)
        _loading = True
        ' A missing end elevation is shown as 0, and the fixed-end box is unticked further down.
        For Each item In New Dictionary(Of String, Object) From {{"StepE", o.StepE}, {"StepN", o.StepN}, {"StepZ", o.StepZ}, {"FromE", o.FromE}, {"FromN", o.FromN}, {"FromZ", o.FromZ}, {"ToE", o.ToE}, {"ToN", o.ToN}, {"ToZ", o.ToZ}, {"Rotation", o.Rotation}, {"Sections", o.Sections}, {"HolesPerSection", o.HolesPerSection}, {"AngleIncrement", o.AngleIncrement}, {"Azimuth", o.Azimuth}, {"Inclination", o.Inclination}, {"Length", o.Length}, {"EndElevation", o.EndElevation.GetValueOrDefault()}, {"Prefix", o.Prefix}, {"FirstNumber", o.FirstNumber}, {"NumberDigits", o.NumberDigits}, {"EastDigits", o.EastDigits}, {"NorthDigits", o.NorthDigits}, {"ElevationDigits", o.ElevationDigits}, {"Priority", o.Priority}, {"Category", o.Category}}
            _fields(item.Key).Text = Convert.ToString(item.Value, CultureInfo.CurrentCulture)
        Next
        ' The single Origin point fills both the grid origin and the first section collar fields,
        ' keeping them equal after a load.
        For Each prefix In {"Origin", "Section"} : _fields(prefix & "E").Text = o.Origin.X.ToString(CultureInfo.CurrentCulture) : _fields(prefix & "N").Text = o.Origin.Y.ToString(CultureInfo.CurrentCulture) : _fields(prefix & "Z").Text = o.Origin.Z.ToString(CultureInfo.CurrentCulture) : Next
        _fields("LastE").Text = o.LastCollar.X.ToString(CultureInfo.CurrentCulture) : _fields("LastN").Text = o.LastCollar.Y.ToString(CultureInfo.CurrentCulture) : _fields("LastZ").Text = o.LastCollar.Z.ToString(CultureInfo.CurrentCulture)
        _mode.SelectedIndex = CInt(o.Mode) : _stagger.SelectedIndex = CInt(o.Stagger) : _order.SelectedIndex = If(o.EastFirst, 0, 1) : _angleAxis.SelectedIndex = CInt(o.AngleAxis) : _naming.SelectedIndex = CInt(o.Naming) : _coordinateOrder.SelectedItem = o.CoordinateOrder : _gradeControl.Checked = o.GradeControl : _fixedEnd.Checked = o.EndElevation.HasValue
        ' Matches the sector by Id only when sectors are already loaded; otherwise the selection
        ' is left to LoadSectors.
        If _sector.Items.Count > 0 Then
            For index = 0 To _sector.Items.Count - 1 : If CType(_sector.Items(index), SondeoPlanningSector).Id = o.Sector Then _sector.SelectedIndex = index : Exit For
            Next
        End If
        _loading = False
    End Sub

    ''' <summary>
    ''' Skips work on a disposed form and marshals to the UI thread when called from elsewhere,
    ''' running synchronously in both cases.
    ''' </summary>
    Private Sub OnUI(action As Action)
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then Invoke(action) Else action()
    End Sub
    ''' <summary>
    ''' Save is re-enabled only for a non-empty preview in which no hole has an issue. Clearing busy
    ''' also performs a close that was requested while busy.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        If value Then _busy = True
        _tabs.Enabled = Not value : _previewButton.Enabled = Not value : _save.Enabled = Not value AndAlso _preview IsNot Nothing AndAlso _preview.All(Function(h) h.Issue = "") : _undo.Enabled = Not value AndAlso _session.History.Count > 0
        UseWaitCursor = value : _busy = value : If Not value AndAlso _closeWhenIdle Then Close()
    End Sub
    ''' <summary>
    ''' Shows the translation of the exception message when one exists; if T returns the key itself
    ''' or a text ending in "." plus the key, it counts as untranslated and the raw message is
    ''' shown.
    ''' </summary>
    Private Shared Function ErrorText(ex As Exception) As String
        Dim key = ex.Message, translated = T(key) : Return If(translated <> key AndAlso Not translated.EndsWith("." & key, StringComparison.Ordinal), translated, ex.Message)
    End Function
    ''' <summary>
    ''' Fails with "InvalidTarget" when the hole group index is out of range or that group has been
    ''' deleted since the window opened.
    ''' </summary>
    Private Sub EnsureTarget()
        If _groupIndex < 0 OrElse _groupIndex >= _project.Sondeos.Groups.Count OrElse _project.Sondeos.Groups(_groupIndex).Deleted Then Throw New InvalidOperationException("InvalidTarget")
    End Sub
    ''' <summary>
    ''' Refuses to close while an operation runs; otherwise it saves the current options and surface
    ''' to the session, keeping the earlier options if the fields cannot be parsed.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _busy Then
            e.Cancel = True
        Else
            Try
                _session.Options = ReadOptions()
            Catch ex As ArgumentException
            End Try
            _session.Surface = If(_surface.SelectedIndex <= 0, New EntityRef?(), _targets(_surface.SelectedIndex - 1))
        End If
        MyBase.OnFormClosing(e)
    End Sub
    ''' <summary>
    ''' While busy the window is only hidden, and SetBusy(False) closes it once the running
    ''' operation ends.
    ''' </summary>
    Public Sub CloseForProject()
        _closeWhenIdle = True
        If _busy Then Hide() Else Close()
    End Sub

    ''' <summary>
    ''' Loads sectors on a worker thread, selects the first one, then prefers the sector stored in
    ''' the session options if it is present.
    ''' </summary>
    Private Async Sub LoadSectors(sender As Object, e As EventArgs)
        SetBusy(True) : _status.Text = T("Loading")
        Try
            Dim sectors = Await Task.Run(Function() SondeoPlanningService.Sectors(_source))
            OnUI(Sub()
                     _sector.Items.Clear() : _sector.Items.AddRange(sectors.Cast(Of Object)().ToArray())
                     If sectors.Count > 0 Then _sector.SelectedIndex = 0
                     ' Runs after the first-item default, so the session's sector wins whenever
                     ' its Id is found.
                     If sectors.Any(Function(s) s.Id = _session.Options.Sector) Then _sector.SelectedIndex = sectors.ToList().FindIndex(Function(s) s.Id = _session.Options.Sector)
                     _status.Text = If(sectors.Count = 0, T("RequiredSector"), "")
                 End Sub)
        Catch ex As Exception
            ' The error replaces the loading text, and the sector list keeps whatever it had
            ' before.
            OnUI(Sub() _status.Text = ErrorText(ex))
        Finally
            OnUI(Sub() SetBusy(False))
        End Try
    End Sub
    ''' <summary>
    ''' Discards any old preview first, then reads and validates the inputs on the UI thread before
    ''' the generation runs on a worker.
    ''' </summary>
    Private Async Function PreviewAsync() As Task
        If _busy Then Return
        InvalidatePreview() : SetBusy(True) : _status.Text = T("Checking")
        Try
            EnsureTarget() : Dim options = ReadOptions(), surface As Func(Of ProjectionFace()) = Nothing
            If _surface.SelectedIndex > 0 Then
                Dim target = _targets(_surface.SelectedIndex - 1)
                If _project.GetGroup(target.Tipo, target.GroupIndex).Deleted Then Throw New ArgumentException("InvalidSurface")
                ' The surface is captured here on the UI thread; the returned function is only
                ' invoked inside the worker task.
                surface = LineToolbarOperations.CaptureProjectionTarget(_project, target)
            End If
            Dim holes = Await Task.Run(Function()
                                           ' With no surface chosen a null limit is passed, and
                                           ' the typed collar elevations are used as entered.
                                           Dim collection = If(surface Is Nothing, Nothing, New UpperSurfaceLimit(surface(), CancellationToken.None))
                                           Dim items = SondeoGridPlanning.Generate(options, collection)
                                           Dim names = SondeoGridPlanningService.CheckNames(_source, items.Select(Function(h) h.Name))
                                           ' CheckNames returns issues keyed by hole name; each
                                           ' flagged hole is rebuilt with its issue text, and the
                                           ' others pass through unchanged.
                                           Return items.Select(Function(h) If(names.ContainsKey(h.Name), New DrillGridHole(h.Name, h.Collar, h.Azimuth, h.Inclination, h.Length, h.Section, names(h.Name)), h)).ToArray()
                                       End Function)
            OnUI(Sub()
                     ' An empty result leaves _preview null, which keeps Save disabled even though
                     ' the options are recorded.
                     _preview = If(holes.Length = 0, Nothing, holes) : _previewOptions = options : _grid.SuspendLayout()
                     For Each hole In holes
                         ' The end elevation column is collar Z plus Length times the sine of the
                         ' inclination in degrees; for Z 100, length 50 and inclination -60 this
                         ' is 100 + 50 × (-0.866) ≈ 56.699. Section 0 is shown as blank.
                         Dim index = _grid.Rows.Add(hole.Name, hole.Collar.X.ToString("0.###"), hole.Collar.Y.ToString("0.###"), hole.Collar.Z.ToString("0.###"), (hole.Collar.Z + hole.Length * Math.Sin(hole.Inclination * Math.PI / 180)).ToString("0.###"), hole.Azimuth.ToString("0.###"), hole.Inclination.ToString("0.###"), hole.Length.ToString("0.###"), If(hole.Section = 0, "", hole.Section.ToString()), If(hole.Issue = "", T("Ready"), T(hole.Issue)))
                         If hole.Issue <> "" Then _grid.Rows(index).DefaultCellStyle.ForeColor = Color.IndianRed
                     Next
                     _grid.ResumeLayout()
                     Dim conflicts = holes.Count(Function(h) h.Issue <> "")
                     _summary.Text = T("Summary", holes.Length, holes.Sum(Function(h) h.Length), holes.First().Name, holes.Last().Name)
                     _status.Text = If(conflicts = 0, T("ReadyToSave"), T("Conflicts", conflicts))
                     ' The session keeps these options and surface only after a preview has been
                     ' produced.
                     _session.Options = options : _session.Surface = If(_surface.SelectedIndex <= 0, New EntityRef?(), _targets(_surface.SelectedIndex - 1))
                 End Sub)
        Catch ex As Exception
            OnUI(Sub() _status.Text = ErrorText(ex))
        Finally
            OnUI(Sub() SetBusy(False))
        End Try
    End Function
    ''' <summary>
    ''' Runs only for a preview with no issues, and uses the options captured with that preview, not
    ''' the current field values.
    ''' </summary>
    Private Async Sub SaveBatch(sender As Object, e As EventArgs)
        If _busy OrElse _preview Is Nothing OrElse _previewOptions Is Nothing OrElse _preview.Any(Function(h) h.Issue <> "") Then Return
        SetBusy(True) : _status.Text = T("Saving")
        Try
            ' Each preview hole becomes a PlannedSondeo carrying the batch's sector and priority,
            ' wrapped with the category and grade-control flag.
            EnsureTarget() : Dim options = _previewOptions, holes = _preview.Select(Function(h) New PlannedGridSondeo(New PlannedSondeo(h.Name, options.Sector, h.Collar.X, h.Collar.Y, h.Collar.Z, h.Azimuth, h.Inclination, h.Length, options.Priority), options.Category, options.GradeControl)).ToArray()
            Dim saved = Await Task.Run(Function() SondeoGridPlanningService.Save(_source, holes))
            OnUI(Sub()
                     ' The history entry records the saved batch, its options and the surface so
                     ' undo can restore them. FirstNumber then moves past the saved holes, for
                     ' example 1 plus 20 saved gives 21, so the next batch does not reuse those
                     ' numbers.
                     _session.History.Push(New ValueTuple(Of SavedSondeoGridBatch, DrillGridOptions, EntityRef?)(saved, options, _session.Surface)) : _project.ApplyPlannedSondeoBatch(_groupIndex, saved) : _fields("FirstNumber").Text = (options.FirstNumber + saved.Holes.Count).ToString(CultureInfo.CurrentCulture)
                     ' Setting FirstNumber already invalidated the preview; the session then
                     ' stores the advanced options, and the texts announce the save and prompt for
                     ' the next batch.
                     _session.Options = ReadOptions() : InvalidatePreview() : _summary.Text = T("Saved", saved.Holes.Count) : _status.Text = T("NextBatch")
                 End Sub)
        Catch ex As Exception
            OnUI(Sub()
                     ' Any failure drops the preview, so the batch must be previewed again before
                     ' another save attempt.
                     InvalidatePreview()
                     _status.Text = ErrorText(ex)
                 End Sub)
        Finally
            OnUI(Sub() SetBusy(False))
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation first, with No as the default button, naming how many holes the latest
    ''' batch holds.
    ''' </summary>
    Private Async Sub UndoBatch(sender As Object, e As EventArgs)
        If _busy OrElse _session.History.Count = 0 Then Return
        Dim batch = _session.History.Peek()
        If MessageBox.Show(Me, T("ConfirmUndo", batch.Item1.Holes.Count), T("Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then Await UndoLastBatchAsync()
    End Sub
    ''' <summary>
    ''' Undoes only the most recent batch; it is peeked rather than popped, so history changes only
    ''' after the project check and the service call both succeed.
    ''' </summary>
    Private Async Function UndoLastBatchAsync() As Task
        If _busy OrElse _session.History.Count = 0 Then Return
        Dim batch = _session.History.Peek() : SetBusy(True) : _status.Text = T("Undoing")
        Try
            EnsureTarget()
            ' The project must confirm that the batch can still be removed; otherwise undo stops
            ' with "UndoChanged" and the history stays as it is.
            If Not _project.CanUndoPlannedSondeoBatch(_groupIndex, batch.Item1) Then Throw New InvalidOperationException("UndoChanged")
            Await Task.Run(Sub() SondeoGridPlanningService.Undo(_source, batch.Item1))
            OnUI(Sub()
                     _project.RemovePlannedSondeoBatch(_groupIndex, batch.Item1) : _session.History.Pop() : _session.Options = batch.Item2 : _session.Surface = batch.Item3
                     ' Restores the options and surface the batch was saved with; FindIndex gives
                     ' -1 for a surface no longer listed, which plus one selects the
                     ' typed-elevations entry.
                     LoadOptions(batch.Item2) : _surface.SelectedIndex = If(batch.Item3 Is Nothing, 0, _targets.FindIndex(Function(candidate) candidate.Equals(batch.Item3.Value)) + 1)
                     UpdateLengthMode() : InvalidatePreview() : _summary.Text = T("Undone", batch.Item1.Holes.Count)
                 End Sub)
        Catch ex As Exception
            OnUI(Sub() _status.Text = ErrorText(ex))
        Finally
            OnUI(Sub() SetBusy(False))
        End Try
    End Function
End Class
