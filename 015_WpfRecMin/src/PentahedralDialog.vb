' Builds a non-modal window whose tabs run a chain of steps on a ProyectoGeom. The steps are: an
' initial triangulated surface from a hole group's zone, its extension with optional limits, an
' interpolation grid mesh, database schema setup, interval preparation on a cut grade field,
' interpolation into three variant surfaces, and saving to a .mdb file or a server project. Every
' command goes through RunAsync, which runs one operation at a time, keeps its
' CancellationTokenSource in _cancel and disables the tabs until it ends. Each step reads the UI
' and captures guards and snapshots on the dispatcher thread, does the heavy call in Task.Run,
' then calls CheckCurrent before it writes into the project. Preparation, interpolation and saving
' must run in that order, and string stamps of their inputs make a later step refuse to run once
' an earlier input has changed.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Boreholes
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Capas
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Data.Infrastructure.Access
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>Non-modal workflow for pentahedral preparations and their reusable meshes.</summary>
Public Class PentahedralDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up text in the "Pentahedral" section of LocalizationService and formats it with args.
    ''' Every label, hint and status message in the window comes through here, and several keys are
    ''' built by concatenation, such as "Variant" &amp; category or "Category" &amp; property name.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("Pentahedral", key, args)
    End Function

    ''' <summary>
    ''' Item type of the source combo boxes; Name is the displayed member. Placeholder rows such as
    ''' NoBoundary and NoHoleLimit carry neither Reference nor Group, and that is how HasReference
    ''' and ReplaceChoices tell them apart from real groups.
    ''' </summary>
    Private Class Choice
        Public Property Name As String
        Public Property Reference As EntityRef?
        Public Property Group As IEntityGroup
    End Class
    ''' <summary>One row of the pentahedral interpolation category table.</summary>
    Public Class CalculationCategoryRow
        ''' <summary>
        ''' The category grid edits these properties in place because _categories is its
        ''' ItemsSource. ReadCalculationParameters turns each row into a
        ''' PentahedralCalculation.Category in list order, passing Radius, MinimumIntersections and
        ''' MinimumSpread; Category itself is only the label shown in a read-only column.
        ''' </summary>
        Public Property Category As Integer
        Public Property Radius As Double
        Public Property MinimumIntersections As Integer
        Public Property MinimumSpread As Double
    End Class

