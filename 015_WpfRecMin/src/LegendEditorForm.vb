Imports WinForms = System.Windows.Forms

''' <summary>
''' Legend editor opened from the main window (btnLegendEditor): writes an interval legend
''' (name, start, step, count) into the legend library of <c>directory</c> and raises LegendSaved.
''' </summary>
Public Class LegendEditorForm
    Inherits WinForms.Form

    ''' <summary>
    ''' Raised only after LegendLibrary.Save returns without throwing, and it carries the
    ''' definition's name together with the definition.
    ''' </summary>
    Public Event LegendSaved As EventHandler(Of LegendSavedEventArgs)

    Private ReadOnly _directory As String
    Private ReadOnly _name As New WinForms.TextBox With {.Dock = WinForms.DockStyle.Top}
    Private ReadOnly _start As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .DecimalPlaces = 3, .Minimum = -1000000D, .Maximum = 1000000D}
    ''' <summary>
    ''' The minimum of 0.001 keeps the step above zero.
    ''' </summary>
    Private ReadOnly _step As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .DecimalPlaces = 3, .Minimum = 0.001D, .Maximum = 1000000D, .Value = 1D}
    ''' <summary>
    ''' The count runs from 1 to 256 and defaults to 5.
    ''' </summary>
    Private ReadOnly _count As New WinForms.NumericUpDown With {.Dock = WinForms.DockStyle.Top, .Minimum = 1D, .Maximum = 256D, .Value = 5D}

    Public Sub New(directory As String, darkMode As Boolean)
        _directory = directory
        Text = T("Title")
        Width = 320 : Height = 220
        Dim save As New WinForms.Button With {.Text = T("Save"), .Dock = WinForms.DockStyle.Bottom}
        AddHandler save.Click, AddressOf Save_Click
        ' Each box on its row, its label beside it.
        Dim fields As New WinForms.TableLayoutPanel With {.Dock = WinForms.DockStyle.Top, .AutoSize = True, .ColumnCount = 2}
        fields.ColumnStyles.Add(New WinForms.ColumnStyle(WinForms.SizeType.AutoSize))
        fields.ColumnStyles.Add(New WinForms.ColumnStyle(WinForms.SizeType.Percent, 100.0F))
        ' The pairs are added in this order, and with two columns each label and its box share one
        ' row, from top to bottom: Name, Start, Step, Count.
        For Each field In New(Box As WinForms.Control, Key As String)() {(_name, "Name"), (_start, "Start"), (_step, "Step"), (_count, "Count")}
            fields.Controls.Add(New WinForms.Label With {.Text = T(field.Key), .AutoSize = True, .Anchor = WinForms.AnchorStyles.Left})
            fields.Controls.Add(field.Box)
        Next
        ' The fields stay at the top and the Save button is docked at the bottom.
        Controls.AddRange(New WinForms.Control() {fields, save})
        WinFormsThemeHelper.ApplyTheme(Me, darkMode)
    End Sub

    ''' <summary>
    ''' Every key is looked up in the "LegendEditor" section.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("LegendEditor", key)
    End Function

    Private Sub Save_Click(sender As Object, e As EventArgs)
        ' The legend is always built as numeric and interval, whatever the name box holds.
        Dim definition As New LegendDefinition With {.Name = _name.Text, .IsNumeric = True, .IsInterval = True,
            .Items = LegendLibrary.GenerateIntervals(_start.Value, _step.Value, CInt(_count.Value))}
        Try
            ' The library fingerprint is read at click time, just before the save.
            LegendLibrary.Save(_directory, Nothing, definition, LegendLibrary.Fingerprint(_directory))
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
            WinForms.MessageBox.Show(Me, ex.Message, Text)
            Return
        End Try
        RaiseEvent LegendSaved(Me, New LegendSavedEventArgs(definition.Name, definition))
    End Sub
End Class
