' Shows one row per axis (East, North, Elevation), each with a spacing box and a Fixed check box,
' seeded from the GridSettings passed in. The constructor builds the layout and wires each check
' box to its own box. Accept runs TryAccept, which rebuilds the settings from the controls and
' publishes them through Result only when every fixed value parses. The shared TryParseSpacing
' does the number check.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports MelviLor
Imports RMFreeCore.Localization

''' <summary>
''' Diálogo modal para editar el espaciado de la grilla en cada eje.
''' Retorna <see langword="true"/> solo al aceptar y valida que los valores fijos sean números positivos.
''' </summary>
Public Class GridSpacingDialog
    Inherits ParameterWindow
    ''' <summary>
    ''' Indexed 0 to 2 in the same X, Y, Z order as the axes array, so table row i, _values(i) and
    ''' _fixed(i) all refer to the same axis.
    ''' </summary>
    Private ReadOnly _values() As TextBox = {New TextBox(), New TextBox(), New TextBox()}
    Private ReadOnly _fixed() As CheckBox = {New CheckBox(), New CheckBox(), New CheckBox()}
    Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _settings As GridSettings
    ''' <summary>
    ''' Stays Nothing until TryAccept succeeds, so callers should read it only after the dialog
    ''' returns true.
    ''' </summary>
    Public Property Result As GridSettings

    Public Shared Function T(key As String) As String
        Return LocalizationService.T("GridSpacing", key)
    End Function

    Public Sub New(settings As GridSettings)
        ' A null argument is replaced by a new GridSettings before going through ViewState.Clonar,
        ' and the dialog works from the resulting Grid.
        Me._settings = (New ViewState() With {
            .Grid = If(settings, New GridSettings())
        }).Clonar().Grid

        Title = T("Title")
        Width = 470
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim stack As New StackPanel With {
            .Margin = New Thickness(18)
        }
        Content = stack
        stack.Children.Add(New TextBlock With {
            .Text = T("Hint"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 12)
        })

        Dim table As New Grid()
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(95)})
        table.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        Dim axes As AxisGridSettings() = {Me._settings.X, Me._settings.Y, Me._settings.Z}
        Dim keys As String() = {"East", "North", "Elevation"}
        For i As Integer = 0 To 2
            table.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Dim text As New TextBlock() With {
                .Text = T(keys(i)),
                .VerticalAlignment = VerticalAlignment.Center,
                .Margin = New Thickness(0, 5, 10, 5)
            }
            Grid.SetRow(text, i)
            table.Children.Add(text)

            Dim value As TextBox = Me._values(i)
            Dim [fixed] As CheckBox = Me._fixed(i)
            ' A stored step that is not finite or not positive, such as 0 or -3, is shown as 25.
            ' Valid steps use the current culture, so 12.5 appears as 12,5 under a comma-decimal
            ' culture.
            value.Text = (If(IsFinite(axes(i).Step) AndAlso axes(i).Step > 0, axes(i).Step, 25.0)).ToString("G", CultureInfo.CurrentCulture)
            value.Margin = New Thickness(0, 4, 10, 4)
            value.MinHeight = 26
            value.HorizontalContentAlignment = HorizontalAlignment.Right
            ' An axis with AutoStep on starts with its box disabled and its Fixed box unchecked,
            ' and the two handlers below keep that pairing as the user toggles.
            value.IsEnabled = Not axes(i).AutoStep
            AutomationProperties.SetName(value, T(keys(i)))
            Grid.SetRow(value, i)
            Grid.SetColumn(value, 1)
            table.Children.Add(value)

            [fixed].Content = T("Fixed")
            [fixed].IsChecked = Not axes(i).AutoStep
            [fixed].VerticalAlignment = VerticalAlignment.Center
            ' The lambdas capture the variable declared in this iteration, so each check box
            ' toggles only its own row.
            AddHandler [fixed].Checked, Sub() value.IsEnabled = True
            AddHandler [fixed].Unchecked, Sub() value.IsEnabled = False
            Grid.SetRow([fixed], i)
            Grid.SetColumn([fixed], 2)
            table.Children.Add([fixed])
        Next
        stack.Children.Add(table)

        _error.Margin = New Thickness(0, 8, 0, 0)
        stack.Children.Add(_error)

        Dim buttons As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 14, 0, 0)
        }
        Dim accept As New Button() With {
            .Content = T("Accept"),
            .IsDefault = True,
            .MinWidth = 85,
            .Padding = New Thickness(10, 5, 10, 5)
        }
        Dim cancel As New Button() With {
            .Content = T("Cancel"),
            .IsCancel = True,
            .MinWidth = 85,
            .Padding = accept.Padding,
            .Margin = New Thickness(8, 0, 0, 0)
        }
        AddHandler accept.Click, Sub()
                                     ' Setting DialogResult closes the modal window. On failure it
                                     ' is left untouched, so the dialog stays open and shows the
                                     ' error.
                                     If TryAccept() Then
                                         DialogResult = True
                                     End If
                                 End Sub
        buttons.Children.Add(accept)
        buttons.Children.Add(cancel)
        stack.Children.Add(buttons)
    End Sub

    Private Function TryAccept() As Boolean
        ' Starts again from the stored settings on every click, so a failed attempt leaves nothing
        ' half-applied in Result.
        Dim settings As GridSettings = (New ViewState() With {
            .Grid = Me._settings
        }).Clonar().Grid
        Dim axes As AxisGridSettings() = {settings.X, settings.Y, settings.Z}
        For i As Integer = 0 To 2
            ' Unchecked means automatic spacing. Such an axis keeps its previous Step, and its
            ' text is not validated.
            axes(i).AutoStep = Not CBool(Me._fixed(i).IsChecked)
            If axes(i).AutoStep Then
                Continue For
            End If

            Dim parsed As Double
            ' Stops at the first bad row: the error is shown, the offending text is focused and
            ' selected, and Result is not assigned.
            If Not TryParseSpacing(Me._values(i).Text, parsed) Then
                Me._error.Text = T("Invalid")
                Me._values(i).Focus()
                Me._values(i).SelectAll()
                Return False
            End If
            axes(i).Step = parsed
        Next
        Me.Result = settings
        Me._error.Text = ""
        Return True
    End Function

    Public Shared Function TryParseSpacing(text As String, ByRef value As Double) As Boolean
        Dim styles As NumberStyles = NumberStyles.Float
        ' Tries the user's culture first and falls back to invariant. Under a comma-decimal
        ' culture, 12,5 parses directly, while 12.5 fails there because Float allows no group
        ' separators and is then read as 12.5 by the invariant pass. Infinity and NaN are
        ' rejected.
        If (Not Double.TryParse(text, styles, CultureInfo.CurrentCulture, value) AndAlso
            Not Double.TryParse(text, styles, CultureInfo.InvariantCulture, value)) OrElse
           Not IsFinite(value) Then
            Return False
        End If
        ' Zero and negative values such as -4 parse but return False, and value may still hold the
        ' parsed number.
        Return value > 0
    End Function
End Class