#Region "Calculation and interpolation state"

    ''' <summary>
    ''' Inputs of the calculation step. The hole and mesh combos hold Choice items, _calculationZone
    ''' holds zone strings from FillZones, and _cutField holds GradeField items from
    ''' RefreshCalculationFields. The text boxes are parsed by Number only when a command runs, so
    ''' their defaults are plain text.
    ''' </summary>
    Private ReadOnly _calculationHoles As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _calculationMesh As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _calculationZone As New ComboBox
    Private ReadOnly _cutField As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _calculationName As New TextBox
    Private ReadOnly _cutoff As New TextBox With {.Text = "1"}
    Private ReadOnly _minimumThickness As New TextBox With {.Text = "1"}
    Private ReadOnly _overbreak As New TextBox With {.Text = "0.1"}
    Private ReadOnly _maximumWaste As New TextBox With {.Text = "0.5"}
    Private ReadOnly _density As New TextBox With {.Text = "2.5"}
    Private ReadOnly _searchRadius As New TextBox With {.Text = "100"}
    Private ReadOnly _gradePower As New TextBox With {.Text = "2"}
    Private ReadOnly _positionPower As New TextBox With {.Text = "1"}
    Private ReadOnly _prepareCalculation As New Button
    Private ReadOnly _interpolateCalculation As New Button
    Private ReadOnly _saveCalculation As New Button
    ''' <summary>
    ''' Read-only grid filled by ShowIntervals with a DataTable view; its columns are generated from
    ''' that table, so their headers are the localized column names.
    ''' </summary>
    Private ReadOnly _intervalTable As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = True, .Height = 290, .CanUserAddRows = False}
    ''' <summary>
    ''' Editable category grid bound to _categories. Rows can be neither added nor deleted, so it
    ''' keeps the four rows created in BuildCalculationTabs.
    ''' </summary>
    Private ReadOnly _categoryTable As New DataGrid With {.AutoGenerateColumns = True, .Height = 155, .CanUserAddRows = False, .CanUserDeleteRows = False}
    Private _categories As New List(Of CalculationCategoryRow)
    ''' <summary>
    ''' State handed from step to step. _preparedCalculation and _calculationGuards come from
    ''' PrepareIntervals, and _calculatedResult comes from InterpolateIntervals. The two stamps
    ''' record the inputs each step used. _savedCalculation turns the save button off after a save
    ''' until a new preparation or interpolation resets it.
    ''' </summary>
    Private _preparedCalculation As PentahedralCalculation.Preparation
    Private _calculatedResult As PentahedralCalculation.Result
    Private _calculationGuards() As Func(Of Boolean)
    Private _preparationStamp As String
    Private _interpolationStamp As String
    Private _savedCalculation As Boolean

    ''' <summary>
    ''' Adds the calculation and interpolation tabs after the tabs already created, so their
    ''' position in _tabs follows the call order in the constructor, then wires their handlers.
    ''' </summary>
    Private Sub BuildCalculationTabs()
        Dim calculationPage = StepPanel("CalculationTab")
        Hint(calculationPage, "CalculationHint")
        Field(calculationPage, "CalculationName", _calculationName)
        Field(calculationPage, "HoleSource", _calculationHoles)
        Field(calculationPage, "Zone", _calculationZone)
        Field(calculationPage, "CalculationMesh", _calculationMesh)
        Field(calculationPage, "CutField", _cutField)
        Field(calculationPage, "Cutoff", _cutoff)
        Field(calculationPage, "MinimumThickness", _minimumThickness)
        Field(calculationPage, "MaximumWaste", _maximumWaste)
        Field(calculationPage, "Overbreak", _overbreak)
        Field(calculationPage, "Density", _density)
        Hint(calculationPage, "IntervalRules")
        CommandButton(calculationPage, _prepareCalculation, "PrepareCalculation")
        calculationPage.Children.Add(_intervalTable)

        Dim interpolationPage = StepPanel("InterpolationTab")
        Hint(interpolationPage, "InterpolationHint")
        Field(interpolationPage, "SearchRadius", _searchRadius)
        Field(interpolationPage, "GradePower", _gradePower)
        Field(interpolationPage, "PositionPower", _positionPower)
        ' Default categories: category n has radius 10, 25, 50 or 100 and n minimum intersections,
        ' and MinimumSpread keeps its default of 0. The user edits these rows directly in the
        ' grid.
        _categories = New List(Of CalculationCategoryRow) From {
            New CalculationCategoryRow With {.Category = 1, .Radius = 10, .MinimumIntersections = 1},
            New CalculationCategoryRow With {.Category = 2, .Radius = 25, .MinimumIntersections = 2},
            New CalculationCategoryRow With {.Category = 3, .Radius = 50, .MinimumIntersections = 3},
            New CalculationCategoryRow With {.Category = 4, .Radius = 100, .MinimumIntersections = 4}}
        _categoryTable.ItemsSource = _categories
        ' Column headers come from keys such as CategoryRadius or CategoryMinimumSpread. The
        ' Category column is locked so its numbering cannot be edited.
        AddHandler _categoryTable.AutoGeneratingColumn, Sub(sender, e)
                                                           e.Column.Header = T("Category" & e.PropertyName)
                                                           If e.PropertyName = "Category" Then e.Column.IsReadOnly = True
                                                       End Sub
        interpolationPage.Children.Add(_categoryTable)
        Hint(interpolationPage, "CategoryHint")
        CommandButton(interpolationPage, _interpolateCalculation, "InterpolateCalculation")
        Hint(interpolationPage, "SaveCalculationHint")
        CommandButton(interpolationPage, _saveCalculation, "SaveCalculation")

        ' Changing the hole source rebuilds the zones and grade fields, while the other combos
        ' only need the buttons re-evaluated. ReloadChoices sets _reloading while it runs, so
        ' these handlers stay silent and ReloadChoices calls the refresh itself.
        AddHandler _calculationHoles.SelectionChanged, Sub()
                                                           If Not _reloading Then RefreshCalculationFields()
                                                       End Sub
        For Each combo In {_calculationMesh, _calculationZone, _cutField}
            AddHandler combo.SelectionChanged, Sub()
                                                   If Not _reloading Then UpdateCalculationEnabled()
                                               End Sub
        Next

        AddHandler _prepareCalculation.Click, AddressOf PrepareIntervals
        AddHandler _interpolateCalculation.Click, AddressOf InterpolateIntervals
        AddHandler _saveCalculation.Click, AddressOf SaveCalculatedIntervals
    End Sub

    ''' <summary>
    ''' Rebuilds the zone list and the cut-field list for the selected hole group. Only numeric
    ''' assay fields marked UseInCalculations are offered, sorted by Order, yet each GradeField
    ''' keeps the field's position in AssayFields as its Index. Example: if AssayFields is Cu (Order
    ''' 2) then Au (Order 1), the list shows Au with Index 1, then Cu with Index 0.
    ''' </summary>
    Private Sub RefreshCalculationFields()
        FillZones(_calculationHoles, _calculationZone)
        Dim previousCut = TryCast(_cutField.SelectedItem, PentahedralCalculation.GradeField)
        Dim fields As New List(Of PentahedralCalculation.GradeField)
        If HasReference(_calculationHoles) Then
            Dim source = Selected(_calculationHoles)
            ' The CType to SondeoGroup holds because ReloadChoices fills the hole combos only from
            ' Sondeo groups.
            Dim group = CType(source.Group, SondeoGroup)
            For Each index In Enumerable.Range(0, group.AssayFields.Count).OrderBy(Function(i) group.AssayFields(i).Order)
                If group.AssayFields(index).IsNumeric AndAlso group.AssayFields(index).UseInCalculations Then fields.Add(New PentahedralCalculation.GradeField(group.AssayFields(index).Name, index, group.AssayFields(index).SourceElementId))
            Next
        End If
        _cutField.ItemsSource = fields
        ' The previous cut stays selected only if a field with the same Index and Name is still
        ' offered. Otherwise the first field is selected, or Nothing for an empty list, which
        ' keeps the prepare button disabled.
        _cutField.SelectedItem = If(fields.FirstOrDefault(Function(f) previousCut IsNot Nothing AndAlso f.Index = previousCut.Index AndAlso f.Name = previousCut.Name), fields.FirstOrDefault)
        UpdateCalculationEnabled()
    End Sub

    ''' <summary>
    ''' [on] is true only while the window is open and active, the project is not disposed and no
    ''' operation holds _cancel. On top of that, prepare needs holes, a mesh and a cut field,
    ''' interpolate needs a preparation, and save needs an unsaved result.
    ''' </summary>
    Private Sub UpdateCalculationEnabled()
        Dim [on] = _active AndAlso Not _closed AndAlso Not _project.IsDisposed AndAlso _cancel Is Nothing
        _prepareCalculation.IsEnabled = [on] AndAlso HasReference(_calculationHoles) AndAlso HasReference(_calculationMesh) AndAlso _cutField.SelectedItem IsNot Nothing
        _interpolateCalculation.IsEnabled = [on] AndAlso _preparedCalculation IsNot Nothing
        _saveCalculation.IsEnabled = [on] AndAlso _calculatedResult IsNot Nothing AndAlso Not _savedCalculation
    End Sub

    ''' <summary>
    ''' Commits any pending cell and row edit in the category grid before reading _categories,
    ''' because typed values stay in the editor until they are committed. A refused commit is
    ''' reported as InvalidNumber. Text boxes go through Number, and PentahedralCalculation.Validate
    ''' has the final say on the combined parameters.
    ''' </summary>
    Private Function ReadCalculationParameters() As PentahedralCalculation.Parameters
        If Not _categoryTable.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
           Not _categoryTable.CommitEdit(DataGridEditingUnit.Row, True) Then
            Throw New ArgumentException(T("InvalidNumber"))
        End If
        Dim categories = _categories.Select(Function(c) New PentahedralCalculation.Category(c.Radius, c.MinimumIntersections, c.MinimumSpread)).ToArray
        Dim result As New PentahedralCalculation.Parameters(Number(_cutoff), Number(_minimumThickness), Number(_overbreak), Number(_maximumWaste), Number(_density), Number(_searchRadius), Number(_gradePower), Number(_positionPower), categories)
        PentahedralCalculation.Validate(result)
        Return result
    End Function

    ' Distances and the direction are mesh values; the cut search, thresholds and
    ' the variable operating thickness depend on the hole data and interval rules.
    Private Function PreparationStamp() As String
        ' Stamp of every input the preparation depends on, joined with "|". For example, holes
        ' group 0, mesh group 3, zone Z1 and cut Au at index 2 start the string "0|3|Z1|2|Au|",
        ' followed by the four interval thresholds. InterpolateIntervals compares it with
        ' _preparationStamp, so changing any of these inputs forces a new preparation.
        ' RequireSource also makes it throw if a source is no longer valid.
        Dim holes = RequireSource(_calculationHoles)
        Dim mesh = RequireSource(_calculationMesh)
        Dim cut = TryCast(_cutField.SelectedItem, PentahedralCalculation.GradeField)
        If cut Is Nothing Then Throw New ArgumentException(T("CutField"))
        Return String.Join("|", holes.GroupIndex, mesh.GroupIndex, CStr(_calculationZone.SelectedItem), cut.Index, cut.Name, Number(_cutoff), Number(_minimumThickness), Number(_overbreak), Number(_maximumWaste))
    End Function

    Private Function InterpolationStamp() As String
        ' Extends the preparation stamp with the interpolation inputs and the trimmed calculation
        ' name. The inputs are density, search radius, both powers, and each category's ToString
        ' joined by ";". SaveCalculatedIntervals therefore refuses to save once any of these, or
        ' the name, has changed. Reading the parameters validates them, so invalid input throws
        ' here.
        Dim parameters = ReadCalculationParameters()
        Return String.Join("|", PreparationStamp(), parameters.Density, parameters.Radius, parameters.Power, parameters.PositionPower, String.Join(";", parameters.Categories.Select(Function(c) c.ToString)), _calculationName.Text.Trim)
    End Function

    ''' <summary>
    ''' Shows the preparation as a table with twelve fixed columns, then one Double column per grade
    ''' field headed "name (index)". Hole, IntervalType and Diagnostic are strings; the other fixed
    ''' columns are Double. Grade f of an interval goes to column 12 + f, so with fields Au and Ag,
    ''' Ag fills column 13.
    ''' </summary>
    Private Sub ShowIntervals(ByVal prepared As PentahedralCalculation.Preparation)
        Dim table As New System.Data.DataTable
        Dim columns = {"Hole", "Occurrence", "IntervalType", "From", "To", "Apparent", "True", "Angle", "ShiftX", "ShiftY", "ShiftZ", "Diagnostic"}
        For c = 0 To columns.Length - 1
            Dim column = columns(c)
            table.Columns.Add(T("Table" & column), If(New String() {"Hole", "IntervalType", "Diagnostic"}.Contains(column), GetType(String), GetType(Double)))
        Next
        For Each f In prepared.Fields
            table.Columns.Add(f.Name & " (" & f.Index & ")", GetType(Double))
        Next
        ' An intersection without intervals still gets one row with the hole, occurrence, zone
        ' from and to, and the diagnostic, leaving the interval columns empty. An intersection
        ' with intervals gets one row per interval and an empty diagnostic.
        For Each h In prepared.Intersections
            If h.Intervals.Length = 0 Then
                Dim noIntervalRow = table.NewRow
                noIntervalRow(0) = h.HoleName
                noIntervalRow(1) = h.Occurrence
                noIntervalRow(3) = h.ZoneFrom
                noIntervalRow(4) = h.ZoneTo
                noIntervalRow(11) = h.Diagnostic
                table.Rows.Add(noIntervalRow)
            End If
            For Each interval In h.Intervals
                Dim row = table.NewRow
                row(0) = h.HoleName
                row(1) = h.Occurrence
                ' The interval type is localized from its Category through keys such as Variant1,
                ' the same keys that name the interpolated surfaces.
                row(2) = T("Variant" & interval.Category)
                row(3) = interval.From
                row(4) = interval.To
                row(5) = interval.Apparent
                row(6) = interval.TrueThickness
                row(7) = h.Angle
                row(8) = interval.Shift.X
                row(9) = interval.Shift.Y
                row(10) = interval.Shift.Z
                row(11) = ""
                For f = 0 To interval.Grades.Length - 1
                    row(12 + f) = interval.Grades(f)
                Next
                table.Rows.Add(row)
            Next
        Next
        _intervalTable.ItemsSource = table.DefaultView
    End Sub

    ''' <summary>
    ''' Prepares intervals for the selected holes, zone and mesh. The calculation name is validated
    ''' here too, so a bad name fails before the long work starts. Inputs, guards, the hole snapshot
    ''' and the mesh surface are all taken on the UI thread; only PentahedralCalculation.Prepare
    ''' runs in Task.Run.
    ''' </summary>
    Private Async Sub PrepareIntervals(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           CapaCalculationWriter.ValidateName(_calculationName.Text)
                           Dim holeRef = RequireSource(_calculationHoles)
                           Dim meshRef = RequireSource(_calculationMesh)
                           Dim zone = CStr(_calculationZone.SelectedItem)
                           If String.IsNullOrWhiteSpace(zone) Then Throw New ArgumentException(T("Zone"))
                           Dim parameters = ReadCalculationParameters()
                           Dim stamp = PreparationStamp()
                           Dim cut = CType(_cutField.SelectedItem, PentahedralCalculation.GradeField)
                           ' Orders all offered grade fields with the cut field first. OrderBy is
                           ' stable, so the other fields keep their list order. Example: Au(0),
                           ' Ag(2), Cu(5) with Ag as the cut gives Ag, Au, Cu.
                           Dim fields = Enumerable.Cast(Of PentahedralCalculation.GradeField)(_cutField.Items).OrderBy(Function(f) If(f.Index = cut.Index, 0, 1)).ToArray
                           ' These guards are checked by CheckCurrent after the background work
                           ' and kept in _calculationGuards for the interpolation and save steps.
                           Dim guards() As Func(Of Boolean) = {PentahedralOperations.CaptureGuard(_project, holeRef), PentahedralOperations.CaptureGuard(_project, meshRef)}
                           ' The hole group is written and read back through SondeoSnapshotCodec,
                           ' and Prepare receives the decoded snapshot's holes rather than the
                           ' project's group.
                           Dim snapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(_project.Sondeos.Groups(holeRef.GroupIndex), _project.Sondeos.GetSondeosOfGroup(holeRef.GroupIndex)))
                           Dim surface = PentahedralOperations.CaptureSurface(_project, meshRef.GroupIndex)
                           Dim prepared = Await Task.Run(Function() PentahedralCalculation.Prepare(surface, snapshot.Holes, zone, fields, parameters, token), token)
                           token.ThrowIfCancellationRequested()
                           ' Nothing is stored unless the guards still hold. Storing a new
                           ' preparation clears any earlier result and the saved flag, so save
                           ' stays disabled until interpolation runs again.
                           CheckCurrent(guards)
                           _preparedCalculation = prepared
                           _calculationGuards = guards
                           _preparationStamp = stamp
                           _calculatedResult = Nothing
                           _savedCalculation = False
                           ShowIntervals(prepared)
                           ' The status counts intersections with three intervals and
                           ' intersections with none; those with one or two intervals fall in
                           ' neither count.
                           _status.Text = T("IntervalsReady", prepared.Intersections.Count(Function(i) i.Intervals.Length = 3), prepared.Intersections.Count(Function(i) i.Intervals.Length = 0))
                       End Function)
    End Sub

    Private Async Sub InterpolateIntervals(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           ' Refuses to run when there is no preparation or the preparation inputs
                           ' differ from those used, then checks the stored guards before any
                           ' work.
                           If _preparedCalculation Is Nothing OrElse PreparationStamp() <> _preparationStamp Then Throw New ArgumentException(T("PrepareAgain"))
                           CheckCurrent(_calculationGuards)
                           Dim parameters = ReadCalculationParameters()
                           Dim stamp = InterpolationStamp()
                           ' Rebuilds the Preparation with the current parameters while reusing
                           ' its mesh, zone, fields and intersections. Density, radius, powers and
                           ' categories can therefore change without preparing again.
                           Dim prepared = New PentahedralCalculation.Preparation(_preparedCalculation.Mesh, _preparedCalculation.Zone, _preparedCalculation.Fields, parameters, _preparedCalculation.Intersections)
                           Dim result = Await Task.Run(Function() PentahedralCalculation.Interpolate(prepared, token), token)
                           token.ThrowIfCancellationRequested()
                           CheckCurrent(_calculationGuards)
                           ' Requires at least one face in the first variant whose three vertices
                           ' all have Confidence above zero. Otherwise it throws before anything
                           ' is added to the project.
                           If Not result.Variants(0).Mesh.Faces.Any(Function(f) {f.A, f.B, f.C}.All(Function(v) result.Variants(0).Vertices(v).Confidence > 0)) Then Throw New ArgumentException(T("NoClassifiedTriangles"))
                           ' Builds one surface name per variant: the trimmed calculation name, a
                           ' dash, and the Variant1 to Variant3 text.
                           Dim names = Enumerable.Range(1, 3).Select(Function(i) _calculationName.Text.Trim & " — " & T("Variant" & i)).ToArray
                           ' Surfaces are added only after the guards and the confidence check
                           ' pass, and each returned triangle id is passed to _refresh.
                           Dim triangles = PentahedralOperations.AddCalculationSurfaces(_project, result, names)
                           _calculatedResult = result
                           _interpolationStamp = stamp
                           _savedCalculation = False
                           For Each triangleId In triangles
                               _refresh(TipoEntidad.Triangulo, triangleId)
                           Next
                           _status.Text = T("InterpolationReady", result.Contributions.Length)
                       End Function)
    End Sub

    Private Async Sub SaveCalculatedIntervals(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           ' Saving needs a stored result whose interpolation stamp still matches
                           ' the current inputs. That stamp also covers the preparation inputs and
                           ' the name.
                           If _calculatedResult Is Nothing OrElse InterpolationStamp() <> _interpolationStamp Then Throw New ArgumentException(T("InterpolateAgain"))
                           CheckCurrent(_calculationGuards)
                           Dim name = CapaCalculationWriter.ValidateName(_calculationName.Text)
                           Dim result = _calculatedResult
                           ' Engine index 0 means the .mdb file; indices 1 and 2 need a server
                           ' project chosen on the database tab. These values are read on the UI
                           ' thread before Task.Run.
                           Dim useAccess = _databaseType.SelectedIndex = 0
                           Dim file = _databaseFile.Text.Trim
                           Dim deposit = TryCast(_databaseProject.SelectedItem, DepositInfo)
                           If Not useAccess AndAlso deposit Is Nothing Then Throw New ArgumentException(T("DatabaseChooseProject"))
                           Dim saved = Await Task.Run(Function()
                                                          ' For a file target, CreateAccess runs first, then
                                                          ' the engine opens the path returned by
                                                          ' ValidateAccessPath. A server target gets its
                                                          ' engine from DatabaseEngineFactory. The Using block
                                                          ' disposes the engine once Save returns or throws.
                                                          If useAccess Then CapaDatabaseSchema.CreateAccess(file, token)
                                                          Using database As IDatabaseEngine = If(useAccess, CType(New AccessDatabaseEngine(CapaDatabaseSchema.ValidateAccessPath(file)), IDatabaseEngine), DatabaseEngineFactory.Create(deposit, RecMinPaths.AppDataPath))
                                                              ' Save receives a callback that, for a given mesh id
                                                              ' and triangle id, builds the tables from the stored
                                                              ' result and name and wraps the shared and
                                                              ' calculation tables in a Payload.
                                                              Return CapaCalculationWriter.Save(database, If(useAccess, BlockDatabaseType.MDB, deposit.TipoBd), name, Function(meshId, triangleId)
                                                                                                                                                                         Dim tables = PentahedralCalculationTables.Build(result, name, meshId, triangleId, token)
                                                                                                                                                                         Return New CapaCalculationWriter.Payload(tables.[Shared], tables.Calculation)
                                                                                                                                                                     End Function, token)
                                                          End Using
                                                      End Function, token)
                           ' Marks the result as saved, so the save button stays off until the
                           ' next preparation or interpolation. The status shows the saved name,
                           ' its triangle count, and the file or the project and database.
                           _savedCalculation = True
                           _status.Text = T("CalculationSaved", saved.Name, saved.Triangles, If(useAccess, file, deposit.Nombre & " / " & deposit.BdGeodata))
                       End Function)
    End Sub

#End Region

#Region "Database persistence"

    ''' <summary>
    ''' Database tab state. In _databaseType, index 0 is the .mdb file and indices 1 and 2 are
    ''' server engines; only one of the file panel and the project panel is shown at a time.
    ''' _databaseDeposits holds the server entries read from the deposits XML.
    ''' </summary>
    Private ReadOnly _databaseType As New ComboBox
    Private ReadOnly _databaseProject As New ComboBox With {.DisplayMemberPath = "Nombre"}
    Private ReadOnly _databaseFile As New TextBox
    Private ReadOnly _databaseBrowse As New Button
    Private ReadOnly _databaseCreate As New Button
    Private ReadOnly _databaseDestination As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 8)}
    Private ReadOnly _databaseFilePanel As New StackPanel
    Private ReadOnly _databaseProjectPanel As New StackPanel
    Private _databaseDeposits As New List(Of DepositInfo)
    ''' <summary>
    ''' Starts True so that RefreshDatabaseProjects and UpdateDatabaseEnabled do nothing until
    ''' BuildDatabaseTab has finished. RefreshDatabaseProjects also sets it while it swaps the
    ''' project list.
    ''' </summary>
    Private _databaseInitializing As Boolean = True

    ''' <summary>
    ''' Builds the database tab, chooses the initial engine and file values, then wires the handlers
    ''' and runs the first project refresh.
    ''' </summary>
    Private Sub BuildDatabaseTab()
        Dim databasePage = StepPanel("DatabaseTab")
        Hint(databasePage, "DatabaseHint")
        _databaseType.ItemsSource = {T("DatabaseMdb"), "PostgreSQL", "MariaDB / MySQL"}
        _databaseType.SelectedIndex = 0
        Field(databasePage, "DatabaseEngine", _databaseType)
        Field(_databaseFilePanel, "DatabaseFile", _databaseFile)
        _databaseBrowse.Content = T("DatabaseBrowse")
        _databaseBrowse.Padding = New Thickness(8, 4, 8, 4)
        _databaseBrowse.HorizontalAlignment = HorizontalAlignment.Right
        _databaseFilePanel.Children.Add(_databaseBrowse)
        databasePage.Children.Add(_databaseFilePanel)
        Field(_databaseProjectPanel, "DatabaseProject", _databaseProject)
        databasePage.Children.Add(_databaseProjectPanel)
        databasePage.Children.Add(_databaseDestination)
        Hint(databasePage, "DatabaseExistingHint")
        CommandButton(databasePage, _databaseCreate, "DatabaseCreate")

        ' Any failure while loading deposits is swallowed and leaves the list empty, so no server
        ' project can be chosen.
        Try
            _databaseDeposits = DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath).Where(Function(d) d.IsServer).ToList
        Catch
        End Try
        ' When the project's default deposit resolves to a server deposit, the engine preselects
        ' index 1 for BlockDatabaseType.PostgreSQL and index 2 for any other type.
        Dim previous = _project.DefaultDeposit?.Resolve(_databaseDeposits)
        If previous IsNot Nothing Then _databaseType.SelectedIndex = If(previous.TipoBd = BlockDatabaseType.PostgreSQL, 1, 2)
        ' The default file is NPS_Capas.mdb in the folder of the default deposit's FileAccess path
        ' when that folder exists, otherwise in the user's Documents folder.
        Dim documents = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If _project.DefaultDeposit IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_project.DefaultDeposit.FileAccess) Then
            Dim folder = Path.GetDirectoryName(_project.DefaultDeposit.FileAccess)
            If Directory.Exists(folder) Then documents = folder
        End If
        _databaseFile.Text = Path.Combine(documents, "NPS_Capas.mdb")

        AddHandler _databaseType.SelectionChanged, Sub()
                                                       RefreshDatabaseProjects()
                                                   End Sub
        AddHandler _databaseProject.SelectionChanged, Sub()
                                                          UpdateDatabaseEnabled()
                                                      End Sub
        AddHandler _databaseFile.TextChanged, Sub()
                                                  UpdateDatabaseEnabled()
                                              End Sub
        ' OverwritePrompt is off so an existing .mdb can be picked without a replace warning. The
        ' dialog only sets the path; nothing is written here.
        AddHandler _databaseBrowse.Click, Sub()
                                              Dim dialog As New Microsoft.Win32.SaveFileDialog With {
                                                    .Title = T("DatabaseBrowse"), .Filter = T("DatabaseFilter"), .DefaultExt = ".mdb",
                                                    .AddExtension = True, .FileName = Path.GetFileName(_databaseFile.Text),
                                                    .OverwritePrompt = False}
                                              Dim folder = Path.GetDirectoryName(_databaseFile.Text)
                                              If Directory.Exists(folder) Then dialog.InitialDirectory = folder
                                              If dialog.ShowDialog(Me) = True Then _databaseFile.Text = dialog.FileName
                                          End Sub
        AddHandler _databaseCreate.Click, AddressOf InitializeDatabase
        ' Clearing the flag first lets RefreshDatabaseProjects run once, now that all controls
        ' exist.
        _databaseInitializing = False
        RefreshDatabaseProjects()
    End Sub

    ''' <summary>
    ''' Filters deposits for the chosen engine: index 1 keeps PostgreSQL deposits, and any other
    ''' index keeps MariaDB and MySQL ones. The flag suppresses the UpdateDatabaseEnabled calls
    ''' fired by the ItemsSource and SelectedItem changes, and Finally clears it and runs one
    ''' update.
    ''' </summary>
    Private Sub RefreshDatabaseProjects()
        If _databaseInitializing Then Return
        _databaseInitializing = True
        Try
            Dim previous = TryCast(_databaseProject.SelectedItem, DepositInfo)
            Dim projects = _databaseDeposits.Where(Function(d) If(_databaseType.SelectedIndex = 1, d.TipoBd = BlockDatabaseType.PostgreSQL, d.TipoBd = BlockDatabaseType.MariaDB OrElse d.TipoBd = BlockDatabaseType.MySQL)).ToList
            _databaseProject.ItemsSource = projects
            ' Keeps the previous project only if the same DepositInfo instance is in the new list.
            ' Otherwise it falls back to the default deposit resolved against this list, which may
            ' be Nothing.
            _databaseProject.SelectedItem = If(projects.FirstOrDefault(Function(d) ReferenceEquals(d, previous)), _project.DefaultDeposit?.Resolve(projects))
        Finally
            _databaseInitializing = False
            UpdateDatabaseEnabled()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the file panel or the project panel and sets the destination text. The create button
    ''' is enabled only when idle and a destination exists: a non-blank path for the file, or a
    ''' selected deposit for a server.
    ''' </summary>
    Private Sub UpdateDatabaseEnabled()
        If _databaseInitializing Then Return
        Dim useAccess = _databaseType.SelectedIndex = 0
        Dim deposit As DepositInfo = TryCast(_databaseProject.SelectedItem, DepositInfo)
        _databaseFilePanel.Visibility = If(useAccess, Visibility.Visible, Visibility.Collapsed)
        _databaseProjectPanel.Visibility = If(useAccess, Visibility.Collapsed, Visibility.Visible)
        _databaseDestination.Text = If(useAccess, T("DatabaseMdbDestination"), If(deposit Is Nothing, T("DatabaseChooseProject"), T("DatabaseServerDestination", deposit?.Nombre, deposit?.BdGeodata)))
        Dim enabled = If(useAccess, Not String.IsNullOrWhiteSpace(_databaseFile.Text), deposit IsNot Nothing)
        _databaseCreate.IsEnabled = _active AndAlso Not _closed AndAlso Not _project.IsDisposed AndAlso _cancel Is Nothing AndAlso enabled
    End Sub

    ''' <summary>
    ''' Creates or checks the schema. Engine, path and project are read on the UI thread before
    ''' RunAsync. The file path is validated before CreateAccess, and a server deposit must be
    ''' present and marked IsServer. The status reports the created and existing table counts from
    ''' the Result.
    ''' </summary>
    Private Async Sub InitializeDatabase(sender As Object, e As RoutedEventArgs)
        Dim useAccess = _databaseType.SelectedIndex = 0
        Dim file = _databaseFile.Text.Trim
        Dim deposit = TryCast(_databaseProject.SelectedItem, DepositInfo)
        Await RunAsync(Async Function(token As CancellationToken)
                           Dim result As CapaDatabaseSchema.Result
                           If useAccess Then
                               file = CapaDatabaseSchema.ValidateAccessPath(file)
                               result = Await Task.Run(Function() CapaDatabaseSchema.CreateAccess(file, token), token)
                           Else
                               If deposit Is Nothing OrElse Not deposit.IsServer Then Throw New ArgumentException(T("DatabaseChooseProject"))
                               result = Await Task.Run(Function() CapaDatabaseSchema.EnsureProject(deposit, RecMinPaths.AppDataPath, token), token)
                           End If
                           _status.Text = T("DatabaseReady", If(useAccess, file, deposit.Nombre & " / " & deposit.BdGeodata), result.CreatedTables, result.ExistingTables)
                       End Function)
    End Sub

