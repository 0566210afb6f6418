' WPF button whose swatch edits one stored model color. Its ARGB value comes from
' ModelColorPreferences under a key, or from a supplied fallback. Clicking opens the shared
' GeometryColorDialog, and an accepted color goes through SelectedColorArgb, which saves it,
' updates the swatch and raises ColorChanged. SetDefaultColor changes the shown color only while
' nothing is saved for the key. AddTo builds the button beside a label in a row and adds the row
' to a panel.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RMFreeCore.Localization
Imports RMFreeForms

''' <summary>3D view settings color button sharing the application's single color editor.</summary>
Public Class ModelColorButton
    Inherits Button

    Private ReadOnly _settings As ModelColorPreferences
    Private ReadOnly _key As String
    Private ReadOnly _swatch As New Border With {.Width = 18, .Height = 18,
        .BorderThickness = New Thickness(1), .BorderBrush = Media.Brushes.Gray}
    ''' <summary>
    ''' Always has a nonzero alpha byte, since every assignment passes through VisibleColor.
    ''' </summary>
    Private _argb As Integer

    Public Event ColorChanged(argb As Integer)

    Public ReadOnly Property HasSavedColor As Boolean
        Get
            Return _settings.Contains(_key)
        End Get
    End Property

    Public Property SelectedColorArgb As Integer
        Get
            Return _argb
        End Get
        Set
            ' Saving happens before the field and swatch change, so if Save throws, the button
            ' keeps its old color and no event is raised.
            Value = VisibleColor(Value) : _settings.Save(_key, Value)
            _argb = Value : UpdateSwatch() : RaiseEvent ColorChanged(Value)
        End Set
    End Property

    Public Sub New(settings As ModelColorPreferences, key As String, fallback As Integer)
        ' Read returns fallback when the key has no value; alpha is forced opaque here as in every
        ' other assignment.
        _settings = settings : _key = key : _argb = VisibleColor(settings.Read(key, fallback))
        Width = 22 : Height = 22 : MinWidth = 0 : MinHeight = 0 : Padding = New Thickness(1)
        Margin = New Thickness(0, 0, 4, 0) : HorizontalContentAlignment = HorizontalAlignment.Center
        VerticalContentAlignment = VerticalAlignment.Center : HorizontalAlignment = HorizontalAlignment.Left
        Content = _swatch
        SetResourceReference(StyleProperty, GetType(Button))
        ToolTip = LocalizationService.T("ModelAppearance", "ChooseColor")
        ' The automation name reuses the localized tooltip text.
        AutomationProperties.SetName(Me, CStr(ToolTip))
        UpdateSwatch()
        AddHandler Click, Sub(sender As Object, e As RoutedEventArgs)
            ' Marks the Click routed event handled so it does not bubble further to containing
            ' elements.
            e.Handled = True
            Using dialog As New GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(_argb)}
                ' Any dialog result other than OK leaves the color unchanged.
                If GeometryColorPicker.Show(dialog, Me) <> Forms.DialogResult.OK Then Return
                Try
                    SelectedColorArgb = dialog.Color.ToArgb()
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    MessageBox.Show(LocalizationService.T("ModelAppearance", "SaveFailed"), CStr(ToolTip),
                        MessageBoxButton.OK, MessageBoxImage.Warning)
                End Try
            End Using
        End Sub
    End Sub

    Public Sub SetDefaultColor(argb As Integer)
        ' Lets callers update the default without overwriting a saved choice; nothing is written
        ' to the preferences here.
        If Not HasSavedColor Then _argb = VisibleColor(argb) : UpdateSwatch() : RaiseEvent ColorChanged(_argb)
    End Sub

    Private Shared Function VisibleColor(argb As Integer) As Integer
        ' A color with alpha 0 is made fully opaque, so &H00FF0000 becomes &HFFFF0000; any nonzero
        ' alpha is kept as it is.
        Return If((argb And &HFF000000) = 0, argb Or &HFF000000, argb)
    End Function

    Private Sub UpdateSwatch()
        Dim color = System.Drawing.Color.FromArgb(_argb)
        _swatch.Background = New SolidColorBrush(Media.Color.FromArgb(color.A, color.R, color.G, color.B))
    End Sub

    Public Shared Function AddTo(panel As Panel, settings As ModelColorPreferences, fallback As Integer,
        Optional key As String = "Model") As ModelColorButton
        Dim row = New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim button = New ModelColorButton(settings, key, fallback)
        row.Children.Add(button)
        Dim label = New TextBlock With {.Text = LocalizationService.T("ModelAppearance", "ModelColor"), .VerticalAlignment = VerticalAlignment.Center}
        label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        row.Children.Add(label)
        panel.Children.Add(row)
        Return button
    End Function

End Class
