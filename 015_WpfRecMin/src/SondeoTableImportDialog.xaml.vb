' Validates a grid of row mappings before the dialog is accepted, and fetches cell text from an
' import row by role. The OK handler commits any pending grid edits, checks every row of the
' mapping table, and either shows a message or closes the dialog with a true result.
Imports System.Data
Imports System.Windows.Controls
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    Private Sub _OK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles _OK.Click
        ' Cell and row edits are committed first so that values still being typed reach the
        ' mapping table before validation. If either commit fails, the dialog stays open.
        If _MappingDataGrid.CommitEdit(DataGridEditingUnit.Cell, True) AndAlso _MappingDataGrid.CommitEdit(DataGridEditingUnit.Row, True) Then
            If _Mapping.Rows.Cast(Of DataRow).Where(Function(r)
                                                        ' AndAlso binds tighter than OrElse, so any "Choose"
                                                        ' row fails outright. A "Create" row fails only when
                                                        ' X, Y or Z is null or not finite, for example when
                                                        ' Z is null.
                                                        Return CStr(r("Action")) = "Choose" OrElse
                                                              CStr(r("Action")) = "Create" AndAlso {"X", "Y", "Z"}.Any(Function(n)
                                                                                                                           Return r.IsNull(n) OrElse Not IsFinite(Convert.ToDouble(r(n)))
                                                                                                                       End Function)
                                                    End Function).Any Then
                _MissingInvalid.Text = RT("MissingInvalid")
                Return
            End If
            DialogResult = True
        End If
    End Sub

    Private Function CellFor(cells As String(), role As SondeoImportRole) As String
        ' The first column with a matching role wins. An empty string is returned when no column
        ' has that role.
        Dim column = _Import.Columns.FirstOrDefault(Function(c) c.Role = role)
        If column IsNot Nothing Then Return BlockTableImport.Cell(cells, column.Source)
        Return ""
    End Function
End Class