#End Region

#Region "Workflow state"

    ''' <summary>
    ''' Workflow state for the mesh steps and the shared run control. _cancel is set while RunAsync
    ''' runs an operation, except for the brief windows where SelectResult and GenerateGrid clear
    ''' it. _active goes False on close or deactivation, _closing records a close requested during
    ''' work, and _reloading mutes selection handlers during ReloadChoices.
    ''' </summary>
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of TipoEntidad, Integer)
    Private ReadOnly _tabs As New TabControl
    Private ReadOnly _holes As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _zone As New ComboBox
    Private ReadOnly _outerEdge As New TextBox With {.Text = "0"}
    Private ReadOnly _extensionSource As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _extension As New TextBox With {.Text = "25"}
    Private ReadOnly _limitHoles As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _limitZone As New ComboBox
    Private ReadOnly _boundary As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _limitMode As New ComboBox
    Private ReadOnly _gridSource As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _dx As New TextBox With {.Text = "5"}
    Private ReadOnly _dy As New TextBox With {.Text = "5"}
    Private ReadOnly _surfaceButton As New Button
    Private ReadOnly _extendButton As New Button
    Private ReadOnly _gridButton As New Button
    Private ReadOnly _reload As New Button
    Private ReadOnly _close As New Button
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 8, .Margin = New Thickness(0, 4, 0, 8)}
    Private _cancel As CancellationTokenSource
    Private _active As Boolean = True
    Private _closed As Boolean
    Private _closing As Boolean
    Private _reloading As Boolean

    Public ReadOnly Property Project As ProyectoGeom
        Get
            Return _project
        End Get
    End Property

    ''' <summary>
    ''' Builds the layout, wires the handlers, subscribes to ProyectoModificado, loads the choices
    ''' and selects the given source. Tabs are added in creation order (initial, extension, grid,
    ''' database, calculation, interpolation), so their indices run 0 to 5.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, source As EntityRef, refresh As Action(Of TipoEntidad, Integer), Optional startStep As Integer = -1)
        _project = project
        _refresh = refresh
        Title = T("Title")
        Width = 590
        Height = 740
        MinWidth = 510
        MinHeight = 440
        ' Height is capped at the work area minus 40 so the window fits on screen; each tab's
        ' content scrolls inside its ScrollViewer.
        MaxHeight = SystemParameters.WorkArea.Height - 40
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ResizeMode = ResizeMode.CanResize
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim root As New DockPanel With {.Margin = New Thickness(16)}
        root.SetResourceReference(Panel.BackgroundProperty, "AppBackgroundBrush")
        Dim top As New StackPanel
        top.Children.Add(New TextBlock With {.Text = T("WorkflowHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
        _reload.Content = T("ReloadNodes")
        _reload.HorizontalAlignment = HorizontalAlignment.Right
        _reload.Padding = New Thickness(8, 4, 8, 4)
        top.Children.Add(_reload)
        top.Margin = New Thickness(0, 0, 0, 10)
        DockPanel.SetDock(top, Dock.Top)
        root.Children.Add(top)

        Dim bottom As New StackPanel
        bottom.Children.Add(_status)
        bottom.Children.Add(_progress)
        _close.HorizontalAlignment = HorizontalAlignment.Right
        _close.Padding = New Thickness(12, 6, 12, 6)
        bottom.Children.Add(_close)
        DockPanel.SetDock(bottom, Dock.Bottom)
        root.Children.Add(bottom)

        Dim commonPage = StepPanel("InitialTab")
        Field(commonPage, "HoleSource", _holes)
        Field(commonPage, "Zone", _zone)
        Field(commonPage, "OuterEdge", _outerEdge)
        Hint(commonPage, "InitialHint")
        CommandButton(commonPage, _surfaceButton, "InitialButton")

        Dim extendPage = StepPanel("ExtendTab")
        Field(extendPage, "MeshSource", _extensionSource)
        Field(extendPage, "Extension", _extension)
        Hint(extendPage, "ExtensionHint")
        Field(extendPage, "LimitHoles", _limitHoles)
        Field(extendPage, "LimitZone", _limitZone)
        Field(extendPage, "Boundary", _boundary)
        Field(extendPage, "LimitMode", _limitMode)
        _limitMode.ItemsSource = {T("Footprint"), T("Below"), T("Above")}
        _limitMode.SelectedIndex = 0
        Hint(extendPage, "LimitHint")
        CommandButton(extendPage, _extendButton, "ExtendButton")

        Dim gridPage = StepPanel("GridTab")
        Field(gridPage, "MeshSource", _gridSource)
        Field(gridPage, "SpacingX", _dx)
        Field(gridPage, "SpacingY", _dy)
        Hint(gridPage, "GridHint")
        CommandButton(gridPage, _gridButton, "GridButton")

        BuildDatabaseTab()
        BuildCalculationTabs()
        root.Children.Add(_tabs)
        Content = root

        AddHandler _holes.SelectionChanged, Sub()
                                                If Not _reloading Then FillZones(_holes, _zone) : UpdateEnabled()
                                            End Sub
        AddHandler _limitHoles.SelectionChanged, Sub()
                                                     If Not _reloading Then FillZones(_limitHoles, _limitZone) : UpdateEnabled()
                                                 End Sub
        For Each combo In {_zone, _extensionSource, _gridSource, _boundary, _limitZone}
            AddHandler combo.SelectionChanged, Sub()
                                                   If Not _reloading Then UpdateEnabled()
                                               End Sub
        Next
        AddHandler _surfaceButton.Click, AddressOf GenerateInitial
        AddHandler _extendButton.Click, AddressOf GenerateExtension
        AddHandler _gridButton.Click, AddressOf GenerateGrid
        AddHandler _reload.Click, Sub() ReloadChoices()
        ' The same button cancels running work or closes the window, and UpdateEnabled switches
        ' its text between Close and Cancel.
        AddHandler _close.Click, Sub() If _cancel IsNot Nothing Then _cancel.Cancel() Else Close()
        ' A close while work runs is refused: it is remembered in _closing and the work is
        ' cancelled. RunAsync's Finally then calls Close again once the task has ended.
        AddHandler Closing, Sub(sender, e)
                                If _cancel IsNot Nothing Then
                                    _closing = True
                                    _cancel.Cancel()
                                    e.Cancel = True
                                End If
                            End Sub
        ' Once closed, the window stops listening to project changes, so ProjectChanged no longer
        ' reaches it.
        AddHandler Closed, Sub()
                               _closed = True
                               _active = False
                               RemoveHandler _project.ProyectoModificado, AddressOf ProjectChanged
                           End Sub
        ' Reactivating the window reloads the choices when idle, picking up groups changed
        ' elsewhere.
        AddHandler Activated, Sub()
                                  If _cancel Is Nothing Then ReloadChoices()
                              End Sub
        AddHandler _project.ProyectoModificado, AddressOf ProjectChanged
        ReloadChoices()
        SelectEntry(source, startStep)
        _status.Text = T("Ready")
    End Sub

    ''' <summary>
    ''' Appends a scrollable tab and returns its panel, so the order of StepPanel calls decides the
    ''' tab order.
    ''' </summary>
    Private Function StepPanel(key As String) As StackPanel
        Dim result As New StackPanel With {.Margin = New Thickness(12)}
        _tabs.Items.Add(New TabItem With {.Header = T(key), .Content = New ScrollViewer With {.Content = result, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}})
        Return result
    End Function

    Private Shared Sub Field(panel As StackPanel, key As String, control As Control)
        panel.Children.Add(New TextBlock With {.Text = T(key), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 3)})
        control.Padding = New Thickness(5)
        panel.Children.Add(control)
    End Sub

    Private Shared Sub Hint(panel As StackPanel, key As String)
        panel.Children.Add(New TextBlock With {.Text = T(key), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 8)})
    End Sub

    Private Shared Sub CommandButton(panel As StackPanel, button As Button, key As String)
        button.Content = T(key)
        button.Padding = New Thickness(8)
        button.Margin = New Thickness(0, 12, 0, 6)
        panel.Children.Add(button)
    End Sub

    ''' <summary>
    ''' Points the window at a hole group or a triangulation; it does nothing while work runs or
    ''' after deactivation. A Sondeo source is selected in all three hole combos, a Triangulo source
    ''' in all three mesh combos, and a combo that does not offer the reference loses its selection.
    ''' startStep picks the tab but is capped at 2, the grid tab. Without it, a hole source opens
    ''' tab 0 and any other type opens tab 1.
    ''' </summary>
    Public Sub SelectEntry(source As EntityRef, Optional startStep As Integer = -1)
        If _cancel IsNot Nothing OrElse Not _active Then Return
        ReloadChoices()
        If source.Tipo = TipoEntidad.Sondeo Then
            SelectReference(_holes, source)
            SelectReference(_limitHoles, source)
            SelectReference(_calculationHoles, source)
        ElseIf source.Tipo = TipoEntidad.Triangulo Then
            SelectReference(_extensionSource, source)
            SelectReference(_gridSource, source)
            SelectReference(_calculationMesh, source)
        End If
        _tabs.SelectedIndex = If(startStep >= 0, Math.Min(2, startStep), If(source.Tipo <> TipoEntidad.Sondeo, 1, 0))
        UpdateEnabled()
    End Sub

    Private Shared Function Selected(combo As ComboBox) As Choice
        Return TryCast(combo.SelectedItem, Choice)
    End Function

    ''' <summary>
    ''' False for an empty selection and for placeholder rows, which have no Reference.
    ''' </summary>
    Private Shared Function HasReference(combo As ComboBox) As Boolean
        Dim choice = Selected(combo)
        Return choice IsNot Nothing AndAlso choice.Reference.HasValue
    End Function

    ''' <summary>
    ''' Selects the Choice with an equal Reference, or clears the selection when none matches.
    ''' </summary>
    Private Shared Sub SelectReference(combo As ComboBox, reference As EntityRef)
        combo.SelectedItem = combo.Items.OfType(Of Choice).FirstOrDefault(Function(c) c.Reference.HasValue AndAlso c.Reference.Value.Equals(reference))
    End Sub

    ''' <summary>
    ''' Fills a zone combo from the hole group chosen in another combo using
    ''' SondeoZoneDisplay.Available, or empties it when there is no group or only a placeholder. The
    ''' previous zone is kept when a case-insensitive match is still listed; otherwise the first
    ''' zone is selected.
    ''' </summary>
    Private Sub FillZones(ByVal combo As ComboBox, ByVal zones As ComboBox)
        Dim previous = TryCast(zones.SelectedItem, String)
        Dim choice = Selected(combo)
        Dim values = If(HasReference(combo), SondeoZoneDisplay.Available(_project.Sondeos.GetSondeosOfGroup(choice.Reference.Value.GroupIndex)), Array.Empty(Of String))
        zones.ItemsSource = values
        zones.SelectedItem = If(values.FirstOrDefault(Function(n) String.Equals(n, previous, StringComparison.OrdinalIgnoreCase)), values.FirstOrDefault)
    End Sub

    ''' <summary>
    ''' Swaps in a new list and keeps the previous selection only if a choice holds the same group
    ''' object and an equal reference; a different group object at the same index does not count.
    ''' With no match, a leading placeholder row is selected; otherwise the combo is left empty.
    ''' </summary>
    Private Shared Sub ReplaceChoices(ByVal combo As ComboBox, ByVal choices As List(Of Choice))
        Dim previous = Selected(combo)
        combo.ItemsSource = choices
        combo.SelectedItem = choices.FirstOrDefault(Function(c) previous IsNot Nothing AndAlso ReferenceEquals(c.Group, previous.Group) AndAlso c.Reference.Equals(previous.Reference))
        If combo.SelectedItem Is Nothing AndAlso choices.Count > 0 AndAlso choices(0).Group Is Nothing Then combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Rebuilds every source combo from the project. It returns early when closed, inactive or
    ''' busy, and deactivates the window if the project is disposed. Deleted or inactive groups are
    ''' skipped, yet GroupIndex is the position in the full GetGroups list, so it matches the index
    ''' GetGroup expects in RequireSource.
    ''' </summary>
    Private Sub ReloadChoices()
        If _closed OrElse Not _active OrElse _cancel IsNot Nothing Then Return
        If _project.IsDisposed Then
            DeactivateProject()
            Return
        End If
        _reloading = True
        Try
            Dim initial As New List(Of Choice), meshes As New List(Of Choice), boundaries As New List(Of Choice)
            boundaries.Add(New Choice With {.Name = T("NoBoundary")})
            For Each type In {TipoEntidad.Sondeo, TipoEntidad.Triangulo, TipoEntidad.Superficie}
                Dim groups = _project.GetGroups(type)
                For index = 0 To groups.Count - 1
                    Dim group = groups(index)
                    If group.Deleted OrElse Not group.Active Then Continue For
                    Dim ref As New EntityRef With {.Tipo = type, .GroupIndex = index}
                    Dim choice As New Choice With {.Name = group.Name, .Reference = ref, .Group = group}
                    If type = TipoEntidad.Sondeo Then
                        ' Hole groups qualify through PentahedralOperations.Available, while
                        ' triangulations and surfaces qualify through
                        ' SurfaceEnvelopeOperations.Available.
                        If PentahedralOperations.Available(_project, ref) Then initial.Add(choice)
                    ElseIf SurfaceEnvelopeOperations.Available(_project, ref) Then
                        If type = TipoEntidad.Triangulo Then meshes.Add(choice)
                        ' Both triangulations and surfaces can serve as boundaries. Only
                        ' triangulations feed the mesh lists.
                        boundaries.Add(New Choice With {.Name = (If(type = TipoEntidad.Triangulo, "T3 — ", T("SurfaceType") & " — ") & group.Name), .Reference = ref, .Group = group})
                    End If
                Next
            Next
            ReplaceChoices(_holes, initial)
            ReplaceChoices(_extensionSource, meshes)
            ' Each combo gets its own list through ToList, so no two ItemsSource bindings share a
            ' list instance.
            ReplaceChoices(_gridSource, meshes.ToList)
            Dim limits As New List(Of Choice)
            ' The hole-limit list starts with a NoHoleLimit placeholder, which ReplaceChoices
            ' selects when no earlier limit survives.
            limits.Add(New Choice With {.Name = T("NoHoleLimit")}) : limits.AddRange(initial)
            ReplaceChoices(_limitHoles, limits)
            ReplaceChoices(_boundary, boundaries)
            ' Zones and grade fields are refilled here explicitly because _reloading mutes the
            ' handlers that would otherwise do it.
            FillZones(_holes, _zone)
            FillZones(_limitHoles, _limitZone)
            ReplaceChoices(_calculationHoles, initial.ToList)
            ReplaceChoices(_calculationMesh, meshes.ToList)
            RefreshCalculationFields()
        Finally
            ' Finally always clears _reloading and refreshes the button state, even if a rebuild
            ' step throws.
            _reloading = False
            UpdateEnabled()
        End Try
    End Sub

    ''' <summary>
    ''' Project change notifications are posted to the dispatcher with BeginInvoke, so the reload
    ''' runs on the UI thread after the current event has finished.
    ''' </summary>
    Private Sub ProjectChanged()
        If _closed OrElse Not _active Then Return
        Dispatcher.BeginInvoke(New Action(Sub() ReloadChoices()))
    End Sub

    ''' <summary>
    ''' Runs when the project goes away. Clearing _active blocks new work. If work is still running,
    ''' the Closing handler refuses the close, so the window is hidden, and RunAsync's Finally
    ''' closes it when the work ends.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        If _cancel IsNot Nothing Then _cancel.Cancel()
        Close()
        If _cancel IsNot Nothing Then Hide()
    End Sub

    ''' <summary>
    ''' Central enabling pass, run after every reload and every change in running state; it also
    ''' updates the database and calculation buttons. The limit zone and limit mode depend only on
    ''' their own prerequisites, a chosen hole limit and a chosen boundary, because the whole tab
    ''' control is disabled while busy.
    ''' </summary>
    Private Sub UpdateEnabled()
        Dim [on] = _active AndAlso Not _closed AndAlso Not _project.IsDisposed AndAlso _cancel Is Nothing
        _tabs.IsEnabled = [on] : _reload.IsEnabled = [on]
        _surfaceButton.IsEnabled = [on] AndAlso HasReference(_holes) AndAlso _zone.SelectedItem IsNot Nothing
        _extendButton.IsEnabled = [on] AndAlso HasReference(_extensionSource)
        _gridButton.IsEnabled = [on] AndAlso HasReference(_gridSource)
        _limitZone.IsEnabled = HasReference(_limitHoles)
        _limitMode.IsEnabled = HasReference(_boundary)
        _progress.IsIndeterminate = _cancel IsNot Nothing
        _close.Content = T(If(_cancel Is Nothing, "Close", "Cancel"))
        UpdateDatabaseEnabled()
        UpdateCalculationEnabled()
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture after turning commas into dots, so "2,5" and "2.5" both
    ''' give 2.5, while "1,000.5" becomes "1.000.5" and fails. A failed parse or a value rejected by
    ''' IsFinite throws InvalidNumber.
    ''' </summary>
    Private Shared Function Number(box As TextBox) As Double
        Dim result As Double
        If Not Double.TryParse(box.Text.Trim.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, result) OrElse Not IsFinite(result) Then Throw New ArgumentException(T("InvalidNumber"))
        Return result
    End Function

    ''' <summary>
    ''' Returns the selected reference only if the window is active, the project is not disposed,
    ''' and the choice's Group is still the very object at that index and still active and
    ''' undeleted; otherwise it throws SourceUnavailable. This catches groups that were replaced or
    ''' moved since the combo was filled.
    ''' </summary>
    Private Function RequireSource(combo As ComboBox) As EntityRef
        Dim choice = Selected(combo)
        If Not _active OrElse _project.IsDisposed OrElse choice Is Nothing OrElse Not choice.Reference.HasValue OrElse
           Not ReferenceEquals(choice.Group, _project.GetGroup(choice.Reference.Value.Tipo, choice.Reference.Value.GroupIndex)) OrElse
           choice.Group.Deleted OrElse Not choice.Group.Active Then Throw New ArgumentException(T("SourceUnavailable"))
        Return choice.Reference.Value
    End Function

    ''' <summary>
    ''' Re-check after background work: any guard returning False, a disposed project or an inactive
    ''' window throws SourceUnavailable, so results are not added to a changed source.
    ''' </summary>
    Private Sub CheckCurrent(ParamArray guards() As Func(Of Boolean))
        If Not _active OrElse _project.IsDisposed OrElse guards.Any(Function(g) Not g()) Then Throw New ArgumentException(T("SourceUnavailable"))
    End Sub

    ''' <summary>
    ''' Selects a new triangulation after an operation. ReloadChoices returns early while _cancel is
    ''' set, so it is cleared for the reload and restored in Finally, leaving RunAsync to dispose
    ''' and clear it. The grid source always takes the result; the extension source takes it only
    ''' after the initial step.
    ''' </summary>
    Private Sub SelectResult(index As Integer, initial As Boolean)
        Dim work = _cancel
        _cancel = Nothing
        Try
            ReloadChoices()
            Dim ref As New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = index}
            SelectReference(_gridSource, ref)
            If initial Then SelectReference(_extensionSource, ref)
        Finally
            _cancel = work
            UpdateEnabled()
        End Try
    End Sub

#End Region

#Region "Asynchronous entry points"

    ''' <summary>
    ''' Runs one operation at a time and returns silently if another is running or the window is
    ''' inactive. The token goes to the work. Cancellation shows Canceled, and any other exception
    ''' shows its text through DatabaseError. Finally releases the token source, then closes the
    ''' window if a close was requested or the window was deactivated, and otherwise reloads the
    ''' choices.
    ''' </summary>
    Private Async Function RunAsync(work As Func(Of CancellationToken, Task)) As Task
        If _cancel IsNot Nothing OrElse Not _active Then Return
        _progress.Value = 0 : _progress.IsIndeterminate = False
        Dim source As New CancellationTokenSource
        _cancel = source
        UpdateEnabled()
        _status.Text = T("Working")
        Try
            Await work(source.Token)
        Catch ex As OperationCanceledException
            _progress.Value = 0 : _progress.IsIndeterminate = False
            _status.Text = T("Canceled")
        Catch ex As Exception
            _progress.Value = 0 : _progress.IsIndeterminate = False
            _status.Text = DatabaseError(ex)
        Finally
            _cancel = Nothing : source.Dispose()
            If _closing OrElse Not _active Then Close() Else ReloadChoices() : UpdateEnabled()
        End Try
    End Function

    ''' <summary>
    ''' Turns a message that starts with a known key into its localized text followed by the rest of
    ''' the message. Example: "NpsInvalidSchema: missing table" becomes T("NpsInvalidSchema")
    ''' followed by ": missing table". Other messages are shown unchanged.
    ''' </summary>
    Private Shared Function DatabaseError(ex As Exception) As String
        Dim prefix = {"NpsUnsupportedEngine", "NpsInvalidSchema", "NpsInitializationIncomplete",
                      "NpsIncompatibleSchema", "NpsInvalidFileName", "NpsAccessUnavailable",
                      "NpsChooseServerProject"}.FirstOrDefault(Function(k) ex.Message.StartsWith(k, StringComparison.Ordinal))
        If prefix IsNot Nothing Then Return T(prefix) & ex.Message.Substring(prefix.Length)
        Return ex.Message
    End Function

    ''' <summary>
    ''' Builds the initial surface for the chosen holes, zone and outer edge in Task.Run, working on
    ''' a codec snapshot of the hole group, and adds it as a triangulation once the guard still
    ''' holds.
    ''' </summary>
    Private Async Sub GenerateInitial(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           Dim ref = RequireSource(_holes)
                           Dim zone = CStr(_zone.SelectedItem)
                           Dim edge = Number(_outerEdge)
                           Dim guard = PentahedralOperations.CaptureGuard(_project, ref)
                           Dim snapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(_project.Sondeos.Groups(ref.GroupIndex), _project.Sondeos.GetSondeosOfGroup(ref.GroupIndex)))
                           Dim surface = Await Task.Run(Function() PentahedralPreparation.Initial(snapshot.Holes, zone, edge, token), token)
                           token.ThrowIfCancellationRequested()
                           CheckCurrent(guard)
                           Dim index = PentahedralOperations.AddSurface(_project, surface, T("InitialName", zone))
                           _refresh(TipoEntidad.Triangulo, index)
                           SelectResult(index, True)
                           ' After the new surface becomes the extension and grid source, the
                           ' limit hole group and zone are set to the ones just used, ready for
                           ' the extension step.
                           SelectReference(_limitHoles, ref)
                           _limitZone.SelectedItem = zone
                           _status.Text = T("InitialDone", surface.MidpointCount, surface.Faces.Length)
                       End Function)
    End Sub

    ''' <summary>
    ''' Extends the chosen triangulation by the given distance. The optional limits are a hole group
    ''' with a zone, and a boundary with a limit mode; each one used adds a guard.
    ''' </summary>
    Private Async Sub GenerateExtension(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           Dim ref = RequireSource(_extensionSource)
                           Dim distance = Number(_extension)
                           Dim guards As New List(Of Func(Of Boolean)) From {PentahedralOperations.CaptureGuard(_project, ref)}
                           Dim surface = PentahedralOperations.CaptureSurface(_project, ref.GroupIndex)
                           Dim sourceName = Selected(_extensionSource).Name
                           Dim limitHoles As New List(Of Sondeo)
                           If HasReference(_limitHoles) Then
                               Dim limitRef = RequireSource(_limitHoles)
                               Dim limitZone = TryCast(_limitZone.SelectedItem, String)
                               If String.IsNullOrWhiteSpace(limitZone) Then Throw New ArgumentException(T("SourceUnavailable"))
                               guards.Add(PentahedralOperations.CaptureGuard(_project, limitRef))
                               Dim snapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(_project.Sondeos.Groups(limitRef.GroupIndex), _project.Sondeos.GetSondeosOfGroup(limitRef.GroupIndex)))
                               ' Limit holes are the snapshot's active holes that have no zone
                               ' whose displayed name matches the limit zone, compared
                               ' case-insensitively.
                               limitHoles = snapshot.Holes.Where(Function(h) h.Active AndAlso Not h.Zonas.Any(Function(z) String.Equals(SondeoZoneDisplay.Name(z), limitZone, StringComparison.OrdinalIgnoreCase))).ToList
                           End If
                           Dim boundaryProjection As System.Func(Of GalvaRo.Lines.ProjectionFace()) = Nothing
                           ' The mode is the _limitMode index cast to LimitMode, so the cast
                           ' relies on the order of the items Footprint, Below, Above.
                           Dim mode = CType(_limitMode.SelectedIndex, PentahedralPreparation.LimitMode)
                           If HasReference(_boundary) Then
                               Dim boundary = RequireSource(_boundary)
                               guards.Add(PentahedralOperations.CaptureGuard(_project, boundary))
                               ' CaptureBoundary runs on the UI thread and returns a function,
                               ' which is only called inside Task.Run when its result is passed to
                               ' Extend.
                               boundaryProjection = PentahedralOperations.CaptureBoundary(_project, boundary)
                           End If
                           Dim extended = Await Task.Run(Function() PentahedralPreparation.Extend(surface, distance, limitHoles, token, If(boundaryProjection Is Nothing, Nothing, boundaryProjection()), mode), token)
                           token.ThrowIfCancellationRequested()
                           CheckCurrent(guards.ToArray)
                           Dim index = PentahedralOperations.AddSurface(_project, extended, T("ExtendedName", sourceName))
                           _refresh(TipoEntidad.Triangulo, index)
                           SelectResult(index, False)
                           _status.Text = T("ExtendedDone", extended.Faces.Length, extended.LimitCount)
                       End Function)
    End Sub

    ''' <summary>
    ''' Builds an interpolation mesh over the chosen triangulation with spacings dx and dy, then
    ''' adds it through AddInterpolation, whose return value is refreshed as a Punto entity.
    ''' </summary>
    Private Async Sub GenerateGrid(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Async Function(token As CancellationToken)
                           Dim ref = RequireSource(_gridSource)
                           Dim dx = Number(_dx), dy = Number(_dy)
                           Dim sourceName = Selected(_gridSource).Name
                           Dim guard = PentahedralOperations.CaptureGuard(_project, ref)
                           Dim surface = PentahedralOperations.CaptureSurface(_project, ref.GroupIndex)
                           Dim mesh = Await Task.Run(Function() PentahedralPreparation.MeshGrid(surface, dx, dy, token), token)
                           token.ThrowIfCancellationRequested()
                           CheckCurrent(guard)
                           Dim meshEntity = PentahedralOperations.AddInterpolation(_project, mesh, T("PointsName", sourceName, dx, dy), T("InterpolationMeshName", sourceName))
                           ' This triangulation feeds the next calculation, so select it directly.
                           Dim work = _cancel
                           ' _cancel is cleared only around ReloadChoices, as in SelectResult, and
                           ' restored so that RunAsync still owns it.
                           _cancel = Nothing
                           Try
                               ReloadChoices()
                               ' The new mesh is taken to be the triangulation group at the last
                               ' index, Groups.Count - 1.
                               SelectReference(_calculationMesh, New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = _project.Triangulos.Groups.Count - 1})
                           Finally
                               _cancel = work
                           End Try
                           _refresh(TipoEntidad.Punto, meshEntity)
                           _status.Text = T("InterpolationMeshDone", mesh.Mesh.Vertices.Length, mesh.Mesh.Faces.Length)
                       End Function)
    End Sub

#End Region

End Class
