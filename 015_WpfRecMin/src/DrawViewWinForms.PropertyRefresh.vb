' Builds property-editor view models for the draw view's tree. It offers a string selector for the
' numeric assay field that a sondeo group shows on its left or right side, and fixed choices for
' the triangle smoothing mode. It also rebuilds a tree node's property children.
' RefreshNodeProperties matches the tree node in RootNodes and the project item from
' GetDrawItemsOrdered by the same type and group index, then fills the node from BuildProps.
Imports System.Collections.ObjectModel
Imports MelviLor
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl



#Region "Properties (Caracteristicas) "

    Private Function CreateSondeoAssayFieldProperty(groupIndex As Integer, group As GarmeRen.SondeoGroup, useRightDisplay As Boolean) As PropVM
        Dim noneText As String = TranslateDrawView("Property.NotSelected")
        Dim display = If(useRightDisplay, group.RightAssayDisplay, group.LeftAssayDisplay)
        ' A disabled display or a blank field name shows the translated "not selected" text
        ' instead of a field.
        Dim currentValue As String = If(display.Enabled AndAlso Not String.IsNullOrWhiteSpace(display.FieldName), display.FieldName, noneText)

        Dim vm As New PropVM With {
            .Name = TranslateDrawView(If(useRightDisplay, "Property.RightAssayField", "Property.LeftAssayField")),
            .IsStringSelectionEditor = True,
            .SelectedStringValue = currentValue
        }
        ' The "not selected" entry goes first so the user can clear the choice.
        vm.StringOptions.Add(noneText)

        ' Only visible, numeric, named fields are listed, sorted by Order and then by name
        ' ignoring case; repeated names are added once, compared ordinally.
        For Each fieldDefinition In group.AssayFields.
            Where(Function(fd) fd IsNot Nothing AndAlso fd.IsVisible AndAlso fd.IsNumeric AndAlso Not String.IsNullOrWhiteSpace(fd.Name)).
            OrderBy(Function(fd) fd.Order).
            ThenBy(Function(fd) fd.Name, StringComparer.CurrentCultureIgnoreCase)

            If Not vm.StringOptions.Any(Function([option]) String.Equals([option], fieldDefinition.Name, StringComparison.Ordinal)) Then
                vm.StringOptions.Add(fieldDefinition.Name)
            End If
        Next

        ' A stored field name that the filter left out is still appended, so the saved value stays
        ' among the options.
        If Not String.IsNullOrWhiteSpace(display.FieldName) AndAlso
           Not vm.StringOptions.Any(Function([option]) String.Equals([option], display.FieldName, StringComparison.Ordinal)) Then
            vm.StringOptions.Add(display.FieldName)
        End If

        vm.ApplyStringToModel = Sub(value As String)
                                    ' Choosing the "not selected" text passes an empty string to
                                    ' the model, which clears the field.
                                    Dim effectiveValue = If(String.Equals(value, noneText, StringComparison.Ordinal),
                                                            String.Empty,
                                                            value)
                                    ApplySondeoAssayField(groupIndex, useRightDisplay, effectiveValue)
                                End Sub

        Return vm
    End Function

    Private Function CreateTriangleSmoothingModeOptions() As IEnumerable(Of PropOptionVM)
        Return {
            New PropOptionVM() With {.Value = 1, .DisplayName = TranslateDrawView("SmoothingMode.Vertex")},
            New PropOptionVM() With {.Value = 2, .DisplayName = TranslateDrawView("SmoothingMode.Angle")},
            New PropOptionVM() With {.Value = 3, .DisplayName = TranslateDrawView("SmoothingMode.ExtendedVertex")}
        }
    End Function

    Private Function FindTreeNode(tipo As TipoEntidad, groupIndex As Integer) As NodeVM
        Return RootNodes.OfType(Of NodeVM)().
            FirstOrDefault(Function(n) n.Tipo = tipo AndAlso n.GroupIndex = groupIndex)
    End Function

    Private Sub RefreshNodeProperties(tipo As TipoEntidad, groupIndex As Integer)
        ' Returns quietly when there is no project, no matching node or no matching item.
        If _proyecto Is Nothing Then Exit Sub

        Dim node = RootNodes.OfType(Of NodeVM)().
            FirstOrDefault(Function(n) n.Tipo = tipo AndAlso n.GroupIndex = groupIndex)
        If node Is Nothing Then Exit Sub

        Dim modelItem = _proyecto.GetDrawItemsOrdered().
            FirstOrDefault(Function(it) it.Key.Tipo = tipo AndAlso it.Key.GroupIndex = groupIndex)
        If modelItem Is Nothing Then Exit Sub

        ' The expansion state is saved before the children are replaced and set again afterwards.
        Dim expanded = node.IsExpanded
        node.Children.Clear()

        For Each prop In BuildProps(modelItem)
            node.Children.Add(prop)
        Next

        node.IsExpanded = expanded
    End Sub




#End Region

End Class
