' Builds a modal editor with one table row for each texture layer in the given groups, where the
' user picks a black-transparency mode and a black tolerance. The constructor clones each group's
' layers into Layers. It pairs every clone with its mode combo and tolerance box in _rows.
' ApplyChanges later walks _rows in table order, checks each row and writes the choices back onto
' those clones. The caller reads the results from Layers after the dialog returns True.
Imports RMFreeCore.Localization
Imports GarmeRen
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class TextureTransparencyDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Each entry ties a cloned layer to the two controls that edit it, in table order, and
    ''' ApplyChanges relies on this pairing.
    ''' </summary>
    Private ReadOnly _rows As New List(Of (Layer As TriangleTextureLayer, Mode As ComboBox, Tolerance As TextBox))
    ''' <summary>
    ''' Keyed by group index and holding new lists of the clones rather than the caller's lists, so
    ''' results are read from here once DialogResult is True.
    ''' </summary>
    Public ReadOnly Property Layers As New Dictionary(Of Integer, List(Of TriangleTextureLayer))

    Public Shared Function T(key As String) As String
        Return LocalizationService.T("TextureTransparency", key)
    End Function

    Public Sub New(groups As IEnumerable(Of (Index As Integer, Name As String, Layers As List(Of TriangleTextureLayer)))) ' Construye editor modal con una fila por imagen.
        Title = T("Title") : Width = 900 : Height = 460 : MinWidth = 700 : MinHeight = 330
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Dim layout As New DockPanel With {.Margin = New Thickness(16)}
        layout.SetResourceReference(Panel.BackgroundProperty, "AppBackgroundBrush")
        Dim note = New TextBlock With {.Text = T("Note"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}
        DockPanel.SetDock(note, Dock.Top) : layout.Children.Add(note)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        Dim apply As New Button With {.Content = T("Apply"), .IsDefault = True, .Padding = New Thickness(16, 6, 16, 6), .Margin = New Thickness(0, 0, 8, 0)}
        Dim cancel As New Button With {.Content = T("Cancel"), .IsCancel = True, .Padding = New Thickness(16, 6, 16, 6)}
        buttons.Children.Add(apply) : buttons.Children.Add(cancel) : DockPanel.SetDock(buttons, Dock.Bottom) : layout.Children.Add(buttons)

        Dim table As New Grid
        Dim widths = {New GridLength(1, GridUnitType.Star), New GridLength(1, GridUnitType.Star), New GridLength(220), New GridLength(80)}
        For Each columnWidth In widths : table.ColumnDefinitions.Add(New ColumnDefinition With {.Width = columnWidth}) : Next
        ' Puts a control in a grid cell with a uniform margin and vertical centring; both the
        ' header row and every data row use it.
        Dim add As Action(Of FrameworkElement, Integer, Integer) = Sub(control, row, column)
                                                                      Grid.SetRow(control, row) : Grid.SetColumn(control, column) : control.Margin = New Thickness(3)
                                                                      control.VerticalAlignment = VerticalAlignment.Center : table.Children.Add(control)
                                                                  End Sub
        table.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        For Each column In {"Group", "Image", "Mode", "Tolerance"}
            ' Array.IndexOf turns each header key into its column position, 0 to 3, matching the
            ' four widths above.
            add(New TextBlock With {.Text = T(column), .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap}, 0, Array.IndexOf({"Group", "Image", "Mode", "Tolerance"}, column))
        Next

        For Each Group In groups
            Dim copy = Group.Layers.Select(Function(layer) layer.Clone).ToList : Layers(Group.Index) = copy
            For Each layer In copy
                ' The combo index is the enum's integer value both here and in ApplyChanges, so
                ' the three items must stay in the enum's numeric order, with index 0 meaning
                ' Preserve.
                Dim mode As New ComboBox With {.ItemsSource = {T("Preserve"), T("Border"), T("All")}, .SelectedIndex = CInt(layer.BlackTransparency)}
                ' Two characters are enough for the 0 to 64 range checked later, and the box
                ' starts disabled when the mode is 0.
                Dim tolerance As New TextBox With {.Text = layer.BlackTolerance.ToString, .MaxLength = 2, .IsEnabled = CInt(layer.BlackTransparency) <> 0}
                AddHandler mode.SelectionChanged, Sub() tolerance.IsEnabled = mode.SelectedIndex > 0
                ' The new row's index is the current row count, because row 0 holds the headers.
                Dim row = table.RowDefinitions.Count : table.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                add(New TextBlock With {.Text = Group.Name, .TextWrapping = TextWrapping.Wrap}, row, 0)
                add(New TextBlock With {.Text = Path.GetFileName(layer.RasterPath), .ToolTip = layer.RasterPath, .TextWrapping = TextWrapping.Wrap}, row, 1)
                add(mode, row, 2) : add(tolerance, row, 3) : _rows.Add((layer, mode, tolerance))
            Next
        Next

        layout.Children.Add(New ScrollViewer With {.Content = table, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = layout
        AddHandler apply.Click, Sub() ApplyChanges()
    End Sub

    Private Sub ApplyChanges() ' Valida tolerancias antes de aceptar el editor.
        For Each row In _rows
            Dim value As Integer
            ' A row is rejected when no mode is chosen or the tolerance is not an integer from 0
            ' to 64, even when the box is disabled. For example "65" fails, "-1" fits MaxLength 2
            ' but fails, and "7" passes. The first bad row stops the loop and takes focus.
            If row.Mode.SelectedIndex < 0 OrElse Not Integer.TryParse(row.Tolerance.Text, value) OrElse value < 0 OrElse value > 64 Then
                MessageBox.Show(Me, T("Invalid"), Title, MessageBoxButton.OK, MessageBoxImage.Information) : row.Tolerance.Focus() : Return
            End If
            row.Layer.BlackTransparency = CType(row.Mode.SelectedIndex, TextureBlackTransparency) : row.Layer.BlackTolerance = value
        Next
        ' Setting DialogResult closes the modal window and reports acceptance; the Cancel button,
        ' marked IsCancel, closes it without that.
        DialogResult = True
    End Sub

End Class
