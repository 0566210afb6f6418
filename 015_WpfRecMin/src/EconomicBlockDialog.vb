' Builds a WPF dialog that groups the blocks of a chosen block group into economic blocks using a
' cutoff, a waste allowance and minimum sizes, and can optionally add a regularized mining-box
' pass on top of that result. The constructor lays out the controls and wires events. Generate
' validates the inputs and copies the source group, then runs the snapshot, optional mining
' preparation, grouping and mining-box generation on a worker thread. It then takes a second
' snapshot to confirm the source did not change before adding the result to the project. A
' non-Nothing _cancellation marks a running job, and SourcesChanged, the Closing handler,
' LeaveProject and Generate itself check it. Mining control values and the latest mining report
' are stored as JSON files under the application drawing path and restored when the settings are
' built.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports MelviLor
Imports GalvaRo.Blocks
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Generates economic blocks from an existing block group.
''' </summary>
Public Class EconomicBlockDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Persisted state of the regularized-sampling controls.
    ''' </summary>
    Public Class MiningMemory
        Public Property Enabled As Boolean
        ''' <summary>
        ''' Mode values are indices into the combo items built in CreateMiningSettings (0 fixed, 1
        ''' range, 2 free), and they are clamped to 0..2 when restored.
        ''' </summary>
        Public Property ModeX As Integer
        Public Property ModeY As Integer
        ''' <summary>
        ''' Sizes are kept as the raw text the user typed, so restoring them gives back the same
        ''' strings, including a culture-specific decimal separator, and parsing waits until
        ''' ReadMiningOptions.
        ''' </summary>
        Public Property MinimumX As String
        Public Property MaximumX As String
        Public Property MinimumY As String
        Public Property MaximumY As String
        Public Property Height As String
        Public Property Density As String
        Public Property AssignField As Boolean
        Public Property DestinationField As String
        ''' <summary>
        ''' The True initializer means a preferences file written without this property restores the
        ''' optimization as checked rather than unchecked.
        ''' </summary>
        Public Property OptimizeFinalSizes As Boolean = True
    End Class

    Private ReadOnly _generateMining As New CheckBox With {.Margin = New Thickness(0, 14, 0, 8)}
    Private ReadOnly _miningPanel As New StackPanel With {.Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _miningXMode As New ComboBox
    Private ReadOnly _miningYMode As New ComboBox
    Private ReadOnly _miningMinX As New TextBox
    Private ReadOnly _miningMaxX As New TextBox
    Private ReadOnly _miningMinY As New TextBox
    Private ReadOnly _miningMaxY As New TextBox
    Private ReadOnly _miningHeight As New TextBox
    Private ReadOnly _miningDensity As New TextBox With {.Text = "2.5"}
    Private ReadOnly _miningOptimize As New CheckBox With {.IsChecked = True, .Margin = New Thickness(3, 8, 3, 6)}
    Private ReadOnly _miningReportButton As New Button With {.Margin = New Thickness(0, 4, 0, 12), .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _miningAssignField As New CheckBox With {.Margin = New Thickness(3, 10, 3, 6)}
    Private ReadOnly _miningDestination As New ComboBox With {.IsEditable = True, .Margin = New Thickness(3, 3, 6, 3)}
    Private ReadOnly _miningNewField As New Button With {.Content = "+", .Padding = New Thickness(12, 5, 12, 5), .Margin = New Thickness(3)}
    Private ReadOnly _miningWriteDatabase As New CheckBox With {.Margin = New Thickness(3, 6, 3, 6)}
    Private ReadOnly _miningFieldPanel As New StackPanel
    ''' <summary>
    ''' Asks for explicit confirmation of an unattended mining-database grade update.
    ''' </summary>
    Private _confirmMiningDatabase As Func(Of String, Boolean) =
        Function(message) MessageBox.Show(message, T("MiningReport"),
        MessageBoxButton.YesNo, MessageBoxImage.Warning,
        MessageBoxResult.No) = MessageBoxResult.Yes
    ''' <summary>
    ''' Restored from disk in CreateMiningSettings, replaced after a successful mining run and
    ''' written back by SaveMiningState; the report button is enabled exactly when this is not
    ''' Nothing.
    ''' </summary>
    Private _lastMiningReport As EconomicMiningReport
    ''' <summary>
    ''' Holds the open report window; its Closed handler resets this to Nothing, so ShowMiningReport
    ''' either activates the existing window or creates a new one.
    ''' </summary>
    Private _miningReportWindow As EconomicMiningReportWindow
    Private ReadOnly _miningDatabase As BlockDatabaseUpdater
    ''' <summary>
    ''' Columns read from the source's external database, merged into the destination list; reset to
    ''' Nothing in UpdateElement because they belong to the previously selected source.
    ''' </summary>
    Private _miningDatabaseFields As List(Of DbColumnInfo)
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _source As New ComboBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _element As New TextBlock With {.Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _cutoff As New TextBox With {.Text = "0", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _waste As New TextBox With {.Text = "1", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _minimumX As New TextBox With {.Text = "1", .Margin = New Thickness(0, 4, 10, 12)}
    Private ReadOnly _minimumY As New TextBox With {.Text = "1", .Margin = New Thickness(0, 4, 10, 12)}
    Private ReadOnly _minimumZ As New TextBox With {.Text = "1", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _createWaste As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _weightInfo As New TextBlock With {.Margin = New Thickness(0, 0, 0, 12), .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _start As New Button With {.MinWidth = 130, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _status As New TextBlock With {
                     .TextWrapping = TextWrapping.Wrap,
                     .Margin = New Thickness(0, 12, 0, 8)
                 }
    Private ReadOnly _progress As New ProgressBar With {.Height = 12, .IsIndeterminate = False}
    ''' <summary>
    ''' Not Nothing while Generate is running; several handlers use it as the busy flag, and the
    ''' background-calculation cancel callback cancels it.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Cleared by DeactivateProject; once False, Generate and SourcesChanged do nothing and
    ''' Generate's Finally leaves the inputs disabled.
    ''' </summary>
    Private _active As Boolean = True
    ''' <summary>
    ''' Set when a close is requested during a run, so Generate's Finally can close the window after
    ''' the work has been unwound.
    ''' </summary>
    Private _closingRequested As Boolean
    Private ReadOnly _backgroundCalculation As BackgroundCalculation

    ''' <summary>
    ''' IncludeFields makes public fields serialize along with properties. These options are used to
    ''' write both files and to read the report, while the preferences file is read with default
    ''' options.
    ''' </summary>
    Private Shared ReadOnly MiningJson As New JsonSerializerOptions With {.IncludeFields = True, .WriteIndented = True}

    ''' <summary>
    ''' Every persisted mining file lives in the application drawing folder, e.g.
    ''' "EconomicMiningPreferences.json" resolves to that folder plus the file name.
    ''' </summary>
    Private Shared Function MiningFile(name As String) As String
        Return Path.Combine(RecMinPaths.AppDrawPath, name)
    End Function

    ''' <summary>
    ''' Creates the regularized-sampling settings and restores their last used values.
    ''' </summary>
    Private Sub CreateMiningSettings(panel As Panel)
        ' The mining controls live in _miningPanel, whose visibility follows this check box; the
        ' check box and the report button are added directly to the outer panel.
        _generateMining.Content = T("MiningEnable")
        panel.Children.Add(_generateMining)

        ' The order of these three items defines the mode indices read by RefreshMiningControls
        ' and ReadMiningOptions: 0 fixed, 1 range, 2 free.
        For Each mode As ComboBox In {_miningXMode, _miningYMode}
            mode.ItemsSource = {T("MiningFixed"), T("MiningRange"), T("MiningFree")}
            mode.SelectedIndex = 0
        Next

        Dim sizeGrid As New Grid With {.Margin = New Thickness(0, 0, 0, 8)}
        ' The first column, holding the axis label, gets a fixed 65-pixel width; the mode, minimum
        ' and maximum columns share the remaining width equally as star columns.
        For Each columnWidth In {65, 160, 100, 100}
            sizeGrid.ColumnDefinitions.Add(New ColumnDefinition With {
                .Width = If(columnWidth = 65, New GridLength(columnWidth), New GridLength(1, GridUnitType.Star))
            })
        Next
        ' Three auto-height rows: one for the headers, then one for X and one for Y.
        For i = 0 To 2
            sizeGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Next
        Dim headers = {T("MiningAxis"), T("MiningMode"), T("MiningSizeMin"), T("MiningMaximum")}
        For i = 0 To 3
            Dim header As New TextBlock With {.Text = headers(i), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(3, 4, 6, 6)}
            Grid.SetColumn(header, i)
            sizeGrid.Children.Add(header)
        Next
        ' Loop row 0 fills grid row 1 with the X controls and loop row 1 fills grid row 2 with the
        ' Y controls, each laid out as label, mode, minimum, maximum.
        For row = 0 To 1
            Dim controls As FrameworkElement() = {New TextBlock With {.Text = If(row = 0, "X", "Y"), .VerticalAlignment = VerticalAlignment.Center}, If(row = 0, _miningXMode, _miningYMode), If(row = 0, _miningMinX, _miningMinY), If(row = 0, _miningMaxX, _miningMaxY)}
            For i = 0 To 3
                controls(i).Margin = New Thickness(3, 3, 6, 3)
                Grid.SetRow(controls(i), row + 1)
                Grid.SetColumn(controls(i), i)
                sizeGrid.Children.Add(controls(i))
            Next
        Next
        _miningPanel.Children.Add(sizeGrid)

        ' Height and density each get a wrapped caption above their text box, stacked in that
        ' order below the size grid.
        For Each field In {Tuple.Create(Of String, TextBox)("MiningHeight", _miningHeight), Tuple.Create(Of String, TextBox)("MiningDensity", _miningDensity)}
            _miningPanel.Children.Add(New TextBlock With {.Text = T(field.Item1), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(3, 8, 3, 3)})
            field.Item2.Margin = New Thickness(3, 0, 6, 6)
            _miningPanel.Children.Add(field.Item2)
        Next
        _miningPanel.Children.Add(New TextBlock With {.Text = T("MiningHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(3, 4, 3, 8)})
        _miningOptimize.Content = T("MiningOptimize")
        _miningPanel.Children.Add(_miningOptimize)
        _miningPanel.Children.Add(New TextBlock With {.Text = T("MiningOptimizeHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(3, 0, 3, 8)})
        ' The destination controls are appended to _miningPanel here, so they appear after the
        ' optimize hint and stay hidden with the rest of the panel.
        CreateMiningDestinationSettings()
        panel.Children.Add(_miningPanel)
        panel.Children.Add(_miningReportButton)
        _miningReportButton.Content = T("MiningReport")

        ' A failing read leaves the defaults for whatever was not yet applied. Preferences are
        ' applied before the report file is read, so a bad report file clears only
        ' _lastMiningReport.
        Try
            If File.Exists(MiningFile("EconomicMiningPreferences.json")) Then
                Dim memory = JsonSerializer.Deserialize(Of MiningMemory)(
                    File.ReadAllText(MiningFile("EconomicMiningPreferences.json")))
                If memory IsNot Nothing Then
                    _generateMining.IsChecked = memory.Enabled
                    ' Clamp keeps an out-of-range stored mode from selecting a non-existent item.
                    _miningXMode.SelectedIndex = Clamp(memory.ModeX, 0, 2)
                    _miningYMode.SelectedIndex = Clamp(memory.ModeY, 0, 2)
                    _miningMinX.Text = memory.MinimumX
                    _miningMaxX.Text = memory.MaximumX
                    _miningMinY.Text = memory.MinimumY
                    _miningMaxY.Text = memory.MaximumY
                    _miningHeight.Text = memory.Height
                    _miningDensity.Text = memory.Density
                    _miningAssignField.IsChecked = memory.AssignField
                    ' A stored Nothing destination falls back to the default name "Caseton".
                    _miningDestination.Text = If(memory.DestinationField, "Caseton")
                    _miningOptimize.IsChecked = memory.OptimizeFinalSizes
                End If
            End If
            If File.Exists(MiningFile("EconomicMiningLastReport.json")) Then
                _lastMiningReport = JsonSerializer.Deserialize(Of EconomicMiningReport)(
                    File.ReadAllText(MiningFile("EconomicMiningLastReport.json")), MiningJson)
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is UnauthorizedAccessException
            _lastMiningReport = Nothing
        End Try
        ' A report without its result, boxes or options is discarded, which keeps the report
        ' button disabled instead of offering an incomplete report.
        If _lastMiningReport IsNot Nothing AndAlso
           (_lastMiningReport.Result Is Nothing OrElse _lastMiningReport.Result.Boxes Is Nothing OrElse
            _lastMiningReport.Options Is Nothing) Then
            _lastMiningReport = Nothing
        End If
        _miningReportButton.IsEnabled = _lastMiningReport IsNot Nothing
        ' Handlers are attached after the restore, so setting the restored values raises no
        ' refresh; RefreshMiningControls is then called once to apply visibility and enablement.
        AddHandler _generateMining.Checked, AddressOf RefreshMiningControls
        AddHandler _generateMining.Unchecked, AddressOf RefreshMiningControls
        AddHandler _miningXMode.SelectionChanged, AddressOf RefreshMiningControls
        AddHandler _miningYMode.SelectionChanged, AddressOf RefreshMiningControls
        ' Only the minimum boxes are watched, because in fixed mode the maximum mirrors the
        ' minimum and has to follow its edits.
        AddHandler _miningMinX.TextChanged, AddressOf RefreshMiningControls
        AddHandler _miningMinY.TextChanged, AddressOf RefreshMiningControls
        AddHandler _miningReportButton.Click, AddressOf ShowMiningReport
        RefreshMiningControls()
    End Sub

    ''' <summary>
    ''' Panel visibility follows the enable box. Only range mode (1) enables the maximum boxes, and
    ''' fixed mode (0) copies the minimum into the maximum, e.g. X fixed with minimum "10" shows
    ''' "10" as maximum. Free mode (2) disables the maximum but keeps its text.
    ''' </summary>
    Private Sub RefreshMiningControls()
        _miningPanel.Visibility = If(_generateMining.IsChecked, Visibility.Visible, Visibility.Collapsed)
        _miningMaxX.IsEnabled = _miningXMode.SelectedIndex = 1
        _miningMaxY.IsEnabled = _miningYMode.SelectedIndex = 1
        If _miningXMode.SelectedIndex = 0 Then _miningMaxX.Text = _miningMinX.Text
        If _miningYMode.SelectedIndex = 0 Then _miningMaxY.Text = _miningMinY.Text
    End Sub

    ''' <summary>
    ''' Initializes the empty regularized-sampling sizes from the first block of the selected group
    ''' and the configured lower limits.
    ''' </summary>
    Private Sub InitializeMiningSizes(index As Integer)
        ' Only empty boxes are filled, so restored or typed values survive a source change.
        ' Example: a first block of SizeX 5 with minimum X "3" gives "15"; an unparseable minimum
        ' leaves 0, and Math.Max turns that into a factor of 1.
        If index < 0 Then Exit Sub
        Dim first = _project.Bloques.GetBlocksOfGroup(index).FirstOrDefault
        ' A first block with a non-positive size gives no usable default, so the boxes stay as
        ' they are.
        If first.SizeX <= 0 OrElse first.SizeY <= 0 OrElse first.SizeZ <= 0 Then Exit Sub
        Dim minimumX As Integer
        Integer.TryParse(_minimumX.Text, minimumX)
        Dim minimumY As Integer
        Integer.TryParse(_minimumY.Text, minimumY)
        Dim minimumZ As Integer
        Integer.TryParse(_minimumZ.Text, minimumZ)
        If String.IsNullOrWhiteSpace(_miningMinX.Text) Then
            ' G12 in the current culture produces text that ReadMiningOptions parses back on its
            ' first, current-culture attempt.
            _miningMinX.Text = (first.SizeX * Math.Max(1, minimumX)).ToString("G12", CultureInfo.CurrentCulture)
        End If
        If String.IsNullOrWhiteSpace(_miningMinY.Text) Then
            _miningMinY.Text = (first.SizeY * Math.Max(1, minimumY)).ToString("G12", CultureInfo.CurrentCulture)
        End If
        If String.IsNullOrWhiteSpace(_miningHeight.Text) Then
            _miningHeight.Text = (first.SizeZ * Math.Max(1, minimumZ)).ToString("G12", CultureInfo.CurrentCulture)
        End If
        ' The maximums start equal to the minimums, matching what fixed mode would show.
        If String.IsNullOrWhiteSpace(_miningMaxX.Text) Then _miningMaxX.Text = _miningMinX.Text
        If String.IsNullOrWhiteSpace(_miningMaxY.Text) Then _miningMaxY.Text = _miningMinY.Text
    End Sub

    ''' <summary>
    ''' Reads and validates the regularized-sampling options from their controls.
    ''' </summary>
    Private Function ReadMiningOptions() As EconomicBoxOptions
        ' Parses one size box. It tries the current culture first and then swaps commas for dots
        ' under the invariant culture, so "2,5" on a dot-decimal culture fails the first attempt
        ' and yields 2.5. Float styles exclude thousands separators, which is why the first
        ' attempt fails there. Non-finite or non-positive values throw an ArgumentException whose
        ' message is a localization key that Generate displays.
        Dim size =
          Function(box As TextBox) As Double
              Dim value As Double
              If Not Double.TryParse(box.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso
                 Not Double.TryParse(box.Text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                  Throw New ArgumentException("MiningInvalidSize")
              End If
              If Not IsFinite(value) OrElse value <= 0 Then Throw New ArgumentException("MiningInvalidSize")
              Return value
          End Function
        Dim minimumX = size(_miningMinX), minimumY = size(_miningMinY)
        ' Free mode sends 0 as the maximum, fixed mode reuses the minimum without reading the
        ' maximum box, and range mode parses the maximum box with the same rules.
        Dim maximumX = If(_miningXMode.SelectedIndex = 2, 0R,
            If(_miningXMode.SelectedIndex = 0, minimumX, size(_miningMaxX)))
        Dim maximumY = If(_miningYMode.SelectedIndex = 2, 0R,
            If(_miningYMode.SelectedIndex = 0, minimumY, size(_miningMaxY)))

        ' Height and density go through the same parser, so a blank or zero height or density also
        ' raises the MiningInvalidSize key.
        Return New EconomicBoxOptions(
            minimumX, maximumX, minimumY, maximumY, size(_miningHeight), size(_miningDensity)) _
            With {.OptimizeFinalSizes = _miningOptimize.IsChecked}
    End Function

    ''' <summary>
    ''' Returns whether two source captures contain the same block values.
    ''' </summary>
    Private Shared Function SameMiningSource(original As List(Of EconomicBlockInput),
                                             current As List(Of EconomicBlockInput)) As Boolean
        ' Compares the two lists position by position, so the same blocks in a different order
        ' count as different. The values arrays are compared with default element equality, and
        ' Nothing arrays are treated as empty. Example: one block whose tonnes changed between the
        ' captures makes the result False.
        If original.Count <> current.Count Then Return False
        Return original.Select(Function(item, i) item.Grade = current(i).Grade AndAlso
            item.Tonnes = current(i).Tonnes AndAlso item.Block.Active = current(i).Block.Active AndAlso
            item.Block.Center.Equals(current(i).Block.Center) AndAlso item.Block.SizeX = current(i).Block.SizeX AndAlso
            item.Block.SizeY = current(i).Block.SizeY AndAlso item.Block.SizeZ = current(i).Block.SizeZ AndAlso
            If(item.Block.Values, Array.Empty(Of Object)()).SequenceEqual(If(current(i).Block.Values, Array.Empty(Of Object)()))).All(Function(v) v)
    End Function

    ''' <summary>
    ''' Persists the current controls and the latest report.
    ''' </summary>
    Private Sub SaveMiningState()
        ' Called by Generate after a successful run; IO and access errors are not caught here but
        ' are handled by that caller.
        Dim memory = New MiningMemory With {
            .Enabled = _generateMining.IsChecked,
            .ModeX = _miningXMode.SelectedIndex,
            .ModeY = _miningYMode.SelectedIndex,
            .MinimumX = _miningMinX.Text,
            .MaximumX = _miningMaxX.Text,
            .MinimumY = _miningMinY.Text,
            .MaximumY = _miningMaxY.Text,
            .Height = _miningHeight.Text,
            .Density = _miningDensity.Text,
            .AssignField = _miningAssignField.IsChecked,
            .DestinationField = _miningDestination.Text,
            .OptimizeFinalSizes = _miningOptimize.IsChecked
        }
        ' The preferences are written in place, unlike the report below, which goes through a
        ' temporary file.
        File.WriteAllText(MiningFile("EconomicMiningPreferences.json"),
                          JsonSerializer.Serialize(memory, MiningJson))
        If _lastMiningReport IsNot Nothing Then
            ' Atomic replace; a partially written report must not become the next "last report".
            Dim reportPath = MiningFile("EconomicMiningLastReport.json")
            Dim temporary = reportPath & ".tmp"
            File.WriteAllText(temporary, JsonSerializer.Serialize(_lastMiningReport, MiningJson))
            FileMove(temporary, reportPath, True)
        End If
    End Sub

    ''' <summary>
    ''' Opens the last mining report in a separate window.
    ''' </summary>
    Private Sub ShowMiningReport()
        ' Nothing to show without a report; if a report window is already open, it is brought
        ' forward instead of opening a second one.
        If _lastMiningReport Is Nothing Then Exit Sub
        If _miningReportWindow IsNot Nothing Then
            _miningReportWindow.Activate()
            Exit Sub
        End If
        ' Setting Owner keeps the report window above this dialog and closes it together with the
        ' dialog.
        _miningReportWindow = New EconomicMiningReportWindow(_lastMiningReport) With {.Owner = Me}
        ' The report window is opened once and reused. Copy the resolved theme
        ' brushes locally.
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            _miningReportWindow.Resources(key) = FindResource(key)
        Next
        ' Clearing the field on close lets the next call build a new window.
        AddHandler _miningReportWindow.Closed, Sub() _miningReportWindow = Nothing
        _miningReportWindow.Show()
    End Sub

    ''' <summary>
    ''' Creates the controls used to assign the generated economic box result to a field
    ''' and, optionally, to update the stored block grades from the exact mining geometry.
    ''' </summary>
    Private Sub CreateMiningDestinationSettings()
        ' Builds the destination row, with the name combo filling the width and the "+" button
        ' docked right, plus the database-write check box and a hint. Everything except the assign
        ' check box sits in _miningFieldPanel, which RefreshMiningDestination enables or disables
        ' as a whole.
        _miningAssignField.Content = T("MiningAssignField")
        _miningWriteDatabase.Content = T("MiningWriteDatabase")
        _miningDestination.ToolTip = T("MiningDestinationHint")
        _miningNewField.ToolTip = T("MiningNewField")
        _miningPanel.Children.Add(_miningAssignField)
        Dim fieldBuilder As New DockPanel
        ' The button is docked and added before the combo, so the combo, as the DockPanel's last
        ' child, takes the remaining width.
        DockPanel.SetDock(_miningNewField, Dock.Right)
        fieldBuilder.Children.Add(_miningNewField)
        fieldBuilder.Children.Add(_miningDestination)
        _miningFieldPanel.Children.Add(fieldBuilder)
        _miningFieldPanel.Children.Add(_miningWriteDatabase)
        _miningFieldPanel.Children.Add(New TextBlock With {.Text = T("MiningDestinationHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(3, 3, 3, 8)})
        _miningPanel.Children.Add(_miningFieldPanel)

        AddHandler _miningAssignField.Checked, AddressOf RefreshMiningDestination
        AddHandler _miningAssignField.Unchecked, AddressOf RefreshMiningDestination
        AddHandler _miningNewField.Click, AddressOf AddMiningDestination
        ' Checking the write box starts an asynchronous read of the database columns; unchecking
        ' does nothing, and errors are handled inside ReadMiningDestinationFields.
        AddHandler _miningWriteDatabase.Checked, Async Sub() Await ReadMiningDestinationFields()
        RefreshMiningDestination()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no source is selected or when the stored index no longer fits the
    ''' project's group list, e.g. after groups were removed.
    ''' </summary>
    Private Function MiningSource() As BlockGroup
        Dim selected = TryCast(_source.SelectedItem, Choice)
        Return If(selected Is Nothing OrElse selected.Index < 0 OrElse selected.Index >= _project.Bloques.Groups.Count,
          Nothing, _project.Bloques.Groups(selected.Index))
    End Function

    ''' <summary>
    ''' Rebuilds the editable assignment-destination list without exposing the grade,
    ''' weight or lithology fields.
    ''' </summary>
    Private Sub RefreshMiningDestination()
        ' Unchecking assignment disables the name combo, the add button and the database option
        ' together.
        _miningFieldPanel.IsEnabled = _miningAssignField.IsChecked
        Dim source = MiningSource()
        Dim selection = _miningDestination.Text
        Dim fields As New List(Of String)
        ' Offers group fields that BlockDatabaseUpdater accepts for mining output. The grade field
        ' shown as the color field is left out, and so is any name shared with a weight, grade or
        ' lithology field of the group.
        If source IsNot Nothing Then fields.AddRange(source.Fields.Where(
            Function(field) BlockDatabaseUpdater.CanStoreMining(field) AndAlso field.Name <> source.ColorFieldName AndAlso
            Not source.Fields.Any(Function(f) f.Name = field.Name AndAlso (f.IsPeso OrElse f.IsLey OrElse f.IsLito))).Select(Function(f) f.Name))
        ' Database columns pass the same filter against the group's own fields, so a column named
        ' like a group weight field stays hidden.
        If source IsNot Nothing AndAlso _miningDatabaseFields IsNot Nothing Then fields.AddRange(_miningDatabaseFields.Where(
            Function(field) BlockDatabaseUpdater.CanStoreMining(field) AndAlso field.Name <> source.ColorFieldName AndAlso
            Not source.Fields.Any(Function(f) f.Name = field.Name AndAlso (f.IsPeso OrElse f.IsLey OrElse f.IsLito))).Select(Function(f) f.Name))
        ' Duplicates from the group and the database collapse with a case-sensitive comparison,
        ' then the names are sorted.
        _miningDestination.ItemsSource = fields.Distinct(StringComparer.Ordinal).OrderBy(Function(n) n).ToArray
        ' The text was captured before ItemsSource was replaced and is written back here, so a
        ' typed name survives the rebuild; an empty name falls back to "Caseton".
        _miningDestination.Text = If(String.IsNullOrWhiteSpace(selection), "Caseton", selection)
        ' Database writing needs both assignment and an external data source on the group. When it
        ' is disabled, the check is also cleared, so Generate cannot act on a hidden stale check.
        _miningWriteDatabase.IsEnabled = _miningAssignField.IsChecked AndAlso
            BlockDatabaseUpdater.HasSource(TryCast(source?.DataSourceContext, BlockDataSourceContext))
        If Not _miningWriteDatabase.IsEnabled Then _miningWriteDatabase.IsChecked = False
    End Sub

    ''' <summary>
    ''' Resolves the user's assignment choice. Nothing = do not assign a field.
    ''' </summary>
    Private Function ReadMiningDestination() As String
        ' Returns Nothing when assignment is off; Generate then skips both field assignment and
        ' database writing.
        If _miningAssignField.IsChecked <> True Then Return Nothing
        Dim destination = _miningDestination.Text.Trim
        ' The exception message is a localization key that Generate shows in the status text.
        If String.IsNullOrWhiteSpace(destination) Then Throw New ArgumentException("MiningInvalidField")
        Return destination
    End Function

    ''' <summary>
    ''' Looks up a key in the "EconomicBlocks" localization section, passing the format arguments
    ''' through; being Shared, it is also available outside the dialog.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("EconomicBlocks", key, args)
    End Function

    Public Sub New(project As ProyectoGeom, sourceIndex As Integer, refresh As Action(Of Integer),
                   Optional database As BlockDatabaseUpdater = Nothing)
        _project = project
        _refresh = refresh
        ' Without an injected updater, one is created with a Nothing argument.
        _miningDatabase = If(database, New BlockDatabaseUpdater(Nothing))
        Localize(Me, TitleProperty, "EconomicBlocks", "Title")
        Width = 560
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' The dialog defines its own white and black brushes and binds them by resource reference;
        ' ShowMiningReport later copies these same keys into the report window.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Dim layout As New StackPanel With {.Margin = New Thickness(18)}
        layout.Children.Add(Localized(New TextBlock With {.Text = T("Source")}, TextBlock.TextProperty, "EconomicBlocks", "Source"))
        layout.Children.Add(_source)
        layout.Children.Add(_element)
        layout.Children.Add(_weightInfo)
        For Each parameter In {Tuple.Create(Of String, TextBox)("Cutoff", _cutoff), Tuple.Create(Of String, TextBox)("Waste", _waste)}
            layout.Children.Add(Localized(New TextBlock With {.Text = T(parameter.Item1)}, TextBlock.TextProperty, "EconomicBlocks", parameter.Item1))
            layout.Children.Add(parameter.Item2)
            parameter.Item2.Foreground = Brushes.Black
            parameter.Item2.Background = Brushes.White
        Next
        Dim minimumGrid As New Grid
        ' Each minimum gets its own column holding a caption and a box, so the three boxes sit
        ' side by side in equal star widths.
        For Each minimum In {Tuple.Create(Of String, TextBox)("MinimumX", _minimumX),
                             Tuple.Create(Of String, TextBox)("MinimumY", _minimumY),
                             Tuple.Create(Of String, TextBox)("MinimumZ", _minimumZ)}
            Dim column = minimumGrid.ColumnDefinitions.Count
            minimumGrid.ColumnDefinitions.Add(New ColumnDefinition)
            Dim stack As New StackPanel
            stack.Children.Add(Localized(New TextBlock With {.Text = T(minimum.Item1)}, TextBlock.TextProperty, "EconomicBlocks", minimum.Item1))
            stack.Children.Add(minimum.Item2)
            minimum.Item2.Foreground = Brushes.Black
            minimum.Item2.Background = Brushes.White
            Grid.SetColumn(stack, column)
            minimumGrid.Children.Add(stack)
        Next
        layout.Children.Add(minimumGrid)
        Localize(_createWaste, ContentProperty, "EconomicBlocks", "CreateWaste")
        _createWaste.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        layout.Children.Add(_createWaste)
        layout.Children.Add(Localized(New TextBlock With {.Text = T("MinimumHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}, TextBlock.TextProperty, "EconomicBlocks", "MinimumHint"))
        _source.Foreground = Brushes.Black
        _source.Background = Brushes.White
        layout.Children.Add(Localized(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap}, TextBlock.TextProperty, "EconomicBlocks", "Hint"))
        CreateMiningSettings(layout)
        layout.Children.Add(_status)
        layout.Children.Add(_progress)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_start, ContentProperty, "EconomicBlocks", "Start")
        Localize(_close, ContentProperty, "EconomicBlocks", "Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        layout.Children.Add(buttons)
        ' The height is capped at the work area minus 80 pixels, but never below 400.
        MaxHeight = Math.Max(400, SystemParameters.WorkArea.Height - 80)
        ProcessingWorkspace(layout, _status, _progress, buttons)
        ModelingHelpDialog.Attach(Me, buttons, "EconomicBoxes")
        ' The cancel callback cancels the running job's token source; the null-conditional call
        ' makes it a no-op when nothing is running.
        _backgroundCalculation = BackgroundCalculation.Attach(
            Me, project, "EconomicBlocks", buttons, _status, _progress,
            Sub()
                _cancellation?.Cancel()
            End Sub)
        ' The handler is attached before RefreshSources, so the initial selection already runs
        ' UpdateElement, which fills the element, weight and mining defaults.
        AddHandler _source.SelectionChanged, Sub() UpdateElement()
        RefreshSources(sourceIndex)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf Generate
        AddHandler _close.Click, Sub() Close()
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' Unsubscribing on Closed stops project changes from refreshing a closed dialog.
        AddHandler Closed, Sub() RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
        ' Closing during a run is refused: the job is cancelled, the flag is set and the status
        ' shows the cancel message. Generate's Finally clears _cancellation and calls Close again,
        ' and that call goes through this handler unhindered.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation Is Nothing Then Exit Sub
                                _closingRequested = True
                                _cancellation.Cancel()
                                Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "Canceling")
                                e.Cancel = True
                            End Sub
    End Sub

    ''' <summary>
    ''' Refreshes everything derived from the selected source: the grade field caption, the weight
    ''' field (or the no-weight message), empty mining sizes and the destination list. The database
    ''' columns are dropped because they came from the previous source.
    ''' </summary>
    Private Sub UpdateElement()
        Dim selected = TryCast(_source.SelectedItem, Choice)
        _element.Text = If(selected Is Nothing, "", T("Element", _project.Bloques.Groups(selected.Index).ColorFieldName))
        Dim weight = If(selected Is Nothing, Nothing, EconomicBlockOperations.WeightField(_project.Bloques.Groups(selected.Index)))
        _weightInfo.Text = If(selected Is Nothing, "",
                              If(weight Is Nothing, T("NoWeight"), T("WeightField", weight.Name)))
        InitializeMiningSizes(If(selected Is Nothing, -1, selected.Index))
        _miningDatabaseFields = Nothing
        RefreshMiningDestination()
    End Sub

    ''' <summary>
    ''' Reloads available sources when the open project changes outside the dialog.
    ''' </summary>
    Private Sub SourcesChanged()
        ' Project changes are ignored during a run, because Generate's Finally refreshes the list
        ' itself, and also after deactivation or disposal.
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Exit Sub
        Dim selected = TryCast(_source.SelectedItem, Choice)
        RefreshSources(If(selected Is Nothing, -1, selected.Index))
    End Sub

    ''' <summary>
    ''' Lists only groups that are not deleted, are visible and hold blocks, labelled with a grouped
    ''' count such as "Pit (1,234)". Index keeps the position in the project's group list, not in
    ''' this filtered list. The requested index is reselected if it is still offered, otherwise the
    ''' first choice; with no choices Start is disabled and the empty-source message is shown.
    ''' </summary>
    Private Sub RefreshSources(index As Integer)
        Dim choices = Enumerable.Range(0, _project.Bloques.Groups.Count).
            Where(Function(i) Not _project.Bloques.Groups(i).Deleted AndAlso _project.Bloques.Groups(i).Visible AndAlso _project.Bloques.Groups(i).Count > 0).
            Select(Function(i) New Choice With {.Index = i, .Name = _project.Bloques.Groups(i).Name & " (" & _project.Bloques.Groups(i).Count.ToString("N0") & ")"}).ToList
        _source.ItemsSource = choices
        _source.SelectedItem = If(choices.FirstOrDefault(Function(c) c.Index = index), choices.FirstOrDefault)
        _start.IsEnabled = choices.Count > 0
        If choices.Count = 0 Then Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "EmptySource")
    End Sub

    ''' <summary>
    ''' Called when another project is selected before closing this child window.
    ''' </summary>
    Public Sub DeactivateProject()
        ' Close goes through the Closing handler. While a run is active that handler refuses the
        ' close, so Hide removes the window from view until Generate's Finally performs the
        ' deferred close. With _active False, that Finally leaves the inputs disabled and skips
        ' the source refresh.
        _active = False
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub

    Public Sub LeaveProject()
        ' During a run the background calculation handles the project change; otherwise the dialog
        ' deactivates and closes immediately.
        If _cancellation IsNot Nothing Then
            _backgroundCalculation.LeaveProject()
        Else
            DeactivateProject()
        End If
    End Sub

    ''' <summary>
    ''' Proposes a destination field name that is not yet in the list.
    ''' </summary>
    Private Sub AddMiningDestination()
        ' Builds a case-insensitive set of the listed names and tries "Caseton", then "Caseton_2",
        ' "Caseton_3" and so on. Example: with "Caseton" and "caseton_2" listed, it proposes
        ' "Caseton_3". Text typed but not in the list is not considered.
        Dim used = _miningDestination.Items.Cast(Of String)().
            ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim text = "Caseton", suffix = 2
        Do While used.Contains(text)
            text = "Caseton_" & suffix
            suffix += 1
        Loop
        _miningDestination.Text = text
        _miningDestination.Focus()
    End Sub

    ''' <summary>
    ''' Without an external source it returns silently. The read runs on a worker, and its result is
    ''' used only if the selected source is still the same object afterwards, so a quick source
    ''' switch cannot attach another source's columns. On failure the write option is unchecked and
    ''' the error is shown.
    ''' </summary>
    Private Async Function ReadMiningDestinationFields() As Task
        Dim source = MiningSource()
        Dim context = TryCast(source?.DataSourceContext, BlockDataSourceContext)
        If Not BlockDatabaseUpdater.HasSource(context) Then
            Return
        End If
        Try
            Dim fields = Await Task.Run(Function() _miningDatabase.ReadFields(context, CancellationToken.None))
            If ReferenceEquals(source, MiningSource()) Then
                _miningDatabaseFields = fields
                RefreshMiningDestination()
            End If
        Catch ex As Exception
            _miningWriteDatabase.IsChecked = False
            _status.Text = T("MiningDatabaseFailed", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Validates the inputs and locks the dialog, then runs the grouping and optional mining work
    ''' on a worker. Afterwards it re-checks the source, optionally writes grades to the database
    ''' after confirmation, adds the result to the project, and reports, persists and copies the
    ''' status text. The guard refuses a second run while _cancellation is set.
    ''' </summary>
    Private Async Sub Generate(sender As Object, e As RoutedEventArgs)
        Dim selected = TryCast(_source.SelectedItem, Choice)
        If selected Is Nothing OrElse _cancellation IsNot Nothing OrElse
           Not _active OrElse _project.IsDisposed Then Exit Sub
        ' Only one background calculation may run per project; another running job is reported
        ' instead of starting this one.
        If Not BackgroundCalculation.CanStart(_project) Then
            _status.Text = BackgroundCalculation.T("OtherRunning")
            Exit Sub
        End If

        _progress.Value = 0
        _progress.IsIndeterminate = False

        Dim cutoff As Double, waste As Integer
        Dim minimumX As Integer, minimumY As Integer, minimumZ As Integer
        ' The cutoff is parsed in the current culture only, without the comma fallback used for
        ' mining sizes. The waste must be an integer of at least 0 and each minimum an integer of
        ' at least 1.
        If Not Double.TryParse(_cutoff.Text, NumberStyles.Float, CultureInfo.CurrentCulture, cutoff) OrElse
           Not IsFinite(cutoff) OrElse Not Integer.TryParse(_waste.Text, waste) OrElse waste < 0 Then
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "InvalidParameters")
            Exit Sub
        End If
        If Not Integer.TryParse(_minimumX.Text, minimumX) OrElse minimumX < 1 OrElse
           Not Integer.TryParse(_minimumY.Text, minimumY) OrElse minimumY < 1 OrElse
           Not Integer.TryParse(_minimumZ.Text, minimumZ) OrElse minimumZ < 1 Then
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "InvalidMinimums")
            Exit Sub
        End If

        Dim minimums = New EconomicBlockMinimums(minimumX, minimumY, minimumZ, _createWaste.IsChecked)
        Dim mining As EconomicBoxOptions = Nothing
        Dim miningDestination As String = Nothing
        Dim miningWriteDatabase = False
        ' Mining options are read before any control is locked, so an invalid entry only shows its
        ' localized message and leaves the dialog usable.
        Try
            If _generateMining.IsChecked Then
                mining = ReadMiningOptions()
                miningDestination = ReadMiningDestination()
                ' Database writing applies only when a destination field was chosen, whatever the
                ' write box says.
                miningWriteDatabase = If(miningDestination Is Nothing, False, CBool(_miningWriteDatabase.IsChecked))
            End If
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", ex.Message)
            Exit Sub
        End Try
        Dim sourceGroup = _project.Bloques.Groups(selected.Index)
        ' The JSON round trip gives the worker its own copy of the group, separate from the
        ' project's live group instance.
        Dim group = JsonSerializer.Deserialize(Of BlockGroup)(
            JsonSerializer.Serialize(sourceGroup))
        ' The external-source context is carried over from the source group.
        group.DataSourceContext = sourceGroup.DataSourceContext
        Dim cancellation As New CancellationTokenSource
        _cancellation = cancellation
        ' Start is disabled here but is not in the re-enable loop of Finally; RefreshSources turns
        ' it back on when choices exist.
        For Each input As Control In {_source, _cutoff, _waste, _minimumX, _minimumY, _minimumZ, _createWaste, _start}
            input.IsEnabled = False
        Next
        _miningPanel.IsEnabled = False
        _generateMining.IsEnabled = False
        Localize(_close, ContentProperty, "EconomicBlocks", "Cancel")
        Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "Generating")
        _progress.IsIndeterminate = True
        Dim completedSuccessfully = False
        Dim canceled = False
        Try
            ' If the background calculation cannot begin, Exit Sub still runs Finally, which
            ' unlocks the dialog and reports an unsuccessful, non-cancelled completion.
            If Not _backgroundCalculation.Begin() Then Exit Sub
            Dim snapshot As List(Of EconomicBlockInput) = Nothing
            Dim miningPlan As BlockMiningNodePlan = Nothing
            Dim miningResult As EconomicMiningBoxResult = Nothing
            ' The Progress is created on the UI thread, so its callback runs there. Reports that
            ' arrive after this run has ended are ignored, because _cancellation no longer refers
            ' to this run's source.
            Dim progress = New Progress(Of Integer)(
                Sub(value)
                    If _cancellation IsNot cancellation Then Exit Sub
                    _progress.IsIndeterminate = False
                    _progress.Value = value
                    _status.Text = T("MiningProgress", value)
                End Sub)
            ' Worker steps: take a snapshot; with mining, prepare the plan and use its samples as
            ' candidates; filter the candidates; group them. Then, if blocks resulted, build the
            ' mining boxes and write their geometry into the plan. With a plan, a candidate counts
            ' as active when its center key is in the plan's OriginalActive set, otherwise by the
            ' block's own Active flag.
            Dim result = Await Task.Run(
                Function()
                    snapshot = EconomicBlockOperations.Snapshot(
                        _project, selected.Index, cancellation.Token, Nothing, mining IsNot Nothing)
                    Dim candidates = snapshot
                    If mining IsNot Nothing Then
                        miningPlan = EconomicMiningPopulation.Prepare(
                            group, snapshot, mining, minimums, _miningDatabase, cancellation.Token)
                        candidates = EconomicMiningPopulation.Samples(miningPlan)
                    End If
                    Dim generated = EconomicBlockGrouping.Generate(
                        candidates.Where(
                            Function(item)
                                If miningPlan IsNot Nothing Then
                                    Return miningPlan.OriginalActive.Contains(
                                        miningPlan.Key(item.Block.Center))
                                End If
                                Return item.Block.Active
                            End Function).ToList,
                        cutoff, waste, cancellation.Token, Nothing, minimums)
                    ' With no grouped blocks, mining boxes are skipped and miningResult stays
                    ' Nothing, so no report or database write follows.
                    If mining IsNot Nothing AndAlso generated.Blocks.Count > 0 Then
                        miningResult =
                            EconomicMiningBoxes.Generate(
                                candidates, generated, cutoff, minimums,
                                mining, cancellation.Token, progress)
                        miningPlan.Materialize(
                            miningResult.Boxes.Select(
                                Function(b) _
                                    New BlockMiningGeometry(b.Number, b.Minimum, b.Maximum)).ToArray,
                            generated.Blocks, mining.FictitiousDensity, miningDestination, cancellation.Token)
                    End If
                    Return generated
                End Function, cancellation.Token)
            ' The task may finish just as cancellation or deactivation happens; both are turned
            ' into OperationCanceledException so they take the cancelled path.
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _project.IsDisposed Then
                Throw New OperationCanceledException
            End If
            ' Revalidate that the source group's identity, deleted state, visibility
            ' and grade field are unchanged.
            If selected.Index >= _project.Bloques.Groups.Count OrElse
               Not ReferenceEquals(_project.Bloques.Groups(selected.Index), sourceGroup) OrElse
               sourceGroup.Deleted OrElse Not sourceGroup.Visible Then
                Throw New ArgumentException("InvalidSource")
            End If
            If Not String.Equals(sourceGroup.ColorFieldName,
                                 group.ColorFieldName, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("InvalidSource")
            End If
            ' A second snapshot compared with the first by SameMiningSource rejects the result
            ' when any grade, tonnage, active flag, center, size or value changed during the run.
            ' Example: a block edited while the worker ran raises InvalidSource and nothing is
            ' added.
            Dim exactMiningSnapshot = Await Task.Run(
                Function() EconomicBlockOperations.Snapshot(
                    _project, selected.Index, cancellation.Token, Nothing,
                    mining IsNot Nothing), cancellation.Token)
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _project.IsDisposed Then
                Throw New OperationCanceledException
            End If
            ' The identity, visibility and grade-field checks are repeated because the project
            ' could change again while the second snapshot was taken.
            If selected.Index >= _project.Bloques.Groups.Count OrElse
               Not ReferenceEquals(_project.Bloques.Groups(selected.Index), sourceGroup) OrElse
               sourceGroup.Deleted OrElse Not sourceGroup.Visible OrElse
               Not String.Equals(sourceGroup.ColorFieldName,
                                 group.ColorFieldName, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("InvalidSource")
            End If
            If Not SameMiningSource(snapshot, exactMiningSnapshot) Then
                Throw New ArgumentException("InvalidSource")
            End If
            ' An empty result adds nothing to the project. A positive InitialOre selects the
            ' MinimumNoResult message, otherwise EmptyResult; completedSuccessfully stays False.
            If result.Blocks.Count = 0 Then
                _status.Text = If(result.InitialOre > 0, T("MinimumNoResult"), T("EmptyResult"))
                If result.MissingWasteReference Then _status.Text &= Environment.NewLine & T("NoWasteReference")
                Exit Sub
            End If
            Dim snapshotWriteResult As BlockMiningWriteResult = Nothing
            ' Needs the write option, a mining result and at least one assignment. Assignments
            ' whose key already exists in the database rows are counted as changed and the rest as
            ' new, e.g. 10 assignments with 7 matching rows show 7 and 3 in the confirmation.
            If miningWriteDatabase AndAlso miningResult IsNot Nothing AndAlso miningPlan.Assignments.Count > 0 Then
                Dim database = miningPlan.Database
                If database Is Nothing Then Throw New ArgumentException("NoDatabaseSource")
                Dim changed = Aggregate assignment In miningPlan.Assignments
                              Where database.Rows.ContainsKey(assignment.Key) Into Count()
                ' Declining exits before AddResult, so nothing from this run is added to the
                ' project.
                If Not _confirmMiningDatabase.Invoke(
                    T("MiningDatabaseConfirm", database.Context.DatabaseInfo.NombreTablaBlks,
                      miningDestination, changed, miningPlan.Assignments.Count - changed)) Then Exit Sub
                Dim currentWeight = EconomicBlockOperations.WeightField(miningPlan.Metadata)
                snapshotWriteResult = Await Task.Run(Function()
                                                         Return _miningDatabase.SaveMining(
                                                             database, miningPlan.Assignments, miningDestination,
                                                             group.ColorFieldName, currentWeight.Name,
                                                             cancellation.Token, progress)
                                                     End Function)
                ' The saved rows are applied to the plan before AddResult receives that plan.
                miningPlan.ApplySavedRows(snapshotWriteResult)
            End If
            ' AddResult returns the index of the new group, which drives the refresh callback and
            ' the finished message.
            Dim nodeIndex = EconomicBlockOperations.AddResult(
                _project, group, result, T("NodeName", group.Name, cutoff),
                T("Title"), miningResult, miningPlan)
            _refresh.Invoke(nodeIndex)
            _status.Text = _project.Bloques.Groups(nodeIndex).Name &
                Environment.NewLine &
                T("Finished", result.Blocks.Count, result.InitialOre, result.AddedWaste, result.Cycles,
                  result.Volume, result.Tonnes, result.MeanGrade, group.ColorFieldName)
            _status.Text &= Environment.NewLine & T("MinimumResult", minimumX, minimumY, minimumZ,
                  result.CreatedWaste.Count, result.ExcludedOre)
            If result.MissingWasteReference Then _status.Text &= Environment.NewLine & T("NoWasteReference")
            If miningResult IsNot Nothing Then
                ' The report keeps the options and the result together with the database counts;
                ' Inserted and Updated become 0 when nothing was saved.
                _lastMiningReport = New EconomicMiningReport With {
                    .SourceName = group.Name,
                    .GradeField = group.ColorFieldName, .Cutoff = cutoff,
                    .Options = mining, .Result = miningResult,
                    .DestinationField = miningDestination,
                    .DatabaseSaved = snapshotWriteResult IsNot Nothing,
                    .DatabaseInserted = If(snapshotWriteResult?.Inserted, 0),
                    .DatabaseUpdated = If(snapshotWriteResult?.Updated, 0)
                }
                _miningReportButton.IsEnabled = True
                _status.Text &= Environment.NewLine & T("MiningFinished",
                    miningResult.Boxes.Count, miningResult.CoveredGroupedBlocks,
                    miningResult.GroupedBlocks, miningResult.Total.Tonnes, miningResult.Total.Grade)
                If miningResult.SearchLimited Then
                    _status.Text &= Environment.NewLine & T("MiningSearchLimited")
                End If
                If mining.OptimizeFinalSizes Then
                    _status.Text &= Environment.NewLine & T("MiningOptimized", miningResult.OptimizationSteps)
                End If
                If snapshotWriteResult IsNot Nothing Then
                    _status.Text &= Environment.NewLine & T("MiningDatabaseSaved",
                        snapshotWriteResult.Updated, snapshotWriteResult.Inserted, snapshotWriteResult.AlreadyEqual)
                End If
            End If
            ' A failure to persist only adds a note; the run still counts as successful.
            Try
                SaveMiningState()
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                _status.Text &= Environment.NewLine & T("MiningSaveFailed")
            End Try
            If miningResult IsNot Nothing Then
                ShowMiningReport()
            End If
            ' Copying the status text is best effort: a COMException raised when the clipboard
            ' cannot be opened is ignored.
            Try
                Clipboard.SetText(_status.Text)
            Catch ex As COMException
            End Try
            completedSuccessfully = True
        Catch ex As OperationCanceledException
            ' Every failure path below reads the exception's "MiningFieldCreated" data entry, if
            ' present, to report a database column that remains after the interruption.
            canceled = True
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "Canceled")
            If ex.Data.Contains("MiningFieldCreated") Then
                _status.Text &= Environment.NewLine & T("MiningDatabaseColumnRemains", ex.Data("MiningFieldCreated"))
            End If
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ' ArgumentException messages raised in this dialog are localization keys, e.g.
            ' "InvalidSource" or "NoDatabaseSource".
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", ex.Message)
            If ex.Data.Contains("MiningFieldCreated") Then
                _status.Text &= Environment.NewLine & T("MiningDatabaseColumnRemains", ex.Data("MiningFieldCreated"))
            End If
        Catch ex As BlockDatabaseDeleteException
            ' This path replaces the status text with the unknown database state message and
            ' leaves the progress bar as it is.
            _status.Text = T("MiningDatabaseUnknown")
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "EconomicBlocks", "Failed", ex.Message)
            If ex.Data.Contains("MiningFieldCreated") Then
                _status.Text &= Environment.NewLine & T("MiningDatabaseColumnRemains", ex.Data("MiningFieldCreated"))
            End If
        Finally
            ' _cancellation is cleared before RefreshSources and the deferred Close, so the busy
            ' checks in those paths see the dialog as idle.
            _cancellation = Nothing
            cancellation.Dispose()
            _progress.IsIndeterminate = False
            If _active AndAlso Not _project.IsDisposed Then
                Me.RefreshSources(selected.Index)
            End If
            ' Inputs return to the _active state, so a deactivated dialog stays locked until it
            ' closes.
            For Each input As Control In {_source, _cutoff, _waste, _minimumX, _minimumY, _minimumZ, _createWaste}
                input.IsEnabled = _active
            Next
            _miningPanel.IsEnabled = _active
            _generateMining.IsEnabled = _active
            Localize(_close, ContentProperty, "EconomicBlocks", "Close")
            _backgroundCalculation.Complete(completedSuccessfully, canceled)
            ' The deferred close requested during the run happens here, and the Closing handler no
            ' longer refuses it.
            If _closingRequested Then Close()
        End Try
    End Sub

    ''' <summary>
    ''' A source list entry: Index is the position in the project's group list and Name is the
    ''' display label with the block count.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
    End Class
End Class
