' Lets the user pick a natural texture from the catalogue and set its scale, angle and intensity,
' with a live tiled preview. The constructor builds the whole layout in code and wires every radio
' card and parameter control to refresh the preview. Cards go through SelectMaterial, which stores
' _selectedId; UpdatePreview reads that shared state. Apply validates the scale and sets Result:
' Nothing when no texture is chosen, otherwise a new definition. Catalogue images are decoded once
' and reused through the _images cache.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports MelviLor
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class NaturalTextureDialog
    Inherits ParameterWindow

    ' Controles de parametros y vista previa.
    Private ReadOnly _scale As New TextBox() With {.MinWidth = 100}
    Private ReadOnly _angle As New Slider() With {.Minimum = 0, .Maximum = 360, .TickFrequency = 15}
    ''' <summary>
    ''' Intensity is edited as a percentage and stored in Result as a 0–1 fraction.
    ''' </summary>
    Private ReadOnly _opacity As New Slider() With {.Minimum = 0, .Maximum = 100, .Value = 100}
    ''' <summary>
    ''' The 240×240 size matches the rotation center (120,120) used in UpdatePreview.
    ''' </summary>
    Private ReadOnly _preview As New Border() With {.Width = 240, .Height = 240, .BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray}
    Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _name As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _angleValue As New TextBlock()
    Private ReadOnly _opacityValue As New TextBlock()

    ' Estado de seleccion y cache de imagenes.
    Private _selectedId As String = ""
    Private ReadOnly _images As New Dictionary(Of String, BitmapSource)

    ' Resultado tipado para captura posterior del dibujo.
    Public Property Result As NaturalTextureDefinition

    ' Traduccion local del dialogo.
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("NaturalTexture", key, args)
    End Function

    ' Crea el dialogo con categorias superiores y materiales adaptados del catalogo.
    Public Sub New(initial As NaturalTextureDefinition)
        Title = T("Title")
        Width = 820
        Height = 720
        MinWidth = 740
        MinHeight = 550
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False

        ' Only an available initial definition is restored. Otherwise the scale defaults to "10"
        ' and the sliders keep their defaults.
        If NaturalTextureCatalog.IsAvailable(initial) Then
            _selectedId = initial.Id
            _scale.Text = initial.Scale.ToString(CultureInfo.CurrentCulture)
            ' Mod folds full turns, so 450 becomes 90.
            _angle.Value = initial.Angle Mod 360
            _opacity.Value = initial.Opacity * 100
        Else
            _scale.Text = "10"
        End If

        Dim shell As New DockPanel() With {.Margin = New Thickness(18)}
        Content = shell
        Dim toolbar As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        Dim ok As New Button() With {.Content = T("Apply"), .MinWidth = 100, .IsDefault = True, .Margin = New Thickness(4), .Padding = New Thickness(12, 7, 12, 7)}
        Dim cancel As New Button() With {.Content = T("Cancel"), .MinWidth = 100, .IsCancel = True, .Margin = New Thickness(4), .Padding = ok.Padding}
        toolbar.Children.Add(ok)
        toolbar.Children.Add(cancel)
        ' The toolbar is docked before the scroll viewer is added, so the scroll viewer, as the
        ' last child, fills the remaining space.
        DockPanel.SetDock(toolbar, Dock.Bottom)
        shell.Children.Add(toolbar)

        Dim main As New StackPanel()
        shell.Children.Add(New ScrollViewer() With {.Content = main, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        main.Children.Add(New TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)})

        Dim layout As New Grid()
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(260)})
        main.Children.Add(layout)

        Dim catalogue As New StackPanel() With {.Margin = New Thickness(0, 0, 14, 0)}
        layout.Children.Add(catalogue)
        ' Every radio shares one GroupName, so checking a card unchecks "None" and the others.
        Dim none As New RadioButton() With {.Content = T("None"), .GroupName = "NaturalTexture", .IsChecked = (_selectedId = ""), .Margin = New Thickness(0, 0, 0, 10)}
        AddHandler none.Checked, Sub() SelectMaterial("")
        catalogue.Children.Add(none)

        For group = 0 To 1
            catalogue.Children.Add(New TextBlock() With {.Text = T(If(group = 0, "Rocks", "Vegetation")), .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 8, 0, 8)})
            Dim wrap As New WrapPanel()
            catalogue.Children.Add(wrap)
            ' The first six catalogue ids are shown as rocks and the next four as vegetation.
            For Each id In NaturalTextureCatalog.Ids.Skip(If(group = 0, 0, 6)).Take(If(group = 0, 6, 4))
                Dim tile As New StackPanel() With {.Width = 112}
                tile.Children.Add(New Image() With {.Source = LoadImage(id), .Width = 108, .Height = 68, .Stretch = Stretch.UniformToFill})
                tile.Children.Add(New TextBlock() With {.Text = T(id), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)})
                Dim radio As New RadioButton() With {.Content = tile, .GroupName = "NaturalTexture", .IsChecked = (_selectedId = id), .Margin = New Thickness(0, 0, 8, 10), .ToolTip = T(id)}
                AddHandler radio.Checked, Sub() SelectMaterial(id)
                wrap.Children.Add(radio)
            Next
        Next

        Dim previewPanel As New StackPanel() With {.Margin = New Thickness(10, 0, 0, 0)}
        Grid.SetColumn(previewPanel, 1)
        layout.Children.Add(previewPanel)
        previewPanel.Children.Add(_preview)
        previewPanel.Children.Add(_name)
        ' The Angle and Intensity controls each get a live readout placed right after them.
        For Each item In {("Scale", DirectCast(_scale, Control)), ("Angle", DirectCast(_angle, Control)), ("Intensity", DirectCast(_opacity, Control))}
            previewPanel.Children.Add(New TextBlock() With {.Text = T(item.Item1), .Margin = New Thickness(0, 12, 0, 5)})
            previewPanel.Children.Add(item.Item2)
            If item.Item1 = "Angle" Then previewPanel.Children.Add(_angleValue)
            If item.Item1 = "Intensity" Then previewPanel.Children.Add(_opacityValue)
        Next
        previewPanel.Children.Add(New TextBlock() With {.Text = T("PreviewHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)})
        previewPanel.Children.Add(_error)

        AddHandler _scale.TextChanged, Sub() UpdatePreview()
        AddHandler _angle.ValueChanged, Sub() UpdatePreview()
        AddHandler _opacity.ValueChanged, Sub() UpdatePreview()
        AddHandler ok.Click, Sub()
                                 Dim value As Double
                                 ' Scale is checked only when a texture is selected. An invalid
                                 ' value keeps the dialog open and puts focus back on the scale
                                 ' box.
                                 If _selectedId <> "" AndAlso Not TryScale(_scale.Text, value) Then
                                     _error.Text = T("InvalidScale")
                                     _scale.Focus()
                                     Return
                                 End If
                                 Result = If(_selectedId = "", Nothing, New NaturalTextureDefinition With {.Id = _selectedId, .Scale = value, .Angle = _angle.Value, .Opacity = _opacity.Value / 100})
                                 ' Setting DialogResult closes the modal dialog with a true
                                 ' result.
                                 DialogResult = True
                             End Sub
        SetPrimaryAction(ok)
        ' Renders the preview for the initial state before the window is shown.
        UpdatePreview()
    End Sub

    ' Mantiene en cache las imagenes ligeras para no releer recursos en cada actualizacion.
    Private Function LoadImage(id As String) As BitmapSource
        If Not _images.ContainsKey(id) Then
            ' OnLoad reads the whole stream during EndInit, so the Using block can close it
            ' afterwards. Freeze makes the cached bitmap immutable.
            Using stream = NaturalTextureCatalog.OpenImage(id)
                Dim image As New BitmapImage
                image.BeginInit()
                image.CacheOption = BitmapCacheOption.OnLoad
                image.StreamSource = stream
                image.EndInit()
                image.Freeze()
                _images(id) = image
            End Using
        End If
        Return _images(id)
    End Function

    ' Actualiza el material activo desde cada tarjeta.
    Private Sub SelectMaterial(id As String)
        _selectedId = id
        UpdatePreview()
    End Sub

    ' Convierte escala usando el locale actual y rechaza valores fuera de rango.
    Public Shared Function TryScale(text As String, ByRef value As Double) As Boolean
        ' Parses with the current culture, so "1,5" is accepted where the comma is the decimal
        ' mark. The value must pass IsFinite and lie between 0.01 and 1e9 inclusive.
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso IsFinite(value) AndAlso value >= 0.01 AndAlso value <= 1000000000.0
    End Function

    ' Dibuja el relleno repetido segun la escala, angulo e intensidad actuales.
    Private Sub UpdatePreview()
        _name.Text = T(If(_selectedId = "", "None", _selectedId))
        _angleValue.Text = Math.Round(_angle.Value).ToString(CultureInfo.CurrentCulture) & "°"
        _opacityValue.Text = Math.Round(_opacity.Value).ToString(CultureInfo.CurrentCulture) & "%"
        ' With no texture selected, the parameter controls are disabled and the preview is
        ' cleared.
        Dim enabled = _selectedId <> ""
        _scale.IsEnabled = enabled
        _angle.IsEnabled = enabled
        _opacity.IsEnabled = enabled
        _error.Text = ""
        If Not enabled Then
            _preview.Background = Brushes.Transparent
            Return
        End If

        Dim scale As Double
        ' An invalid scale shows the error and leaves the previous preview background in place.
        If Not TryScale(_scale.Text, scale) Then
            _error.Text = T("InvalidScale")
            Return
        End If
        ' A scale of 10 gives 60 px tiles, four across the preview. A scale of 40 gives a single
        ' tile that fills it.
        Dim tile = scale / 40 * 240
        Dim brush As New ImageBrush(LoadImage(_selectedId)) With {
            .TileMode = TileMode.Tile,
            .ViewportUnits = BrushMappingMode.Absolute,
            .Viewport = New Rect(0, 0, tile, tile),
            .Stretch = Stretch.Fill,
            .Opacity = _opacity.Value / 100,
            .Transform = New RotateTransform(_angle.Value, 120, 120)
        }
        _preview.Background = brush
    End Sub
End Class
