' Builds a block report for one block group of a project and places it as a note. On load, the
' dialog captures a snapshot of the group on the UI thread and resolves default weight and factor
' fields on a background task. It then builds the grade list and runs a first calculation. Any
' edit to weight, factor, grades, cutoff or threshold goes through ParametersChanged, which clears
' the ready flag and disables saving until Recalculate succeeds again. The _busy, _initializing
' and _loadingGrades flags decide which handlers act, and grade order and inclusion are stored per
' deposit key through the report preferences.
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Models
Imports GarmeRen
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class BlockReportDialog
    Inherits NoteDialog
    ''' <summary>
    ''' Item source of the grade ListBox. Its order is the order that RememberGrades saves, and it
    ''' is also the order of the included fields handed to Calculate.
    ''' </summary>
    Private ReadOnly _gradeChoices As New ObjectModel.ObservableCollection(Of GradeChoice)()
    Private ReadOnly _gradeUp As New Button() With {.Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(0, 0, 5, 0)}
    Private ReadOnly _gradeDown As New Button() With {.Padding = New Thickness(10, 4, 10, 4)}
    ''' <summary>
    ''' Moves the selected grade one step and reselects the moved item so that the up and down
    ''' buttons follow it. The move then invalidates the current result and saves the new order.
    ''' </summary>
    Public Sub MoveGrade(direction As Integer)
        Dim current As Integer = _grades.SelectedIndex
        Dim target As Integer = current + direction
        ' Only steps of exactly -1 or 1 are accepted. With 4 choices and index 3 selected,
        ' direction 1 gives target 4, which is not below Count, so nothing moves. Nothing moves
        ' while busy or when no row is selected either.
        If _busy OrElse Math.Abs(direction) <> 1 OrElse current < 0 OrElse target < 0 OrElse target >= _gradeChoices.Count Then Return
        Dim item As GradeChoice = _gradeChoices(current)
        _gradeChoices.Move(current, target)
        _grades.SelectedItem = item
        ParametersChanged()
        RememberGrades()
        UpdateGradeButtons()
    End Sub
    Private Sub InitializeGradeEditor(panel As Panel)
        ' Each row is a CheckBox bound two-way to Included with a PropertyChanged trigger, so
        ' ticking a box updates the choice at once and fires the handler attached in
        ' LoadGradeChoices.
        Dim factory As New FrameworkElementFactory(GetType(CheckBox))
        factory.SetBinding(ContentControl.ContentProperty, New Binding("Field.Name"))
        factory.SetBinding(CheckBox.IsCheckedProperty, New Binding("Included") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = System.Windows.Data.UpdateSourceTrigger.PropertyChanged})
        factory.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _grades.ItemTemplate = New DataTemplate() With {.VisualTree = factory}
        _grades.ItemsSource = _gradeChoices
        _gradeUp.Content = Bl("GradeUp")
        _gradeDown.Content = Bl("GradeDown")
        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal}
        buttons.Children.Add(_gradeUp)
        buttons.Children.Add(_gradeDown)
        panel.Children.Add(buttons)
        Dim hint As New TextBlock() With {.Text = Bl("GradeOrderHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 2)}
        hint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(hint)
        AddHandler _gradeUp.Click, Sub() MoveGrade(-1)
        AddHandler _gradeDown.Click, Sub() MoveGrade(1)
        AddHandler _grades.SelectionChanged, Sub() UpdateGradeButtons()
    End Sub
    ''' <summary>
    ''' Up is enabled only below the top row, and down only for a selected row that is not last;
    ''' both are off while busy. With 3 rows and index 0 selected, up is off and down is on.
    ''' </summary>
    Private Sub UpdateGradeButtons()
        _gradeUp.IsEnabled = Not _busy AndAlso _grades.SelectedIndex > 0
        _gradeDown.IsEnabled = Not _busy AndAlso _grades.SelectedIndex >= 0 AndAlso _grades.SelectedIndex < _gradeChoices.Count - 1
    End Sub
    ''' <summary>
    ''' Skipped while initializing, rebuilding the list or busy, so that filling the list does not
    ''' overwrite stored preferences. Current names come first, followed by saved names not in the
    ''' list, in their old relative order. Fields hidden because they are the current weight or
    ''' factor therefore keep their saved place and tick. Example: saved order A,B,C with the list
    ''' showing B,A (C is the weight) gives B,A,C.
    ''' </summary>
    Private Sub RememberGrades()
        If _initializing OrElse _loadingGrades OrElse _busy Then Return
        ' Names currently listed, compared ignoring case. Despite its name, this set is used to
        ' drop saved names that the list already covers.
        Dim savedOrder As HashSet(Of String) = New HashSet(Of String)(_gradeChoices.Select(Function(c) c.Field.Name), StringComparer.OrdinalIgnoreCase)
        Dim savedGradeOrder As String() = If(_savedGrades Is Nothing, Array.Empty(Of String)(),
            _savedGrades.Order.Where(Function(n) Not savedOrder.Contains(n)).ToArray())
        Dim savedSelectedOrder As String() = If(_savedGrades Is Nothing, Array.Empty(Of String)(),
            _savedGrades.Selected.Where(Function(n) Not savedOrder.Contains(n)).ToArray())
        _savedGrades = New BlockReportGradeOptions With {
            .Order = _gradeChoices.Select(Function(c) c.Field.Name).Concat(savedGradeOrder).ToArray(),
            .Selected = _gradeChoices.Where(Function(c) c.Included).Select(Function(c) c.Field.Name).Concat(savedSelectedOrder).ToArray()}
        ' Only IO and access failures are caught; they set a status message and leave the
        ' in-memory options updated.
        Try
            _reportPreferences.Save(_depositKey, _savedGrades)
        Catch ex As IOException
            _status.Text = Bl("GradePreferencesFailed")
        Catch ex As UnauthorizedAccessException
            _status.Text = Bl("GradePreferencesFailed")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the candidate grade fields from _fields, leaving out the fields chosen as weight
    ''' and factor, matched by Index. With defaults False, it keeps the current order and ticks.
    ''' With True and saved options, it uses the saved order and selection.
    ''' </summary>
    Private Sub LoadGradeChoices(defaults As Boolean)
        Dim selected As HashSet(Of String) = New HashSet(Of String)(_gradeChoices.Where(Function(c) c.Included).Select(Function(c) c.Field.Name), StringComparer.OrdinalIgnoreCase)
        Dim ordered As String() = _gradeChoices.Select(Function(c) c.Field.Name).ToArray()
        If defaults AndAlso _savedGrades IsNot Nothing Then
            selected = New HashSet(Of String)(_savedGrades.Selected, StringComparer.OrdinalIgnoreCase)
            ordered = _savedGrades.Order
        End If
        Dim cutoffName As String = TryCast(_cutoffField.SelectedItem, BlockFieldDef)?.Name
        Dim weight As BlockFieldDef = TryCast(_weight.SelectedItem, BlockFieldDef)
        Dim factor As BlockFieldDef = TryCast(_factor.SelectedItem, BlockFieldDef)
        Dim numeric As BlockFieldDef() = _fields.Where(Function(f) (weight Is Nothing OrElse f.Index <> weight.Index) AndAlso (factor Is Nothing OrElse f.Index <> factor.Index)).ToArray()
        ' Maps each name to its first position, ignoring case, so repeated names do not make
        ' ToDictionary throw. Example: "Au","CU","cu" gives Au→0 and CU→1.
        Dim sourceOrder As Dictionary(Of String, Integer) = ordered.Select(Function(name, index) (name, index)).GroupBy(Function(p) p.name, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().index, StringComparer.OrdinalIgnoreCase)
        Dim hasGradeFields As Boolean = numeric.Any(Function(f) f.IsLey)
        ' Kept true while clearing and filling, so the PropertyChanged handlers and RememberGrades
        ' stay silent. The Finally block resets it even if filling throws.
        _loadingGrades = True
        Try
            _gradeChoices.Clear()
            ' Fields missing from the order sort last with Integer.MaxValue. OrderBy is stable, so
            ' these fields keep their _fields order among themselves.
            For Each field In numeric.OrderBy(Function(possible) If(sourceOrder.ContainsKey(possible.Name), sourceOrder(possible.Name), Integer.MaxValue))
                ' With defaults and no saved options, only IsLey fields are ticked when any exist,
                ' and otherwise all fields are ticked. Example: W, Au(IsLey), Cu(IsLey) and Dens
                ' with no preferences ticks Au and Cu. In every other case a field is ticked when
                ' its name is in the selected set.
                Dim choice As New GradeChoice With {.Field = field, .Included = If(defaults AndAlso _savedGrades Is Nothing, If(hasGradeFields, field.IsLey, True), selected.Contains(field.Name))}
                ' Each choice gets its own handler: toggling it selects that row, invalidates the
                ' result and saves the preferences.
                AddHandler choice.PropertyChanged, Sub()
                                                       If Not _loadingGrades Then
                                                           _grades.SelectedItem = choice
                                                           ParametersChanged()
                                                           RememberGrades()
                                                       End If
                                                   End Sub
                _gradeChoices.Add(choice)
            Next
        Finally
            _loadingGrades = False
        End Try
        ' The cutoff list uses the same set of fields. Selection falls back from the previous
        ' cutoff name to the group's ColorFieldName, then to the first entry, and is Nothing when
        ' the set is empty.
        _cutoffField.ItemsSource = numeric
        _cutoffField.SelectedItem = If(numeric.FirstOrDefault(Function(f) f.Name.Equals(cutoffName, StringComparison.OrdinalIgnoreCase)), If(numeric.FirstOrDefault(Function(f) f.Name.Equals(_group.ColorFieldName, StringComparison.OrdinalIgnoreCase)), numeric.FirstOrDefault()))
        UpdateGradeButtons()
    End Sub

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _index As Integer
    Private ReadOnly _group As BlockGroup
    Private ReadOnly _weight As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _factor As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _grades As New ListBox() With {.SelectionMode = SelectionMode.Single, .Height = 145}
    Private ReadOnly _cutoff As New CheckBox()
    Private ReadOnly _cutoffField As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _threshold As New TextBox() With {.Text = "0"}
    Private ReadOnly _recalculate As New Button() With {.Padding = New Thickness(10, 6, 10, 6), .Margin = New Thickness(0, 10, 0, 6)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    ''' <summary>
    ''' Stays empty until InitializeAsync fills it, so a failed load leaves the grade and cutoff
    ''' lists empty.
    ''' </summary>
    Private _fields As BlockFieldDef() = Array.Empty(Of BlockFieldDef)()
    ''' <summary>
    ''' True until the Finally block of the first InitializeAsync run. Until then, the selector
    ''' handlers and ParametersChanged do not invalidate anything.
    ''' </summary>
    Private _initializing As Boolean = True
    Private _busy As Boolean
    Private _closed As Boolean
    Private _ready As Boolean
    ''' <summary>
    ''' Source of the running background operation, so that closing the dialog can cancel it. It is
    ''' cleared before disposal so Closed never cancels a disposed source.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Geometry revision of the snapshot behind the shown result. CanSaveNote refuses to save once
    ''' the project's revision differs.
    ''' </summary>
    Private _revision As Long
    ''' <summary>
    ''' Cached between recalculations and reset to Nothing after a failure, so the next run captures
    ''' a fresh snapshot.
    ''' </summary>
    Private _snapshot As BlockReportOperations.SnapshotData
    Public Property LastResult As BlockReportResult
    Private ReadOnly _optionTabs As New TabControl()
    Private ReadOnly _reportPreferences As BlockReportPreferences
    Private ReadOnly _depositKey As String
    Private _savedGrades As BlockReportGradeOptions
    Private _loadingGrades As Boolean
    Private _noteTabs As TabControl
    Private Shared Function Bl(key As String, ParamArray args() As Object) As String
        Return BlockReportFormatter.T(key, args)
    End Function

    ''' <summary>
    ''' index is read from project.Bloques.Groups before anything else, so it must be valid. Saved
    ''' grade options are loaded before the workspace is built, and the heavy work waits for Loaded.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, index As Integer, note As NoteEntity, Optional preferences As NoteAppearancePreferences = Nothing,
                   Optional reportPreferences As BlockReportPreferences = Nothing)
        MyBase.New(Bl("NoteName", project.Bloques.Groups(index).Name), note, preferences, "F1", 1)
        _project = project
        _index = index
        _group = project.Bloques.Groups(index)
        ' Without preferences from the caller, a new BlockReportPreferences(Nothing) is used.
        _reportPreferences = If(reportPreferences, New BlockReportPreferences(Nothing))
        _depositKey = BlockReportPreferences.DepositKey(project, _group)
        _savedGrades = _reportPreferences.Load(_depositKey)
        BuildModernWorkspace()
        ' Changing weight or factor changes which fields may be grades, so the list is rebuilt
        ' with defaults False to keep the current order and ticks.
        For Each selector In {_weight, _factor}
            AddHandler selector.SelectionChanged, Sub()
                                                      If Not _initializing Then
                                                          LoadGradeChoices(False)
                                                          ParametersChanged()
                                                      End If
                                                  End Sub
        Next
        AddHandler _cutoffField.SelectionChanged, Sub() ParametersChanged()
        AddHandler _threshold.TextChanged, Sub() ParametersChanged()
        AddHandler _cutoff.Checked, Sub() ParametersChanged()
        AddHandler _cutoff.Unchecked, Sub() ParametersChanged()
        AddHandler _recalculate.Click, Async Sub() Await RecalculateAsync()
        AddHandler Me.Loaded, Async Sub() Await InitializeAsync()
        ' Sets _closed so that pending async continuations skip UI updates, and cancels any
        ' running work.
        AddHandler Me.Closed, Sub()
                                  _closed = True
                                  _cancellation?.Cancel()
                              End Sub
    End Sub
    Private Sub AddOption(panel As Panel, key As String, control As Control)
        Dim label As New TextBlock() With {.Text = Bl(key), .Margin = New Thickness(0, 8, 0, 3)}
        label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(label)
        control.Margin = New Thickness(0, 0, 0, 5)
        panel.Children.Add(control)
    End Sub
    ''' <summary>
    ''' The cutoff field and threshold follow the checkbox even during initialization, but
    ''' invalidation happens only after initialization and while not busy.
    ''' </summary>
    Private Sub ParametersChanged()
        _cutoffField.IsEnabled = If(_busy, False, _cutoff.IsChecked)
        _threshold.IsEnabled = _cutoffField.IsEnabled
        If _initializing OrElse _busy Then Return
        _ready = False
        SaveNoteButton.IsEnabled = False
        _status.Text = Bl("RecalculateHint")
    End Sub
    ''' <summary>
    ''' Clearing busy leaves the save button untouched, so only a successful calculation turns it
    ''' back on.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        _busy = value
        _recalculate.IsEnabled = Not value
        _text.IsReadOnly = value
        For Each item As Control In {_weight, _factor, _grades, _cutoff}
            item.IsEnabled = Not value
        Next
        _cutoffField.IsEnabled = If(value, False, _cutoff.IsChecked)
        _threshold.IsEnabled = _cutoffField.IsEnabled
        If value Then SaveNoteButton.IsEnabled = False
        UpdateGradeButtons()
    End Sub
    ''' <summary>
    ''' Saving needs all of the following: a ready result, not busy, the group still available, the
    ''' same group object at _index, and an unchanged geometry revision. Otherwise the button is
    ''' disabled and the status explains why.
    ''' </summary>
    Protected Overrides Function CanSaveNote() As Boolean
        If _ready AndAlso Not _busy AndAlso BlockReportOperations.Available(_project, _index) AndAlso ReferenceEquals(_group, _project.Bloques.Groups(_index)) AndAlso _project.GeometryRevision = _revision Then Return True
        SaveNoteButton.IsEnabled = False
        _status.Text = Bl("SourceChanged")
        Return False
    End Function

    Private Sub AddOptionPage(key As String, body As FrameworkElement)
        body.Margin = New Thickness(0, 12, 0, 0)
        Dim page As New TabItem() With {.Content = body, .Padding = New Thickness(12, 10, 12, 10)}
        WpfRecMin.ParameterWindow.Localize(page, HeaderedContentControl.HeaderProperty, "BlockReportWorkspace", key)
        _optionTabs.Items.Add(page)
    End Sub

    Private Sub BuildModernWorkspace()
        UseRecMinDialogStyle()
        FontSize = 13
        Title = Bl("Menu")
        Const desiredWidth As Double = 1280
        Const desiredHeight As Double = 870
        ' Each size is capped at the work area minus 36. On a 1024-wide work area, Width and
        ' MinWidth both become 988; on a 1920-wide one they are 1280 and 1000.
        Width = Math.Min(desiredWidth, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(desiredHeight, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(1000, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(700, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        SizeToContent = SizeToContent.Manual
        ResizeMode = ResizeMode.CanResize
        _text.FontFamily = New FontFamily("Consolas")
        _text.Text = ""
        SaveNoteButton.IsEnabled = False
        SaveNoteButton.Content = Bl("Place")
        ' Takes the last child of EditorPanel as the button footer and detaches it, since a WPF
        ' element can have only one parent before it is added to footerPanel.
        Dim footer As Panel = DirectCast(EditorPanel.Children(EditorPanel.Children.Count - 1), Panel)
        EditorPanel.Children.Remove(footer)
        Content = Nothing
        _noteTabs = BuildNoteWorkspace("BlockReportWorkspace")

        Dim main As New DockPanel()
        Dim summary As New StackPanel()
        summary.Children.Add(New TextBlock() With {.Text = _group.Name, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
        summary.Children.Add(WorkspaceCaption("Scope", False, "BlockReport"))
        Dim summaryCard As Border = DialogCard(summary, 14)
        summaryCard.Margin = New Thickness(0, 0, 0, 14)
        DockPanel.SetDock(summaryCard, Dock.Top)
        main.Children.Add(summaryCard)

        Dim columns As New Grid()
        ' The options tabs get 34 percent of the width and the note tabs the other 66 percent.
        columns.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.34, GridUnitType.Star)})
        columns.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.66, GridUnitType.Star)})

        Dim options As New StackPanel()
        options.Children.Add(WorkspaceField("BlockReport", "Weight", _weight))
        options.Children.Add(WorkspaceField("BlockReport", "Factor", _factor))
        Dim cutoffLabel As New TextBlock() With {.Text = Bl("UseCutoff"), .TextWrapping = TextWrapping.Wrap}
        _cutoff.Content = cutoffLabel
        _cutoff.Margin = New Thickness(0, 8, 0, 12)
        options.Children.Add(_cutoff)
        options.Children.Add(WorkspaceField("BlockReport", "CutoffField", _cutoffField))
        options.Children.Add(WorkspaceField("BlockReport", "Cutoff", _threshold))
        AddOptionPage("CalculationTab", WorkspaceCard("CalculationTab", WorkspaceScroll(options), "BlockReportWorkspace"))

        Dim gradePage As New DockPanel()
        Dim gradeTools As New StackPanel() With {.Margin = New Thickness(0, 12, 0, 0)}
        InitializeGradeEditor(gradeTools)
        DockPanel.SetDock(gradeTools, Dock.Bottom)
        gradePage.Children.Add(gradeTools)
        ' NaN removes the fixed 145 height, so the list fills the dock space left above the tools,
        ' with at least 100 units.
        _grades.Height = Double.NaN
        _grades.MinHeight = 100
        gradePage.Children.Add(_grades)
        AddOptionPage("GradesTab", WorkspaceCard("Grades", gradePage, "BlockReport"))
        _optionTabs.Margin = New Thickness(0, 0, 14, 0)
        _optionTabs.SetResourceReference(Control.BackgroundProperty, "DialogCanvasBrush")
        columns.Children.Add(_optionTabs)

        Grid.SetColumn(_noteTabs, 1)
        columns.Children.Add(_noteTabs)
        main.Children.Add(columns)

        Dim footerPanel As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        footer.Margin = New Thickness(0)
        footer.HorizontalAlignment = HorizontalAlignment.Right
        footer.VerticalAlignment = VerticalAlignment.Center
        ' Gives every footer button the same minimum width and spacing.
        For Each edit As Button In footer.Children.OfType(Of Button)()
            edit.MinWidth = 110
            edit.Padding = New Thickness(16, 8, 16, 8)
            edit.Margin = New Thickness(8, 0, 0, 0)
        Next
        SetPrimaryAction(SaveNoteButton)
        DockPanel.SetDock(footer, Dock.Right)
        footerPanel.Children.Add(footer)
        _recalculate.Content = Bl("Recalculate")
        _recalculate.Margin = New Thickness(0, 0, 14, 0)
        _recalculate.Padding = New Thickness(16, 8, 16, 8)
        _recalculate.VerticalAlignment = VerticalAlignment.Center
        DockPanel.SetDock(_recalculate, Dock.Left)
        footerPanel.Children.Add(_recalculate)
        Dim statusHost As New StackPanel() With {.Margin = New Thickness(0, 0, 14, 0)}
        statusHost.Children.Add(_status)
        statusHost.Children.Add(NoteValidationMessage)
        Dim status As ScrollViewer = WorkspaceScroll(statusHost)
        status.MaxHeight = 70
        footerPanel.Children.Add(status)
        Content = WorkspaceShell("Intro", main, footerPanel, "BlockReportWorkspace")
    End Sub

    ''' <summary>
    ''' One row of the grade list. PropertyChanged fires only when Included really changes, so
    ''' setting the same value triggers no recalculation or save.
    ''' </summary>
    Public Class GradeChoice
        Implements INotifyPropertyChanged
        Public Property Field As BlockFieldDef
        Private _included As Boolean
        Public Property Included As Boolean
            Get
                Return _included
            End Get
            Set(value As Boolean)
                If _included <> value Then
                    _included = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Included)))
                End If
            End Set
        End Property
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class

    ''' <summary>
    ''' Runs only once, before initialization ends, while not busy and while open. The Finally block
    ''' always builds the grade list with defaults and ends initialization, even after a failure.
    ''' The first calculation runs only when the metadata resolved.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        If Not _initializing OrElse _busy OrElse _closed Then Return
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        SetBusy(True)
        _status.Text = Bl("Reading")
        Dim loaded = False
        Try
            Dim snapshot = BlockReportOperations.Capture(_project, _index, False)
            _fields = BlockReportOperations.NumericFields(snapshot)
            _weight.ItemsSource = _fields
            ' The factor list starts with a placeholder with Index -1, which means no factor.
            _factor.ItemsSource = {New BlockFieldDef With {.Index = -1, .Name = Bl("FactorOneChoice")}}.Concat(_fields).ToArray()
            Dim resolved = Await Task.Run(Function() BlockReportOperations.ResolveMetadata(snapshot, cancellation.Token), cancellation.Token)
            If Not _closed Then
                _weight.SelectedItem = _fields.FirstOrDefault(Function(f) f.Name.Equals(resolved.FieldWeight, StringComparison.OrdinalIgnoreCase))
                ' Falls back to the placeholder when no field matches the resolved factor name.
                _factor.SelectedItem = If(_fields.FirstOrDefault(Function(f) f.Name.Equals(resolved.FieldFactorVolume, StringComparison.OrdinalIgnoreCase)), _factor.Items(0))
                loaded = True
            End If
        Catch cancelled As OperationCanceledException
        Catch ex As Exception
            ' Other failures show their message through Bl, unless the dialog has closed.
            If Not _closed Then _status.Text = Bl(ex.Message)
        Finally
            If Not _closed Then
                LoadGradeChoices(True)
                _initializing = False
                SetBusy(False)
            End If
            _cancellation = Nothing
            cancellation.Dispose()
        End Try
        If loaded AndAlso Not _closed Then Await RecalculateAsync()
    End Function
    ''' <summary>
    ''' All inputs are read on the UI thread before the background task starts, so the worker sees
    ''' fixed values even if the user edits later.
    ''' </summary>
    Public Async Function RecalculateAsync() As Task
        If Not _busy AndAlso Not _closed Then
            _ready = False
            LastResult = Nothing
            SaveNoteButton.IsEnabled = False
            Dim weight As BlockFieldDef = TryCast(_weight.SelectedItem, BlockFieldDef)
            Dim factor As BlockFieldDef = TryCast(_factor.SelectedItem, BlockFieldDef)
            ' The Index -1 placeholder is passed on as Nothing.
            If factor IsNot Nothing AndAlso factor.Index < 0 Then factor = Nothing
            Dim selectedGradeFields As BlockFieldDef() = _gradeChoices.Where(Function(c) c.Included).Select(Function(c) c.Field).ToArray()
            Dim cutoffOn As Boolean? = _cutoff.IsChecked
            Dim field As BlockFieldDef = If(cutoffOn.GetValueOrDefault(), TryCast(_cutoffField.SelectedItem, BlockFieldDef), Nothing)
            Dim cutoff As Double
            ' The threshold is tried in the current culture first, then in the invariant culture.
            ' Under a comma-decimal culture, "2,5" parses at once, while "2.5" fails there and
            ' then gives 2.5 in the invariant culture. Missing fields, unparsable text and
            ' infinite or NaN values stop the run. When the cutoff is unchecked, cutoff stays 0
            ' and field stays Nothing.
            If cutoffOn AndAlso (field Is Nothing OrElse (Not Double.TryParse(_threshold.Text, NumberStyles.Float, CultureInfo.CurrentCulture, cutoff) AndAlso Not Double.TryParse(_threshold.Text, NumberStyles.Float, CultureInfo.InvariantCulture, cutoff)) OrElse Not IsFinite(cutoff)) Then
                _status.Text = Bl("InvalidCutoff")
                Return
            End If
            Dim cancellation = New CancellationTokenSource()
            _cancellation = cancellation
            SetBusy(True)
            _status.Text = Bl("Calculating")
            Try
                ' Stops before any work if the group was removed or replaced at this index.
                If Not BlockReportOperations.Available(_project, _index) OrElse Not ReferenceEquals(_group, _project.Bloques.Groups(_index)) Then Throw New ArgumentException("SourceChanged")
                Dim snapshot = _snapshot
                Dim result As BlockReportResult = Await Task.Run(Function()
                                                                     cancellation.Token.ThrowIfCancellationRequested()
                                                                     ' Reuses the cached snapshot while its revision
                                                                     ' matches; otherwise a new one is captured on the
                                                                     ' worker with the flag True.
                                                                     If snapshot Is Nothing OrElse snapshot.Revision <> _project.GeometryRevision Then snapshot = BlockReportOperations.Capture(_project, _index, True)
                                                                     Return BlockReportOperations.Calculate(snapshot, weight, factor, selectedGradeFields, field, cutoff, cancellation.Token, Nothing)
                                                                 End Function, cancellation.Token)
                If Not _closed Then
                    ' Checked again after the await: if the geometry changed during the
                    ' calculation, the result is discarded with SourceChanged.
                    If snapshot.Revision <> _project.GeometryRevision Then Throw New ArgumentException("SourceChanged")
                    _snapshot = snapshot
                    LastResult = result
                    _revision = snapshot.Revision
                    _text.Text = BlockReportFormatter.Format(snapshot.Name, result, factor?.Name)
                    _ready = True
                    SaveNoteButton.IsEnabled = True
                    _status.Text = Bl("Ready")
                End If
            Catch cancelled As OperationCanceledException
            Catch ex As BlockReportValueException
                _snapshot = Nothing
                If Not _closed Then _status.Text = Bl("FieldProblem", Bl(ex.Message), ex.Field, ex.X, ex.Y, ex.Z)
            Catch ex As Exception
                _snapshot = Nothing
                If Not _closed Then _status.Text = If(TypeOf ex Is ArgumentException, Bl(ex.Message), Bl("Failed", ex.Message))
            Finally
                ' Inputs are only re-enabled while the dialog is open. The source is cleared and
                ' disposed either way.
                If Not _closed Then SetBusy(False)
                _cancellation = Nothing
                cancellation.Dispose()
            End Try
        End If
    End Function
End Class
