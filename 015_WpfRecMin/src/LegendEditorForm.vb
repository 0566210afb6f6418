Imports WinForms = System.Windows.Forms

''' <summary>
''' Legend editor opened from the main window (btnLegendEditor): writes an interval legend
''' (name, start, step, count) into the legend library of <c>directory</c> and raises LegendSaved.
''' </summary>
Public Class LegendEditorForm
    Inherits WinForms.Form

    Public Event LegendSaved As EventHandler(Of LegendSavedEventArgs)

    Private ReadOnly _directory As String
    Private ReadOnly _name As New WinForms.TextBox With {.Dock = WinForms.DockStyle.Top}
    Private ReadOnly _start As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .DecimalPlaces = 3, .Minimum = -1000000D, .Maximum = 1000000D}
    Private ReadOnly _step As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .DecimalPlaces = 3, .Minimum = 0.001D, .Maximum = 1000000D, .Value = 1D}
    Private ReadOnly _count As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .Minimum = 1D, .Maximum = 256D, .Value = 5D}

    Public Sub New(directory As String, darkMode As Boolean)
        _directory = directory
        Text = "Legend"
        Width = 320 : Height = 220
        Dim save As New WinForms.Button With {.Text = "Save", .Dock = WinForms.DockStyle.Bottom}
        AddHandler save.Click, AddressOf Save_Click
        Controls.AddRange(New WinForms.Control() {save, _count, _step, _start, _name})
        WinFormsThemeHelper.ApplyTheme(Me, darkMode)
    End Sub

    Private Sub Save_Click(sender As Object, e As EventArgs)
        Dim definition As New LegendDefinition With {.Name = _name.Text, .IsNumeric = True, .IsInterval = True,
            .Items = LegendLibrary.GenerateIntervals(_start.Value, _step.Value, CInt(_count.Value))}
        Try
            LegendLibrary.Save(_directory, Nothing, definition, LegendLibrary.Fingerprint(_directory))
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
            WinForms.MessageBox.Show(Me, ex.Message, Text)
            Return
        End Try
        RaiseEvent LegendSaved(Me, New LegendSavedEventArgs(definition.Name, definition))
    End Sub
End Class
