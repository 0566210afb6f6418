' Collects pit optimization settings for one block group, remembers the last settings used for
' that group on disk, keeps named templates in a shared file, and starts a background pit job. The
' constructor reads templates and last settings into `_config`, builds the window, then
' `ShowConfiguration` pushes `_config` into the controls. `ReadConfiguration` does the reverse,
' and saving a template or starting the calculation both depend on it. `_config` is the one object
' the parameter grid is bound to, so it is rebound whenever it is replaced. A failed template read
' is kept in `_templateError` and blocks template saving for the life of the dialog.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports MelviLor
Imports RMFreeCore.Models
Imports GarmeRen
Public Class PitOptimizationDialog
  Inherits ParameterWindow
  ''' <summary>
  ''' Shared by every instance and computed once, the first time the type is used.
  ''' </summary>
  Private Shared ReadOnly TemplatePath As String = PitConfiguration.TemplateFile(Nothing)
  Private ReadOnly _view As DrawViewWinForms
  ''' <summary>
  ''' Position of the group in `Bloques.Groups`, used for the active block count and passed on to
  ''' `PitJob`.
  ''' </summary>
  Private ReadOnly _index As Integer
  Private ReadOnly _group As BlockGroup
  ''' <summary>
  ''' Replaced as a whole by the last-settings file and by template loads, never edited in place by
  ''' those paths.
  ''' </summary>
  Private _config As PitConfiguration
  ''' <summary>
  ''' The size and margin set here are overridden in `BuildModernInterface`.
  ''' </summary>
  Private ReadOnly _parameters As DataGrid = New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False, .Height = 220, .Margin = New Thickness(0, 4, 0, 8)}
  Private ReadOnly _prices As TextBox = New TextBox With {.Margin = New Thickness(0, 4, 0, 8), .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 42, .MaxHeight = 90, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
  ''' <summary>
  ''' The defaults 50, 10 and 6 only matter when Fill Prices is pressed; `ShowConfiguration`
  ''' overwrites them from the stored price list whenever that list parses.
  ''' </summary>
  Private ReadOnly _priceMinimum As TextBox = New TextBox With {.Text = "50", .Width = 90, .Margin = New Thickness(4), .MinHeight = 26, .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
  Private ReadOnly _priceStep As TextBox = New TextBox With {.Text = "10", .Width = 90, .Margin = New Thickness(4), .MinHeight = 26, .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
  Private ReadOnly _priceCount As TextBox = New TextBox With {.Text = "6", .Width = 65, .Margin = New Thickness(4), .MinHeight = 26, .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
  Private ReadOnly _output As ComboBox = New ComboBox With {.IsEditable = True, .Margin = New Thickness(0, 4, 0, 8)}
  Private ReadOnly _create As CheckBox = New CheckBox With {.Content = PitText.T("CreateField"), .Margin = New Thickness(0, 4, 0, 8)}
  Private ReadOnly _waste As CheckBox = New CheckBox With {.Content = PitText.T("WasteVolume"), .Margin = New Thickness(0, 3, 0, 3)}
  Private ReadOnly _ore As CheckBox = New CheckBox With {.Content = PitText.T("OreVolume"), .Margin = New Thickness(0, 3, 0, 3)}
  Private ReadOnly _workers As ComboBox = New ComboBox With {.ItemsSource = New String() {PitText.T("Automatic"), PitText.T("OneTask"), PitText.T("FourTasks")}, .Margin = New Thickness(0, 4, 0, 8)}
  Private ReadOnly _template As ComboBox = New ComboBox With {.IsEditable = True, .MinWidth = 180, .Margin = New Thickness(4)}
  Private ReadOnly _status As TextBlock = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
  Private ReadOnly _templates As Dictionary(Of String, PitConfiguration)
  ''' <summary>
  ''' Set only when the template file could not be read; `SaveTemplate` refuses while it is set,
  ''' because writing `_templates` would replace the unread file with the empty set created in its
  ''' place.
  ''' </summary>
  Private _templateError As String
  ''' <summary>
  ''' One file per project, model source and group, so reopening the dialog on the same group
  ''' restores what was last started there.
  ''' </summary>
  Private ReadOnly _lastPath As String
  ''' <summary>
  ''' Localization section for the tabs, cards and shell of this window.
  ''' </summary>
  Private Const WorkspaceSection As String = "PitWorkspace"
  Private ReadOnly _workspaceTabs As New TabControl()
  Private ReadOnly _start As Button = New Button()
  Private ReadOnly _cancel As Button = New Button()
  Private ReadOnly _loadTemplate As Button = New Button()
  Private ReadOnly _saveTemplate As Button = New Button()
  Private ReadOnly _fillPrices As Button = New Button()

  Public Sub New(view As DrawViewWinForms, index As Integer)
    _view = view
    _index = index
    _group = view.Proyecto.Bloques.Groups(index)
    Title = PitText.T("Title") & " · " & _group.Name
    Width = 820
    Height = 800
    MinWidth = 760
    MinHeight = 500
    ' An empty culture name (the invariant culture) falls back to en-US; the window language sets
    ' the culture WPF bindings use to format and parse values.
    Language = XmlLanguage.GetLanguage(If(CultureInfo.CurrentCulture.Name = "", "en-US", CultureInfo.CurrentCulture.IetfLanguageTag))
    WindowStartupLocation = WindowStartupLocation.CenterOwner
    ShowInTaskbar = False
    Dim source As String = view.Proyecto.Nombre & "|" & PitModelData.SourceKey(_group) & "|" & _group.Name
    ' Hashing the combined key gives a file name made only of hex digits, whatever characters the
    ' project or group names contain.
    Dim hash As String = ToHexString(Sha256HashData(Encoding.UTF8.GetBytes(source)))
    _lastPath = System.IO.Path.Combine(PitConfiguration.Folder, "Last", hash & ".json")
    Try
      _templates = LoadTemplates()
    Catch ex As Exception
      ' On a read failure the dialog still opens with an empty, case-insensitive template set and
      ' shows the error.
      _templates = New Dictionary(Of String, PitConfiguration)(StringComparer.OrdinalIgnoreCase)
      _templateError = PitText.T("ReadConfigurationError") & ex.Message
      _status.Text = _templateError
    End Try
    _config = New PitConfiguration()
    Dim context As BlockDataSourceContext = TryCast(_group.DataSourceContext, BlockDataSourceContext)
    ' Grade defaults to the first field flagged `IsLey`, otherwise to the group's color field.
    _config.Parameter("Grade").Field = If(_group.Fields.FirstOrDefault(Function(f As BlockFieldDef) f.IsLey)?.Name, _group.ColorFieldName)
    ' Weight prefers the data source's weight field, then the first field flagged `IsPeso`, then
    ' an empty name; Factor uses the data source's volume factor field or stays empty.
    _config.Parameter("Weight").Field = If(context?.BlockInformation?.FieldWeight, If(_group.Fields.FirstOrDefault(Function(f As BlockFieldDef) f.IsPeso)?.Name, ""))
    _config.Parameter("Factor").Field = If(context?.BlockInformation?.FieldFactorVolume, "")
    If IO.File.Exists(_lastPath) Then
      Try
        ' A readable last-settings file replaces these defaults entirely, field choices included;
        ' if reading fails, the defaults stay and the error is shown.
        _config = JsonSerializer.Deserialize(Of PitConfiguration)(IO.File.ReadAllText(_lastPath))
      Catch ex As Exception
        _status.Text = PitText.T("ReadConfigurationError") & ex.Message
      End Try
    End If
    ' A stored request to create the output field is dropped when the group already has a field of
    ' that name, compared without case, so the dialog opens with that existing field as the
    ' target.
    If _config.CreateField AndAlso _group.Fields.Any(Function(f As BlockFieldDef) String.Equals(f.Name, _config.Output, StringComparison.OrdinalIgnoreCase)) Then
      _config.CreateField = False
    End If
    ' Order matters: the controls must exist before the template names and the configuration can
    ' be put into them.
    BuildModernInterface(context)
    RefreshTemplates()
    ShowConfiguration()
  End Sub

  Private Shared Function LoadTemplates() As Dictionary(Of String, PitConfiguration)
    If IO.File.Exists(TemplatePath) Then
      ' An unreadable template file passes its error to the caller. A newly created set
      ' compares names without regard to case.
      Return JsonSerializer.Deserialize(Of Dictionary(Of String, PitConfiguration))(IO.File.ReadAllText(TemplatePath))
    End If
    Return New Dictionary(Of String, PitConfiguration)(StringComparer.OrdinalIgnoreCase)
  End Function

  Private Sub RefreshTemplates()
    ' Names are listed in sorted order; the dictionary itself keeps no order.
    _template.ItemsSource = _templates.Keys.OrderBy(Function(n As String) n).ToArray()
  End Sub

  ''' <summary>
  ''' Copies every setting in `_config` into the controls and derives the three price helper boxes
  ''' from the stored price list.
  ''' </summary>
  Private Sub ShowConfiguration()
    _parameters.ItemsSource = _config.Parameters
    _prices.Text = _config.Prices
    _output.Text = _config.Output
    _create.IsChecked = _config.CreateField
    _waste.IsChecked = _config.WastePerVolume
    _ore.IsChecked = _config.OrePerVolume
    ' Any worker count other than 0 or 1 shows as the third choice, matching the 4 that
    ' `ReadConfiguration` writes for it.
    _workers.SelectedIndex = If(_config.Workers = 0, 0, If(_config.Workers = 1, 1, 2))
    Try
      ' Example: stored prices 80, 60, 70 sort to 60, 70, 80, giving minimum 60, step 10 and count
      ' 3; a single price gives step 1. Only the first two prices set the step, so an uneven
      ' series is not reproduced.
      Dim prices = _config.PriceValues().OrderBy(Function(v As Single) v).ToArray()
      _priceMinimum.Text = prices(0).ToString("G", CultureInfo.CurrentCulture)
      _priceStep.Text = If(prices.Length > 1, prices(1) - prices(0), 1.0F).ToString("G", CultureInfo.CurrentCulture)
      _priceCount.Text = prices.Length.ToString(CultureInfo.CurrentCulture)
    Catch ex As ArgumentException
      ' A price list that cannot be parsed leaves the three boxes as they were and shows the
      ' message.
      _status.Text = ex.Message
    Catch ex As FormatException
      _status.Text = ex.Message
    End Try
  End Sub

  ''' <summary>
  ''' Replaces the whole price text with a series built from the minimum, step and count boxes.
  ''' </summary>
  Private Sub FillPrices()
    Try
      Dim minimum As Decimal, increment As Decimal, count As Integer
      ' Commas become dots before an invariant parse, so "12,5" and "12.5" both read as 12.5,
      ' while "1,000.5" becomes "1.000.5" and fails. Any failed parse becomes an
      ' `ArgumentException`, handled with the generator's own argument errors below.
      If Not Decimal.TryParse(_priceMinimum.Text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, minimum) OrElse Not Decimal.TryParse(_priceStep.Text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, increment) OrElse Not Int32.TryParse(_priceCount.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, count) Then Throw New ArgumentException(PitText.T("CheckPrices"))
      _prices.Text = PitConfiguration.GeneratePrices(minimum, increment, count)
      _status.Text = PitText.T("PricesReplaced", count)
    Catch ex As ArgumentException
      _status.Text = ex.Message
    End Try
  End Sub

  ''' <summary>
  ''' Pulls the controls back into `_config` and validates it against the group's fields; errors
  ''' propagate to `SaveTemplate` and `StartCalculation`, which show them.
  ''' </summary>
  Private Sub ReadConfiguration()
    ' A grid edit still open is committed first, cell then row; a value the converter rejects
    ' makes a commit fail, and reading stops before anything else is copied.
    If Not _parameters.CommitEdit(DataGridEditingUnit.Cell, True) OrElse Not _parameters.CommitEdit(DataGridEditingUnit.Row, True) Then Throw New ArgumentException(PitText.T("CorrectParameter"))
    _config.Prices = _prices.Text
    ' Set only after `Prices` has been assigned from the text box.
    _config.MarketPrice = _config.AutomaticMarketPrice()
    _config.Output = _output.Text.Trim()
    _config.CreateField = _create.IsChecked
    _config.WastePerVolume = _waste.IsChecked
    _config.OrePerVolume = _ore.IsChecked
    ' Index 0 stores 0, index 1 stores 1, and any other index stores 4.
    _config.Workers = If(_workers.SelectedIndex = 0, 0, If(_workers.SelectedIndex = 1, 1, 4))
    _config.Validate(_group.Fields)
  End Sub

  Private Sub SaveTemplate()
    Try
      If _templateError IsNot Nothing Then Throw New InvalidOperationException(_templateError)
      ReadConfiguration()
      Dim templateName As String = _template.Text.Trim()
      If templateName = "" Then Throw New ArgumentException(PitText.T("TemplateName"))
      ' The JSON round trip stores a separate copy, so later edits to `_config` do not change the
      ' saved template. An existing name is overwritten.
      _templates(templateName) = JsonSerializer.Deserialize(Of PitConfiguration)(JsonSerializer.Serialize(_config))
      ' The whole template set is written back each time, not just the changed entry.
      PitConfiguration.WriteAtomic(TemplatePath, _templates)
      RefreshTemplates()
      _template.Text = templateName
      _status.Text = PitText.T("TemplateSaved")
    Catch ex As Exception
      _status.Text = ex.Message
    End Try
  End Sub

  ''' <summary>
  ''' Looks up the typed name exactly as the dictionary's comparer allows; an unknown name does
  ''' nothing and shows no message.
  ''' </summary>
  Private Sub LoadTemplate()
    If _templates.ContainsKey(_template.Text) Then
      Dim weight As String = _config.Parameter("Weight").Field
      ' Loads a copy, so editing the dialog afterwards leaves the stored template unchanged.
      _config = JsonSerializer.Deserialize(Of PitConfiguration)(JsonSerializer.Serialize(_templates(_template.Text)))
      ' The current weight field is kept when the template leaves it empty; all other settings
      ' come from the template.
      If _config.Parameter("Weight").Field = "" Then _config.Parameter("Weight").Field = weight
      ShowConfiguration()
      _status.Text = PitText.T("TemplateLoaded")
    End If
  End Sub

  ''' <summary>
  ''' Shared so it can be checked before a dialog exists; throws if the project is closed, any pit
  ''' job is running, or the project is locked by a pit job or background calculation.
  ''' </summary>
  Public Shared Sub ValidateStart(project As ProyectoGeom)
    If project Is Nothing OrElse project.IsDisposed Then Throw New InvalidOperationException(PitText.T("ProjectClosed"))
    If PitJob.HasRunning() OrElse PitJob.Locks(project) OrElse BackgroundCalculation.Locks(project) Then Throw New InvalidOperationException(PitText.T("OperationPending"))
  End Sub

  Private Sub SetCaption(target As TextBlock, key As String)
    Localize(target, TextBlock.TextProperty, "PitOptimization", key)
  End Sub

  ''' <summary>
  ''' Wraps the caption in a wrapping `TextBlock` so long localized check box text breaks onto
  ''' several lines.
  ''' </summary>
  Private Sub CheckCaption(target As CheckBox, key As String)
    Dim text As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    SetCaption(text, key)
    target.Content = text
  End Sub

  Private Function PitCard(key As String, body As UIElement) As Border
    Return WorkspaceCard(key, body, WorkspaceSection)
  End Function

  ''' <summary>
  ''' The body must be a `FrameworkElement`, as the `PitCard` results passed here are, or the cast
  ''' throws.
  ''' </summary>
  Private Sub AddWorkspacePage(key As String, body As UIElement)
    Dim page As New TabItem With {.Content = body, .Padding = New Thickness(12, 10, 12, 10)}
    Localize(page, HeaderedContentControl.HeaderProperty, WorkspaceSection, key)
    CType(body, FrameworkElement).Margin = New Thickness(0, 12, 0, 0)
    _workspaceTabs.Items.Add(page)
  End Sub

  Private Sub BuildModernInterface(context As BlockDataSourceContext)
    UseRecMinDialogStyle()
    FontSize = 13
    For Each combo As ComboBox In New ComboBox() {_template, _output}
      combo.Style = CType(FindResource("DialogEditableComboBoxStyle"), Style)
    Next
    ' Sizes are capped to the work area less 36 px. Example: a 1366 by 728 work area gives Width
    ' 1280, Height 692 and MinHeight 692, since 728 − 36 is below 870 and 700.
    Width = Math.Min(1280, SystemParameters.WorkArea.Width - 36)
    Height = Math.Min(870, SystemParameters.WorkArea.Height - 36)
    MinWidth = Math.Min(1000, SystemParameters.WorkArea.Width - 36)
    MinHeight = Math.Min(700, SystemParameters.WorkArea.Height - 36)
    MaxHeight = SystemParameters.WorkArea.Height - 36
    ResizeMode = ResizeMode.CanResize
    Dim root As New DockPanel()
    Dim intro As New Grid()
    intro.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.4, GridUnitType.Star)})
    intro.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.6, GridUnitType.Star)})
    Dim summary As New StackPanel With {.Margin = New Thickness(0, 0, 18, 0)}
    summary.Children.Add(New TextBlock With {.Text = _view.Proyecto.Nombre & " · " & _group.Name, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
    ' Counts only the active blocks of this group.
    summary.Children.Add(New TextBlock With {.Text = _view.Proyecto.Bloques.GetBlocksOfGroup(_index).Count(Function(b As BlockEntity) b.Active).ToString("N0") & PitText.T("ActiveBlocks"), .Margin = New Thickness(0, 4, 0, 4)})
    ' Without a database context, the generic project-model caption is shown instead of database
    ' and table names.
    summary.Children.Add(New TextBlock With {.Text = If(context Is Nothing, PitText.T("ProjectModel"), context.DatabaseInfo.NombreDbBlks & " · " & context.DatabaseInfo.NombreTablaBlks), .TextWrapping = TextWrapping.Wrap})
    intro.Children.Add(summary)
    Dim templates As New DockPanel()
    Dim templateTitle As New TextBlock With {.FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 8)}
    SetCaption(templateTitle, "Templates")
    DockPanel.SetDock(templateTitle, Dock.Top)
    templates.Children.Add(templateTitle)
    Dim templateRow As New DockPanel()
    Dim templateButtons As New WrapPanel With {.Margin = New Thickness(8, 0, 0, 0)}
    ' Pairs each button with its localization key so both are captioned and placed in one loop.
    For Each actionItem In New (Button, String)() {(_loadTemplate, "Load"), (_saveTemplate, "SaveTemplate")}
      Localize(actionItem.Item1, ContentControl.ContentProperty, "PitOptimization", actionItem.Item2)
      actionItem.Item1.Margin = New Thickness(6, 0, 0, 0)
      templateButtons.Children.Add(actionItem.Item1)
    Next
    AddHandler _loadTemplate.Click, Sub() LoadTemplate()
    AddHandler _saveTemplate.Click, Sub() SaveTemplate()
    DockPanel.SetDock(templateButtons, Dock.Right)
    templateRow.Children.Add(templateButtons)
    _template.MinWidth = 100
    _template.Margin = New Thickness(0)
    templateRow.Children.Add(_template)
    templates.Children.Add(templateRow)
    Grid.SetColumn(templates, 1)
    intro.Children.Add(templates)
    Dim introCard = DialogCard(intro, 14)
    introCard.Margin = New Thickness(0, 0, 0, 14)
    DockPanel.SetDock(introCard, Dock.Top)
    root.Children.Add(introCard)
    Dim workspace As New Grid()
    workspace.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.62, GridUnitType.Star)})
    workspace.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.38, GridUnitType.Star)})
    Dim parametersPanel As New DockPanel()
    Dim parameterHint As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}
    SetCaption(parameterHint, "ParameterHint")
    DockPanel.SetDock(parameterHint, Dock.Top)
    parametersPanel.Children.Add(parameterHint)
    Dim options As New StackPanel With {.Margin = New Thickness(0, 12, 0, 0)}
    CheckCaption(_waste, "WasteVolume")
    CheckCaption(_ore, "OreVolume")
    options.Children.Add(_waste)
    options.Children.Add(_ore)
    DockPanel.SetDock(options, Dock.Bottom)
    parametersPanel.Children.Add(options)
    ' With no fixed height, the grid is added last to its `DockPanel`, so it fills the space left
    ' between the hint at the top and the options at the bottom.
    _parameters.Height = Double.NaN
    _parameters.Margin = New Thickness(0)
    _parameters.MinHeight = 120
    _parameters.HeadersVisibility = DataGridHeadersVisibility.Column
    _parameters.EnableRowVirtualization = True
    _parameters.EnableColumnVirtualization = True
    Dim valueTextStyle As New Style(GetType(TextBlock))
    valueTextStyle.Setters.Add(New Setter(TextBlock.TextWrappingProperty, TextWrapping.Wrap))
    valueTextStyle.Setters.Add(New Setter(ToolTipProperty, New Binding("DisplayName")))
    _parameters.Columns.Add(New DataGridTextColumn With {.Header = PitText.T("Parameter"), .Binding = New Binding("DisplayName"), .IsReadOnly = True, .ElementStyle = valueTextStyle, .MinWidth = 150, .Width = New DataGridLength(1.2, DataGridLengthUnitType.Star)})
    ' Only numeric fields are offered; the leading empty entry lets a parameter row have no field.
    Dim fields = (From f As BlockFieldDef In _group.Fields Where PitModelData.Numeric(f) Select f.Name).Prepend("").ToArray()
    ' The field choice reaches the bound row as soon as the selection changes.
    _parameters.Columns.Add(New DataGridComboBoxColumn With {.Header = PitText.T("Field"), .ItemsSource = fields, .SelectedItemBinding = New Binding("Field") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}, .MinWidth = 110, .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
    ' The constant is converted when the cell loses focus, and conversion exceptions mark the cell
    ' invalid, which is what can make the commit in `ReadConfiguration` fail.
    _parameters.Columns.Add(New DataGridTextColumn With {.Header = PitText.T("Constant"), .Binding = New Binding("Value") With {.Converter = New PitNumberConverter(), .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus, .ValidatesOnExceptions = True}, .MinWidth = 80, .Width = New DataGridLength(0.65, DataGridLengthUnitType.Star)})
    parametersPanel.Children.Add(_parameters)
    Dim parametersCard = PitCard("Economics", parametersPanel)
    parametersCard.Margin = New Thickness(0, 0, 12, 0)
    workspace.Children.Add(parametersCard)
    Dim pricesPanel As New StackPanel()
    _prices.MinHeight = 80
    _prices.MaxHeight = Double.PositiveInfinity
    _prices.Height = 105
    _prices.Margin = New Thickness(0)
    pricesPanel.Children.Add(WorkspaceField("PitOptimization", "Prices", _prices))
    Dim priceInputs As New Grid()
    priceInputs.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
    priceInputs.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
    priceInputs.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
    For Each box In New (TextBox, String)() {(_priceMinimum, "Minimum"), (_priceStep, "Step"), (_priceCount, "Count")}
      box.Item1.Width = Double.NaN
      box.Item1.MinHeight = 34
      box.Item1.Margin = New Thickness(0)
      box.Item1.Padding = New Thickness(8, 6, 8, 6)
      Dim field = WorkspaceField("PitOptimization", box.Item2, box.Item1)
      field.Margin = New Thickness(0, 0, If(box.Item2 = "Count", 0, 10), 12)
      ' The column comes from each box's position in this array: minimum, step, count.
      Grid.SetColumn(field, Array.IndexOf({ _priceMinimum, _priceStep, _priceCount }, box.Item1))
      priceInputs.Children.Add(field)
    Next
    pricesPanel.Children.Add(priceInputs)
    Localize(_fillPrices, ContentControl.ContentProperty, "PitOptimization", "FillPrices")
    pricesPanel.Children.Add(_fillPrices)
    AddHandler _fillPrices.Click, Sub() FillPrices()
    AddWorkspacePage("PricesTab", PitCard("Prices", WorkspaceScroll(pricesPanel)))
    Dim outputPanel As New StackPanel()
    outputPanel.Children.Add(WorkspaceField("PitOptimization", "Tasks", _workers))
    Dim allActive As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 14)}
    SetCaption(allActive, "AllActive")
    outputPanel.Children.Add(allActive)
    ' Same numeric fields without the empty entry; the box is editable, so a new output name can
    ' also be typed.
    _output.ItemsSource = fields.Where(Function(n As String) n <> "").ToArray()
    CheckCaption(_create, "CreateField")
    outputPanel.Children.Add(_create)
    outputPanel.Children.Add(WorkspaceField("PitOptimization", "Output", _output))
    AddWorkspacePage("OutputTab", PitCard("Output", WorkspaceScroll(outputPanel)))
    _workspaceTabs.SetResourceReference(Control.BackgroundProperty, "DialogCanvasBrush")
    Grid.SetColumn(_workspaceTabs, 1)
    workspace.Children.Add(_workspaceTabs)
    root.Children.Add(workspace)
    Dim actions As New DockPanel With {.Margin = New Thickness(0, 16, 0, 0)}
    Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
    Localize(_cancel, ContentControl.ContentProperty, "PitOptimization", "Cancel")
    Localize(_start, ContentControl.ContentProperty, "PitOptimization", "Start")
    For Each actionButton In New Button() {_cancel, _start}
      actionButton.MinWidth = 110
      actionButton.Margin = New Thickness(8, 0, 0, 0)
      buttons.Children.Add(actionButton)
    Next
    ' Cancel closes without saving anything to disk.
    AddHandler _cancel.Click, Sub(sender As Object, e As RoutedEventArgs) Close()
    AddHandler _start.Click, AddressOf StartCalculation
    SetPrimaryAction(_start)
    DockPanel.SetDock(buttons, Dock.Right)
    actions.Children.Add(buttons)
    _status.Margin = New Thickness(0, 0, 14, 0)
    ' Status messages scroll once they exceed 70 px of height.
    Dim statusScroll = WorkspaceScroll(_status)
    statusScroll.MaxHeight = 70
    actions.Children.Add(statusScroll)
    Content = WorkspaceShell("Intro", root, actions, WorkspaceSection)
  End Sub

  ''' <summary>
  ''' The order matters: check that the project is free, read and validate the controls, save them
  ''' as the last settings, give the job to the view, close, then run. The last settings are saved
  ''' before the run starts, so they are restored next time even if the run fails.
  ''' </summary>
  Private Async Sub StartCalculation(sender As Object, e As RoutedEventArgs)
    Try
      ValidateStart(_view.Proyecto)
      ReadConfiguration()
      PitConfiguration.WriteAtomic(_lastPath, _config)
      Dim job As New PitJob(_view.Proyecto, _group, _index, _config, Nothing, Nothing)
      _view.SetPitJob(job)
      Close()
      ' Errors raised while the job runs arrive after the window has closed, so they go to a
      ' message box instead of the status line.
      Await job.RunAsync()
    Catch ex As Exception
      If IsVisible Then
        _status.Text = ex.Message
      Else
        MessageBox.Show(Owner, ex.Message, Title)
      End If
    End Try
  End Sub
End Class
