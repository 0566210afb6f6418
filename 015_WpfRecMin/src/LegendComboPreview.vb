Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Xml

''' <summary>
''' Attaches a live preview tooltip to a Legend name picker. Opens a hover
''' popup as soon as the cursor enters a dropdown item, and shows the preview
''' of the current selection as soon as the user opens the dropdown.
''' <br/>
''' The ScrollViewer that wraps the rows limits the height of the popup,
''' regardless of how long the Legend is.
''' </summary>
Public NotInheritable Class LegendComboPreview

    Private ReadOnly _picker As ComboBox
    Private ReadOnly _owner As FrameworkElement
    Private ReadOnly _previews As Dictionary(Of String, LegendOptionVM)
    ''' <summary>
    ''' StaysOpen is True, so the popup never closes on an outside click; every close goes through
    ''' Hide. Focusable False keeps keyboard focus in the dropdown.
    ''' </summary>
    Private ReadOnly _popup As New Popup With {
        .Placement = PlacementMode.Right,
        .HorizontalOffset = 8,
        .AllowsTransparency = True,
        .StaysOpen = True,
        .Focusable = False
    }
    Private _displayed As LegendOptionVM
    ''' <summary>
    ''' The preview currently shown in the popup, or Nothing.
    ''' </summary>
    Public ReadOnly Property DisplayedPreview As LegendOptionVM
        Get
            Return _displayed
        End Get
    End Property

    ''' <summary>
    ''' Whether the hover popup is currently open.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _popup.IsOpen
        End Get
    End Property

    Private ReadOnly _reload As Func(Of IEnumerable(Of LegendOptionVM))
    ''' <summary>
    ''' Fingerprint of AppDraw.xml the option list and previews were built
    ''' from. A changed fingerprint means the library was saved, created or
    ''' deleted since, and the content has to be rebuilt.
    ''' </summary>
    Private _fingerprint As String

    ''' <summary>
    ''' If the library file changed, closes the popup and rebuilds the options
    ''' and previews, keeping the current selection.
    ''' </summary>
    Private Sub RefreshLibrary()
        If _reload Is Nothing Then Return ' Only the library pages feed the reload mode

        Dim fingerprint = LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath)
        If fingerprint = _fingerprint Then Return ' File unchanged

        Dim options = _reload().Where(Function(p) p IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.Name)).ToArray
        ' Read before ItemsSource is replaced, because replacing it changes the selection.
        Dim selected = TryCast(_picker.SelectedItem, String)
        ' Hide before the previews are rebuilt, so _displayed cannot hold an old instance that
        ' Show compares by reference.
        Hide()
        ' Clear keeps the case-insensitive comparer from the constructor.
        _previews.Clear()
        For Each preview In options
            If Not _previews.ContainsKey(preview.Name) Then _previews(preview.Name) = preview
        Next

        ' The blank entry stays first, and Distinct keeps the first of names that differ only by
        ' case, matching the dictionary keys.
        _picker.ItemsSource = {""}.Concat(options.Select(Function(p) p.Name)).Distinct(StringComparer.OrdinalIgnoreCase).ToArray
        _picker.SelectedItem = selected
        ' Stored last, so if _reload throws, the next opening tries again.
        _fingerprint = fingerprint
    End Sub

    Private Sub Hide()
        _popup.IsOpen = False
        _displayed = Nothing
    End Sub

    ''' <summary>
    ''' Shows the preview of the current selection, next to the selected item
    ''' or else next to the ComboBox.
    ''' </summary>
    Private Sub ShowSelected()
        ' SelectionChanged also fires while the dropdown is closed, for example from the keyboard.
        If Not _picker.IsDropDownOpen OrElse Not _picker.IsLoaded Then
            Hide()
            Return
        End If

        ' The blank entry has no preview.
        If TryCast(_picker.SelectedItem, String) Is Nothing OrElse String.IsNullOrWhiteSpace(CType(_picker.SelectedItem, String)) Then
            Hide()
            Return
        End If

        ' Place the popup next to the selected item
        Dim itemPreview = TryCast(_picker.ItemContainerGenerator.ContainerFromItem(_picker.SelectedItem), ComboBoxItem)

        ' ContainerFromItem gives Nothing while the item's container isn't generated, so the popup
        ' falls back to the ComboBox.
        Show(TryCast(_picker.SelectedItem, String), If(CType(itemPreview, UIElement), _picker))
    End Sub

    ''' <summary>
    ''' Attaches the preview handling to the picker.
    ''' </summary>
    ''' <param name="picker">The Legend name picker.</param>
    ''' <param name="owner">Any visually connected element, used for resources.</param>
    ''' <param name="previews">The options to offer, keyed by NAME.</param>
    ''' <param name="reload">
    ''' Optional. Returns the current, up-to-date option list. When given, the
    ''' library file is checked each time the dropdown opens: a new, saved or
    ''' deleted library rebuilds the content, keeping the selection.
    ''' </param>
    Public Sub New(picker As ComboBox, owner As FrameworkElement, previews As IEnumerable(Of LegendOptionVM), Optional reload As Func(Of IEnumerable(Of LegendOptionVM)) = Nothing)
        _picker = picker
        _owner = owner
        _reload = reload
        ' The given previews are taken to match the file as it is now. Only a later change
        ' triggers a reload.
        _fingerprint = LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath)
        ' Null or blank names are dropped, and of names that differ only by case the first is
        ' kept.
        _previews = previews.Where(Function(p) p IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.Name)).
                             GroupBy(Function(p) p.Name, StringComparer.OrdinalIgnoreCase).
                             ToDictionary(Function(g) g.Key, Function(g) g.First, StringComparer.OrdinalIgnoreCase)

        AddHandler picker.DropDownOpened, AddressOf PickerOpened
        AddHandler picker.SelectionChanged, Sub() ShowSelected()
        AddHandler picker.DropDownClosed, Sub() Hide()
        AddHandler picker.Unloaded, Sub() Hide()
        AddHandler picker.PreviewMouseMove, AddressOf Hover
    End Sub

    Private Sub Hover(sender As Object, e As MouseEventArgs)
        ' PreviewMouseMove also fires over the closed ComboBox.
        If Not _picker.IsDropDownOpen Then Return
        Dim itemElement = TryCast(e.OriginalSource, DependencyObject)
        If itemElement Is Nothing Then Return

        ' If hovering on an item, open a popup and show its preview
        Dim itemPreview = TryCast(ItemsControl.ContainerFromElement(_picker, itemElement), ComboBoxItem)
        ' Over the scrollbar or the border there is no item, and the current popup stays as it is.
        If itemPreview Is Nothing Then Return

        Show(TryCast(itemPreview.Content, String), itemPreview)
    End Sub

#Region "Display"

    Private Sub Show(name As String, target As UIElement)
        Dim preview As LegendOptionVM = Nothing
        ' An unknown name or a row-less Legend closes any previous popup rather than leaving a
        ' stale one.
        If String.IsNullOrWhiteSpace(name) OrElse Not _previews.TryGetValue(name, preview) OrElse Not preview.HasPreview Then
            Hide()
            Return
        End If

        ' Mouse moves within the same item would otherwise rebuild the panel each time.
        If _popup.IsOpen AndAlso ReferenceEquals(_displayed, preview) AndAlso ReferenceEquals(_popup.PlacementTarget, target) Then Return

        ' The panel going into the popup has to be freshly built every time,
        ' Reusing will throw with: can't be used as the content of a
        ' second visual object

        Dim foreground = TryCast(_owner.TryFindResource("AppForegroundBrush"), Brush)
        Dim plainBackground = TryCast(_owner.TryFindResource("ParameterInputBrush"), Brush)
        ' Fallback when the input brush is missing. White is used if neither brush exists.
        If plainBackground Is Nothing Then plainBackground = TryCast(_owner.TryFindResource("AppBackgroundBrush"), Brush)

        Dim panel As New StackPanel
        panel.Children.Add(New TextBlock With {.Text = preview.Name,
                                               .FontSize = 14,
                                               .FontWeight = FontWeights.SemiBold,
                                               .Foreground = If(foreground, Brushes.Black),
                                               .Margin = New Thickness(0, 0, 0, 8),
                                               .TextWrapping = TextWrapping.Wrap})

        Dim rows As New StackPanel
        For Each row In preview.Rows
            Dim rowGrid As New Grid With {.MinHeight = 22}
            ' 28 is the 22 wide chip plus a 6 gap before the text.
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(28)})
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition)

            ' Color chip
            rowGrid.Children.Add(New Border With {.Width = 22,
                                                  .Height = 14,
                                                  .Background = row.Color,
                                                  .BorderBrush = Brushes.Gray,
                                                  .BorderThickness = New Thickness(1.0 / 2),
                                                  .VerticalAlignment = VerticalAlignment.Center})


            Dim rowText = New TextBlock With {.Text = row.Text,
                                              .Foreground = If(foreground, Brushes.Black),
                                              .VerticalAlignment = VerticalAlignment.Center,
                                              .TextWrapping = TextWrapping.Wrap}
            Grid.SetColumn(rowText, 1)
            rowGrid.Children.Add(rowText)
            rows.Children.Add(rowGrid)
        Next
        ' With horizontal scrolling disabled, the rows wrap to the border's width instead of
        ' growing.
        panel.Children.Add(New ScrollViewer With {.Content = rows,
                                                  .MaxHeight = 320,
                                                  .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                                                  .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                                                  .Focusable = False})

        ' MaxWidth 330 is the width the title and row text wrap at. AllowsTransparency lets the
        ' rounded corners show.
        _popup.Child = New Border With {.Child = panel,
                                        .MinWidth = 220,
                                        .MaxWidth = 330,
                                        .Padding = New Thickness(10),
                                        .Background = If(plainBackground, Brushes.White),
                                        .BorderBrush = If(TryCast(_owner.TryFindResource("ParameterBorderBrush"), Brush), Brushes.Gray),
                                        .BorderThickness = New Thickness(1),
                                        .CornerRadius = New CornerRadius(5)}

        ' Target and _displayed are set before IsOpen, so the popup opens in the right place.
        _popup.PlacementTarget = target
        _displayed = preview
        _popup.IsOpen = True
    End Sub

#End Region
    Private Sub PickerOpened(sender As Object, e As EventArgs)
        ' Rebuild the content if the library was changed, and afterwards show
        ' the preview of the selected item.
        RefreshLibrary()
        ' Input priority is below Loaded and Render, so the item containers exist, also after a
        ' reload, before ShowSelected looks for the selected one.
        _picker.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(AddressOf ShowSelected))
    End Sub

End Class
