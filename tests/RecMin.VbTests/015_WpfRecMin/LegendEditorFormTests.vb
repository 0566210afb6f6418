Imports System.IO
Imports System.Windows.Forms
Imports RMFreeForms
Imports WpfRecMin

' The legend editor the main window opens (btnLegendEditor).
Public Class LegendEditorFormTests

    <Fact>
    Public Sub BoxesFilledByTheirLabelsSaveAnIntervalLegend()
        Dim folder = Path.Combine(Path.GetTempPath(), "RecMinLegendEditor" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' The folder is where the saved legend file goes.
            Using form As New LegendEditorForm(folder, False)
                Dim saved As LegendSavedEventArgs = Nothing
                ' The handler captures the event arguments so the saved definition can be checked
                ' after the click.
                AddHandler form.LegendSaved, Sub(sender, e) saved = e
                form.Show()
                ' The box beside the label of each key (no language file here: the label shows [LegendEditor.Key]).
                Dim table = form.Controls.OfType(Of TableLayoutPanel)().Single()
                ' A box is found by position: the cell in the same row as its label, one column to
                ' the right.
                Dim box = Function(key As String)
                              Dim label = table.Controls.OfType(Of Label)().Single(Function(l) l.Text = "[LegendEditor." & key & "]")
                              Dim beside = table.GetPositionFromControl(label)
                              Return table.Controls.Cast(Of Control)().Single(Function(c) table.GetPositionFromControl(c).Equals(New TableLayoutPanelCellPosition(beside.Column + 1, beside.Row)))
                          End Function
                box("Name").Text = "Au"
                ' Start 10, step 5 and count 3 give the interval minima 10, 15 and 20.
                DirectCast(box("Start"), NumericUpDown).Value = 10D
                DirectCast(box("Step"), NumericUpDown).Value = 5D
                DirectCast(box("Count"), NumericUpDown).Value = 3D
                ' The form has one button, and clicking it saves the legend.
                form.Controls.OfType(Of Button)().Single().PerformClick()

                Assert.Equal("Au", saved.Definition.Name)
                Assert.Equal({10.0, 15.0, 20.0}, saved.Definition.Items.Select(Function(i) i.MinValue.Value))
                ' The only file in the folder is the one written by the save.
                Assert.Contains("name=""Au""", File.ReadAllText(Directory.GetFiles(folder).Single()))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
