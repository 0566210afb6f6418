' Lets the user pick a block database (a configured server connection, a server deposit or a
' browsed Access file), read its calculations and variants, build an optional SQL filter, set
' drawing options, and import the chosen result as a CapaGroup exposed through LoadedGroup.
' Changing the source or database text clears the calculations. Reading them fills the calculation
' and variant lists, and a variant change reloads the SQL field list. All long reads go through
' MelviLor.CapaImportService with one shared cancellation source that is cancelled when the window
' closes. The _busy flag and SetBusy keep the controls locked while a read runs.
Imports RMFreeCore.Models
Imports GarmeRen
Imports RMFreeForms
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class CapaDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Field choices come from ReadSqlFieldsAsync. An empty list keeps the whole SQL editor
    ''' disabled through UpdateSqlControls.
    ''' </summary>
    Private ReadOnly _sqlField As New ComboBox() With {.DisplayMemberPath = "Name", .MinWidth = 130}
    Private ReadOnly _sqlOperation As New ComboBox() With {.Width = 105, .Margin = New Thickness(6, 0, 6, 0)}
    Private ReadOnly _sqlValue As New TextBox() With {.MinWidth = 90}
    Private ReadOnly _sqlAdd As New Button()
    Private ReadOnly _sqlClear As New Button()
    ''' <summary>
    ''' Filter text passed verbatim as the WhereClause on import. BuildModernWorkspace later
    ''' overrides its height limits, wrapping and horizontal scrolling.
    ''' </summary>
    Private ReadOnly _sql As New TextBox() With {.AcceptsReturn = True, .MinHeight = 85, .MaxHeight = 170,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}
    Private ReadOnly _source As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _database As New TextBox()
    Private ReadOnly _calculations As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _variant As New ComboBox() With {.DisplayMemberPath = "Name"}
    Private ReadOnly _drawSize As New TextBox() With {.Text = "95", .Width = 85, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _exterior As New CheckBox()
    Private ReadOnly _smooth As New CheckBox() With {.IsChecked = True}
    Private ReadOnly _fixedSides As New CheckBox()
    Private ReadOnly _sideColour As New Button() With {.MinHeight = 28, .Padding = New Thickness(10, 4, 10, 4),
        .HorizontalAlignment = HorizontalAlignment.Left}
    ''' <summary>
    ''' Side colour kept as a System.Drawing ARGB integer because both the colour picker and
    ''' CapaGroup.SideColorArgb use that form. It starts as gray.
    ''' </summary>
    Private _sideArgb As Integer = System.Drawing.Color.Gray.ToArgb()
    Private ReadOnly _details As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 0)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 0)}
    Private ReadOnly _browse As New Button()
    Private ReadOnly _read As New Button()
    Private ReadOnly _open As New Button()
    ''' <summary>
    ''' Shared by every asynchronous read and cancelled by the Closed handler. After that, handlers
    ''' stop touching the UI and no longer clear the busy state.
    ''' </summary>
    Private ReadOnly _cancel As New CancellationTokenSource()
    ''' <summary>
    ''' True while a read is running. The handlers check it to refuse re-entry, and the enable rules
    ''' in UpdateSqlControls and UpdateDisplayControls check it to lock inputs.
    ''' </summary>
    Private _busy As Boolean
    Public Property LoadedGroup As CapaGroup

    ''' <summary>
    ''' Builds a three-column row of field, operation and value (star widths 3 : auto : 2), add and
    ''' clear buttons, the SQL box and a hint, then wires the handlers. The operation list is filled
    ''' here, so this must run before UpdateSqlControls reads its selection.
    ''' </summary>
    Private Sub AddSqlEditor(panel As StackPanel)
        Dim builder As New StackPanel()
        Dim rules As New Grid() With {.Margin = New Thickness(0, 0, 0, 6)}
        rules.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(3, GridUnitType.Star)})
        rules.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        rules.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(2, GridUnitType.Star)})
        Dim controls As Control() = {_sqlField, _sqlOperation, _sqlValue}
        Dim keys As String() = {"SqlField", "SqlOperation", "SqlValue"}
        For index = 0 To 2
            Dim column As New StackPanel()
            column.Children.Add(New TextBlock() With {.Text = T(keys(index)), .FontWeight = FontWeights.SemiBold,
                                                     .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 6)})
            controls(index).MinHeight = 34
            controls(index).Height = 44
            controls(index).VerticalContentAlignment = VerticalAlignment.Center
            column.Children.Add(controls(index))
            Grid.SetColumn(column, index)
            rules.Children.Add(column)
        Next
        builder.Children.Add(rules)
        Dim actions As New StackPanel() With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 6)}
        _sqlAdd.Content = T("SqlAdd")
        _sqlClear.Content = T("SqlClear")
        For Each actionButton In {_sqlAdd, _sqlClear}
            actionButton.Padding = New Thickness(8, 4, 8, 4)
            actionButton.Margin = New Thickness(0, 0, 6, 0)
            actions.Children.Add(actionButton)
        Next
        builder.Children.Add(actions)
        builder.Children.Add(_sql)
        builder.Children.Add(New TextBlock() With {.Text = T("SqlHint"), .TextWrapping = TextWrapping.Wrap,
                                                  .Margin = New Thickness(0, 4, 0, 0)})
        panel.Children.Add(builder)
        _sqlOperation.ItemsSource = RMFreeCore.Data.Capas.CapaSelection.Operations
        _sqlOperation.SelectedIndex = 0
        AddHandler _sqlField.SelectionChanged, Sub(s, e) UpdateSqlControls()
        AddHandler _sqlOperation.SelectionChanged, Sub(s, e) UpdateSqlControls()
        AddHandler _sqlAdd.Click, Sub(s, e) AddSqlCondition()
        AddHandler _sqlClear.Click, Sub(s, e) _sql.Clear()
        UpdateSqlControls()
    End Sub

    Private Sub ClearSqlFields()
        _sqlField.ItemsSource = Nothing
        _sql.Clear()
        _sqlValue.Clear()
        UpdateSqlControls()
    End Sub

    ''' <summary>
    ''' The whole editor is usable only when not busy and at least one field has been loaded. The
    ''' value box is further disabled for any operation whose text starts with "IS ", and Add also
    ''' needs a selected field.
    ''' </summary>
    Private Sub UpdateSqlControls()
        Dim enabled = Not _busy AndAlso _sqlField.Items.Count > 0
        _sqlField.IsEnabled = enabled
        _sqlOperation.IsEnabled = enabled
        _sqlValue.IsEnabled = enabled AndAlso
            Not If(CStr(_sqlOperation.SelectedItem), "").StartsWith("IS ")
        _sqlAdd.IsEnabled = enabled AndAlso _sqlField.SelectedItem IsNot Nothing
        _sql.IsEnabled = enabled
        _sqlClear.IsEnabled = enabled
    End Sub

    ''' <summary>
    ''' Returns Nothing unless both a calculation and a variant are selected. SelectedSource can
    ''' still throw InvalidOperationException when no source is chosen or the server database name
    ''' is blank.
    ''' </summary>
    Private Function SelectedContext() As CapaDataSourceContext
        Dim calculation = TryCast(_calculations.SelectedItem, CapaCalculation)
        Dim [variant] = TryCast(_variant.SelectedItem, VariantChoice)
        If calculation Is Nothing OrElse [variant] Is Nothing Then Return Nothing
        Return New CapaDataSourceContext() With {.DatabaseInfo = SelectedSource(),
            .CalculationId = calculation.Id, .CalculationName = calculation.Name, .[Variant] = [variant].Value}
    End Function

    ''' <summary>
    ''' Asks CapaSelection.Condition to format one condition for the selected field, operation,
    ''' value and database type, and appends it on a new line unless the box is empty or whitespace.
    ''' An ArgumentException from the value is reported in the status text and nothing is appended.
    ''' </summary>
    Private Sub AddSqlCondition()
        Dim field = TryCast(_sqlField.SelectedItem, RMFreeCore.Data.Capas.CapaSelectionField)
        If field Is Nothing Then Return
        Try
            Dim condition = RMFreeCore.Data.Capas.CapaSelection.Condition(field,
                CStr(_sqlOperation.SelectedItem), _sqlValue.Text, SelectedSource().TipoDb, Nothing)
            If Not String.IsNullOrWhiteSpace(_sql.Text) Then _sql.AppendText(Environment.NewLine)
            _sql.AppendText(condition)
            _sql.ScrollToEnd()
            _status.Text = ""
        Catch ex As ArgumentException
            _status.Text = T("SqlInvalidValue", field.Name)
        End Try
    End Sub

    ''' <summary>Gets the RecMin deposit selected by this dialog, or Nothing when the source is independent or the connection is edited.</summary>
    Public ReadOnly Property SelectedDeposit As DepositInfo
        Get
            ' Only deposit entries carry a Deposit. Connections and browsed Access files yield
            ' Nothing here.
            Dim chosen = TryCast(_source.SelectedItem, SourceChoice)?.Deposit
            ' If the database text, once trimmed and compared ordinally, differs from the
            ' deposit's BdGeodata, the user has retargeted the connection, so the deposit no
            ' longer describes the selection.
            If chosen Is Nothing OrElse
                    Not String.Equals(chosen.BdGeodata, _database.Text.Trim(), StringComparison.Ordinal) Then
                Return Nothing
            End If
            Return chosen
        End Get
    End Property

    ''' <summary>
    ''' Looks up a localized string in the "Capas" section, formatting it with the given arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("Capas", key, args)
    End Function


    ''' <summary>Initializes a new instance of the CapaDialog class and lists the configured server connections and server deposits as sources.</summary>
    ''' <remarks>Errors while reading the configured connections and deposits are shown in the status text, so
    ''' construction does not throw for them.</remarks>
    Public Sub New(Optional defaultDeposit As RecMinDepositReference = Nothing)
        ' The layout must exist before the handlers below and the colour and enable updates run,
        ' because they place and configure the controls the layout adds.
        BuildModernWorkspace()
        AddHandler _exterior.Checked, Sub(s, e) UpdateDisplayControls()
        AddHandler _exterior.Unchecked, Sub(s, e) UpdateDisplayControls()
        AddHandler _fixedSides.Checked, Sub(s, e) UpdateDisplayControls()
        AddHandler _fixedSides.Unchecked, Sub(s, e) UpdateDisplayControls()
        AddHandler _sideColour.Click, Sub(s, e)
                                          Using dialog As New GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(_sideArgb)}
                                              If GeometryColorPicker.Show(dialog, Me) = Forms.DialogResult.OK Then
                                                  _sideArgb = dialog.Color.ToArgb()
                                                  UpdateSideColour()
                                              End If
                                          End Using
                                      End Sub
        UpdateSideColour()
        UpdateDisplayControls()
        AddHandler _browse.Click, AddressOf BrowseAccess
        AddHandler _read.Click, AddressOf ReadCalculations
        AddHandler _open.Click, AddressOf LoadSelected
        ' Fills the database box with the full Access file path (read-only) or the server geodata
        ' database name (editable). Setting the text also raises TextChanged, which clears the
        ' calculations again.
        AddHandler _source.SelectionChanged, Sub(s, e)
                                                 Dim choice = TryCast(_source.SelectedItem, SourceChoice)
                                                 _database.Text = If(choice Is Nothing, "",
                                                     If(IsAccess(choice.Info), Path.Combine(choice.Info.Directorio, choice.Info.NombreDbBlks), choice.Info.GeodataDb))
                                                 _database.IsReadOnly = choice Is Nothing OrElse IsAccess(choice.Info)
                                                 ClearCalculations()
                                             End Sub
        ' Any edit of the database name invalidates calculations read from the previous database.
        AddHandler _database.TextChanged, Sub(s, e)
                                              ClearCalculations()
                                          End Sub
        AddHandler _calculations.SelectionChanged, Sub(s, e)
                                                       Dim calculation = TryCast(_calculations.SelectedItem, CapaCalculation)
                                                       ' Builds a variant choice for each available
                                                       ' variant, labelled through VariantName, and selects
                                                       ' the first one when there is any.
                                                       _variant.ItemsSource = If(calculation Is Nothing, Nothing,
                                                           calculation.AvailableVariants.Select(Function(v) New VariantChoice() With
                                                           {.Value = v, .Name = VariantName(CType(v, CapaVariant))}).ToArray())
                                                       _variant.SelectedIndex = If(_variant.Items.Count > 0, 0, -1)
                                                       _details.Text = If(calculation Is Nothing, "",
                                                           T("CalculationInfo", calculation.SurfaceId))
                                                   End Sub
        ' During ReadCalculations _busy is true, so this handler only clears the SQL fields.
        ' ReadCalculations then loads them itself with ReadSqlFieldsAsync.
        AddHandler _variant.SelectionChanged, Async Sub(s, e)
                                                  ClearSqlFields()
                                                  If Not _busy Then Await RefreshSqlFieldsAsync()
                                              End Sub
        AddHandler Closed, Sub(s, e) _cancel.Cancel()
        Try
            For Each ConexionDB As ConnectionInfo In RMFreeCore.IO.Xml.ConnectionsXmlReader.LoadConnections(
                    RMFreeCore.Common.RecMinPaths.AppDataPath)
                Dim tipo As BlockDatabaseType
                ' Connections whose Tipo does not parse to a BlockDatabaseType, or that parse to
                ' MDB or None, are skipped. Access sources are added only through the browse
                ' button.
                If Not [Enum].TryParse(ConexionDB.Tipo, True, tipo) OrElse tipo = BlockDatabaseType.MDB OrElse
                        tipo = BlockDatabaseType.None Then Continue For
                _source.Items.Add(New SourceChoice() With {.Name = ConexionDB.Nombre & " — " & ConexionDB.Host,
                    .Info = New DbBlkInfo() With {.TipoDb = tipo, .Conexion = ConexionDB, .GeodataDb = ConexionDB.Database}})
            Next
            ' Only server deposits are listed. A deposit whose IdConnection has no matching
            ' connection is skipped.
            For Each depositReference In RMFreeCore.IO.Xml.DepositsXmlReader.LoadDeposits(
                    RMFreeCore.Common.RecMinPaths.AppDataPath).Where(Function(d) d.IsServer)
                Dim connection = RMFreeCore.IO.Xml.ConnectionsXmlReader.LoadConnectionByCodigo(RMFreeCore.Common.RecMinPaths.AppDataPath, depositReference.IdConnection)
                If connection Is Nothing Then Continue For
                _source.Items.Add(New SourceChoice() With {.Name = depositReference.Nombre & " — " & depositReference.BdGeodata,
                    .Deposit = depositReference,
                    .Info = New DbBlkInfo() With {.TipoDb = depositReference.TipoBd, .Conexion = connection,
                                                 .GeodataDb = depositReference.BdGeodata}})
            Next
            ' If no entry matches, FirstOrDefault returns Nothing and no source is left selected.
            If defaultDeposit IsNot Nothing Then _source.SelectedItem = _source.Items.Cast(Of SourceChoice)().FirstOrDefault(
                Function(s) s.Deposit IsNot Nothing AndAlso defaultDeposit.Matches(s.Deposit))
        Catch ex As Exception
            _status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds the resource key from the enum's integer value in invariant culture, for example a
    ''' variant value of 2 gives "Variant2".
    ''' </summary>
    Public Shared Function VariantName(resultKind As CapaVariant) As String
        Return T("Variant" & CInt(resultKind).ToString(CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' MDB and None both count as Access, file-based sources that are addressed by directory and
    ''' file name.
    ''' </summary>
    Private Shared Function IsAccess(info As DbBlkInfo) As Boolean
        Return info.TipoDb = BlockDatabaseType.MDB OrElse info.TipoDb = BlockDatabaseType.None
    End Function

    Private Sub AddField(panel As StackPanel, key As String, field As Control)
        panel.Children.Add(New TextBlock() With {.Text = T(key), .Margin = New Thickness(0, 8, 0, 3)})
        field.MinHeight = 28
        panel.Children.Add(field)
    End Sub

    Private Sub ClearCalculations()
        _calculations.ItemsSource = Nothing
        _variant.ItemsSource = Nothing
        _open.IsEnabled = False
        _details.Text = ""
    End Sub

    ''' <summary>
    ''' Besides the listed inputs, Open is enabled only when idle with a variant selected. This is
    ''' where Open becomes enabled again after a read.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        _busy = value
        For Each element As Control In {_source, _database, _browse, _read, _calculations, _variant}
            element.IsEnabled = Not value
        Next
        _open.IsEnabled = Not value AndAlso _variant.SelectedItem IsNot Nothing
        UpdateSqlControls()
        UpdateDisplayControls()
    End Sub

    ''' <summary>
    ''' Draw size applies only when not limited to the exterior, smoothing only when exterior-only
    ''' is checked, and the colour button only when fixed side colours are checked.
    ''' </summary>
    Private Sub UpdateDisplayControls()
        _exterior.IsEnabled = Not _busy
        _fixedSides.IsEnabled = Not _busy
        _drawSize.IsEnabled = Not _busy AndAlso Not _exterior.IsChecked
        _smooth.IsEnabled = Not _busy AndAlso _exterior.IsChecked = True
        _sideColour.IsEnabled = Not _busy AndAlso _fixedSides.IsChecked = True
    End Sub

    ''' <summary>
    ''' Converts the stored ARGB to a WPF brush and picks text contrast from HSL brightness. For the
    ''' default gray (128,128,128) the brightness is 128/255 ≈ 0.502, which is not below 0.5, so the
    ''' text is black.
    ''' </summary>
    Private Sub UpdateSideColour()
        Dim drawingColor = System.Drawing.Color.FromArgb(_sideArgb)
        _sideColour.Content = T("SideColor")
        _sideColour.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B))
        _sideColour.Foreground = If(drawingColor.GetBrightness() < 0.5, Brushes.White, Brushes.Black)
    End Sub

    ''' <summary>
    ''' Copies the drawing options into the given group and returns False, with a status message,
    ''' only for an unusable size. The size is parsed first with the current culture and then with
    ''' the invariant culture.
    ''' </summary>
    Public Function ApplyDisplayOptions(group As CapaGroup) As Boolean
        Dim size As Double
        Dim validSize = Double.TryParse(_drawSize.Text, NumberStyles.Float, CultureInfo.CurrentCulture, size) OrElse
            Double.TryParse(_drawSize.Text, NumberStyles.Float, CultureInfo.InvariantCulture, size)
        ' Valid sizes run from 1 to 100 percent and must pass IsFinite. For example, "150" fails.
        ' With exterior-only checked the size box is disabled, so a bad value falls back to 95
        ' instead of blocking the import.
        If Not validSize OrElse Not IsFinite(size) OrElse size < 1 OrElse size > 100 Then
            If _exterior.IsChecked <> True Then
                _status.Text = T("InvalidSize")
                Return False
            End If
            size = 95
        End If
        group.DrawSizePercent = size
        group.ExteriorOnly = _exterior.IsChecked = True
        group.SmoothSurfaces = _smooth.IsChecked = True
        group.UseFixedSideColor = _fixedSides.IsChecked = True
        group.SideColorArgb = _sideArgb
        _status.Text = ""
        Return True
    End Function

    ''' <summary>
    ''' Each accepted file adds a new source entry, so picking the same file twice lists it twice.
    ''' Selecting the entry fills the read-only path, and calculations are read immediately.
    ''' </summary>
    Private Sub BrowseAccess(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Filter = "Access (*.mdb;*.accdb)|*.mdb;*.accdb", .CheckFileExists = True, .Title = T("Access")}
        If Not dialog.ShowDialog(Me) Then Return
        Dim access As New SourceChoice() With {.Name = Path.GetFileName(dialog.FileName),
            .Info = New DbBlkInfo() With {.TipoDb = BlockDatabaseType.MDB,
                 .Directorio = Path.GetDirectoryName(dialog.FileName), .NombreDbBlks = Path.GetFileName(dialog.FileName)}}
        _source.Items.Add(access)
        _source.SelectedItem = access
        ReadCalculations(Me, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' The JSON round-trip produces a separate DbBlkInfo, so overriding GeodataDb with the typed
    ''' database name never alters the stored choice. Access sources keep their directory and file
    ''' name untouched.
    ''' </summary>
    Private Function SelectedSource() As DbBlkInfo
        Dim choice = TryCast(_source.SelectedItem, SourceChoice)
        If choice Is Nothing Then Throw New InvalidOperationException(T("ChooseSource"))
        Dim info = JsonSerializer.Deserialize(Of DbBlkInfo)(JsonSerializer.Serialize(choice.Info))
        If Not IsAccess(info) Then
            If String.IsNullOrWhiteSpace(_database.Text) Then Throw New InvalidOperationException(T("ChooseSource"))
            info.GeodataDb = _database.Text.Trim()
        End If
        Return info
    End Function

    ''' <summary>
    ''' Wraps the caption in a localized TextBlock so long labels wrap instead of widening the
    ''' panel.
    ''' </summary>
    Private Sub CaptionCheck(control As CheckBox, key As String)
        Dim caption As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
        ParameterWindow.Localize(caption, TextBlock.TextProperty, "Capas", key)
        control.Content = caption
        control.Margin = New Thickness(0, 6, 0, 8)
    End Sub

    Private Sub AddWorkspacePage(key As String, body As FrameworkElement)
        body.Margin = New Thickness(0, 12, 0, 0)
        Dim tab As New TabItem() With {.Content = body, .Padding = New Thickness(12, 10, 12, 10)}
        Localize(tab, HeaderedContentControl.HeaderProperty, "GeometryOpeningWorkspace", key)
        _workspaceTabs.Items.Add(tab)
    End Sub

    ''' <summary>
    ''' Window sizes are clamped to the work area minus 36. For example, on a work area 1280 wide,
    ''' Width is min(1160, 1244) = 1160 and MinWidth is 1000, while on one 1024 wide both become
    ''' 988.
    ''' </summary>
    Private Sub BuildModernWorkspace()
        UseRecMinDialogStyle()
        FontSize = 13
        Title = T("Open")
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Width = Math.Min(1160, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(820, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(1000, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(700, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        ResizeMode = ResizeMode.CanResize
        SizeToContent = Windows.SizeToContent.Manual

        Dim layout As New Grid()
        ' Source and calculation card on the left (40%), filter and display tabs on the right
        ' (60%).
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.4, GridUnitType.Star)})
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.6, GridUnitType.Star)})

        Dim source As New StackPanel()
        source.Children.Add(WorkspaceField("Capas", "Source", _source))
        source.Children.Add(WorkspaceField("Capas", "Database", _database))
        Dim sourceActions As New WrapPanel() With {.Margin = New Thickness(0, 0, 0, 14)}
        For Each action In {(_browse, "Access"), (_read, "ReadCalculations")}
            Localize(action.Item1, ContentControl.ContentProperty, "Capas", action.Item2)
            action.Item1.Margin = New Thickness(0, 0, 8, 8)
            sourceActions.Children.Add(action.Item1)
        Next
        source.Children.Add(sourceActions)
        source.Children.Add(WorkspaceField("Capas", "Calculation", _calculations))
        source.Children.Add(WorkspaceField("Capas", "Variant", _variant))
        source.Children.Add(_details)
        Dim sourceCard = WorkspaceCard("SourceCalculation", WorkspaceScroll(source), "GeometryOpeningWorkspace")
        sourceCard.Margin = New Thickness(0, 0, 14, 0)
        layout.Children.Add(sourceCard)

        Dim filter As New StackPanel()
        AddSqlEditor(filter)
        ' Overrides the compact sizes set in AddSqlEditor so that the filter tab gives the SQL box
        ' a tall, wrapping area without horizontal scrolling.
        _sql.MinHeight = 160
        _sql.MaxHeight = Double.PositiveInfinity
        _sql.Height = 210
        _sql.TextWrapping = TextWrapping.Wrap
        _sql.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        _sqlOperation.Width = 110
        AddWorkspacePage("FilterTab", WorkspaceCard("SqlTitle", WorkspaceScroll(filter), "Capas"))

        Dim display As New StackPanel()
        _drawSize.MinHeight = 34
        _drawSize.Width = 110
        display.Children.Add(WorkspaceField("Capas", "DrawSize", _drawSize))
        For Each item In {(_exterior, "ExteriorOnly"), (_smooth, "SmoothSurfaces"), (_fixedSides, "FixedSides")}
            CaptionCheck(item.Item1, item.Item2)
            display.Children.Add(item.Item1)
        Next
        _sideColour.MinHeight = 36
        _sideColour.Margin = New Thickness(0, 4, 0, 12)
        PreserveControlColors(_sideColour)
        display.Children.Add(_sideColour)
        display.Children.Add(WorkspaceCaption("EnvelopeHint", False, "Capas"))
        AddWorkspacePage("DisplayTab", WorkspaceCard("DisplayTab", WorkspaceScroll(display), "GeometryOpeningWorkspace"))
        _workspaceTabs.SetResourceReference(BackgroundProperty, "DialogCanvasBrush")
        Grid.SetColumn(_workspaceTabs, 1)
        layout.Children.Add(_workspaceTabs)

        Dim actions As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        Dim buttons As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_open, ContentControl.ContentProperty, "Capas", "Open")
        _open.IsDefault = True
        _open.IsEnabled = False
        Localize(_close, ContentControl.ContentProperty, "Capas", "Cancel")
        _close.IsCancel = True
        For Each dialogButton In {_close, _open}
            dialogButton.MinWidth = 110
            dialogButton.Margin = New Thickness(8, 0, 0, 0)
            buttons.Children.Add(dialogButton)
        Next
        ' Open starts disabled and stays so until a read finishes with a variant selected, through
        ' SetBusy.
        SetPrimaryAction(_open)
        DockPanel.SetDock(buttons, Dock.Right)
        actions.Children.Add(buttons)
        _status.Margin = New Thickness(0, 0, 14, 0)
        Dim statusScroll = WorkspaceScroll(_status)
        statusScroll.MaxHeight = 70
        actions.Children.Add(statusScroll)
        Content = WorkspaceShell("CapaIntro", layout, actions, "GeometryOpeningWorkspace")
    End Sub

    ''' <summary>
    ''' Although declared after BuildModernWorkspace, these fields are initialized with the other
    ''' field initializers before the constructor body runs, so the method can use them.
    ''' </summary>
    Private ReadOnly _workspaceTabs As New TabControl()
    Private ReadOnly _close As New Button()

    ''' <summary>
    ''' Loads the selected calculation's fields and keeps only those whose column Kind is not 0. The
    ''' first one is selected so Add is ready to use. It does nothing without both a calculation and
    ''' a variant selected.
    ''' </summary>
    Private Async Function ReadSqlFieldsAsync() As Task
        Dim context = SelectedContext()
        If context Is Nothing Then Return
        Dim fields = Await MelviLor.CapaImportService.ReadFieldsAsync(context, _cancel.Token)
        ' The dialog may have closed during the read, so its controls are left alone.
        If _cancel.IsCancellationRequested Then Return
        _sqlField.ItemsSource = fields.Where(Function(field) RMFreeCore.Data.Infrastructure.DatabaseFieldValue.Kind(field.Column) <> 0).ToArray()
        _sqlField.SelectedIndex = If(_sqlField.Items.Count > 0, 0, -1)
    End Function

    ''' <summary>Reloads the SQL fields of the selected calculation while the dialog is marked busy, and shows any error in the status text.</summary>
    Private Async Function RefreshSqlFieldsAsync() As Task
        SetBusy(True)
        Try
            ' Exit Function still runs the Finally block, so the busy state is cleared even when
            ' nothing was selected.
            If SelectedContext() Is Nothing Then Exit Function
            Await ReadSqlFieldsAsync()
            _status.Text = ""
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _cancel.IsCancellationRequested Then _status.Text = ex.Message
        Finally
            If Not _cancel.IsCancellationRequested Then SetBusy(False)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the source before locking the UI, so a missing source or blank database name only
    ''' shows its message. The calculations are then read, the first one selected and its SQL fields
    ''' loaded.
    ''' </summary>
    Private Async Sub ReadCalculations(sender As Object, e As RoutedEventArgs)
        If _busy Then Return
        Try
            Dim info As DbBlkInfo = SelectedSource()
            ClearCalculations()
            SetBusy(True)
            _status.Text = T("Reading")
            Dim calculations = Await MelviLor.CapaImportService.ReadCalculationsAsync(info, _cancel.Token)
            If _cancel.IsCancellationRequested Then Return
            _calculations.ItemsSource = calculations
            _calculations.SelectedIndex = If(calculations.Count > 0, 0, -1)
            Await ReadSqlFieldsAsync()
            ' An empty result is reported in the status text instead of as an error.
            _status.Text = If(calculations.Count = 0, T("NoCalculations"), "")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _cancel.IsCancellationRequested Then _status.Text = ex.Message
        Finally
            If Not _cancel.IsCancellationRequested Then SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the display options on a scratch group first, so an invalid size stops the import
    ''' before any database work. The SQL text then becomes the WhereClause, and the options are
    ''' copied onto the imported group.
    ''' </summary>
    Private Async Sub LoadSelected(sender As Object, e As RoutedEventArgs)
        If _busy Then Return
        Try
            Dim calculation = TryCast(_calculations.SelectedItem, CapaCalculation)
            Dim [variant] = TryCast(_variant.SelectedItem, VariantChoice)
            If calculation Is Nothing OrElse [variant] Is Nothing Then Return
            Dim group As New CapaGroup()
            If Not ApplyDisplayOptions(group) Then Return
            Dim context = SelectedContext()
            context.WhereClause = _sql.Text
            SetBusy(True)
            _status.Text = T("Reading")
            Dim imported = Await MelviLor.CapaImportService.ReadGroupAsync(context, _cancel.Token)
            If _cancel.IsCancellationRequested Then Return
            ' A filter matching no units leaves the dialog open with a message instead of
            ' returning an empty group.
            If imported.Units.Count = 0 Then
                _status.Text = T("SqlNoMatches")
                Return
            End If
            ' The group is named "calculation — variant label".
            imported.Name = calculation.Name & " — " & VariantName(CType([variant].Value, CapaVariant))
            imported.DrawSizePercent = group.DrawSizePercent
            imported.ExteriorOnly = group.ExteriorOnly
            imported.SmoothSurfaces = group.SmoothSurfaces
            imported.UseFixedSideColor = group.UseFixedSideColor
            imported.SideColorArgb = group.SideColorArgb
            LoadedGroup = imported
            ' Setting DialogResult closes the window, and the caller reads the imported group from
            ' LoadedGroup.
            DialogResult = True
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not _cancel.IsCancellationRequested Then _status.Text = ex.Message
        Finally
            If Not _cancel.IsCancellationRequested Then SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Value holds the raw variant integer, which is cast to CapaVariant for labels.
    ''' </summary>
    Private NotInheritable Class VariantChoice
        Public Property Name As String
        Public Property Value As Integer
    End Class
    ''' <summary>
    ''' Deposit is set only for entries built from server deposits and is what SelectedDeposit
    ''' returns.
    ''' </summary>
    Private NotInheritable Class SourceChoice
        Public Property Name As String
        Public Property Info As DbBlkInfo
        Public Property Deposit As DepositInfo
    End Class
End Class
