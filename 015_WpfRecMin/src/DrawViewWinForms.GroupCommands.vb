' Context-menu handlers of the drawing view turn the tree's current selection into undoable edit
' commands on the project, and a refresh method rebuilds the tree. Most handlers read the selected
' nodes, group them by entity type, and drop group indexes that fall outside the project's group
' list for that type. They then build one command per type or per group. When more than one
' command results, they are wrapped in a CompositeCommand so that a single EjecutarComando call
' applies them as one step. The texture handlers clone the current layers before building the new
' lists, so each command holds both states.
Imports ACadSharp.Header
Imports MelviLor
Imports WpfRecMin.Ribbon
Imports MelviLor.GestMatrices
Imports MelviLor.ModeloGeometria
Imports MelviLor.Viewport3D
Imports MelviLor.Viewport3D.Raster
Imports MelviLor.Viewport3D.Scene
Imports MelviLor.Viewport3D.Text
Imports MelviLor.Viewport3D.Triangulos
Imports RMFreeCore
Imports RMFreeForms
Imports GarmeRen
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Shows every selected group by setting Visible to True through the shared helper; groups that
    ''' are already visible are filtered out there, so nothing is executed when all of them are
    ''' visible.
    ''' </summary>
    Private Sub CtxVisible_Click(sender As Object, e As RoutedEventArgs)
        ChangeSelectedGroupsProperty(Of Boolean)(
            Function(group As IEntityGroup) group.Visible,
            Sub(group As IEntityGroup, value As Boolean) group.Visible = value,
            True,
            TranslateDrawView("Command.ShowEntities"))
    End Sub

    ''' <summary>
    ''' Removing a texture replaces each selected triangle group's layer list with an empty list;
    ''' the previous layers are cloned so the command keeps them separate from the live list.
    ''' </summary>
    Private Sub CtxQuitarTextura_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        Dim summary = BuildSelectionSummary()
        If summary Is Nothing OrElse Not summary.HasTriangulos Then Exit Sub

        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        ' Several selected nodes can share a group, so Distinct keeps one entry per group and
        ' out-of-range indexes are dropped; nodes with indexes 2, 2 and 5 against 4 triangle
        ' groups give [2].
        Dim indexes = summary.Triangulos.Select(Function(node) node.GroupIndex).Distinct().Where(Function(index) index >= 0 AndAlso index < groups.Count).ToList()
        If indexes.Count = 0 Then Exit Sub

        Dim oldLayers As New Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))()
        Dim newLayers As New Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))()
        For Each groupIndex In indexes
            ' DirectCast assumes every triangle-type group is a TriangleGroup; any other type
            ' throws InvalidCastException.
            Dim triangleGroup = DirectCast(groups(groupIndex), GarmeRen.TriangleGroup)
            triangleGroup.EnsureTextureLayers()
            oldLayers(groupIndex) = CloneTextureLayers(triangleGroup.TextureLayers)
            newLayers(groupIndex) = New List(Of GarmeRen.TriangleTextureLayer)()
        Next

        ' One command covers all target groups, with the old and new dictionaries keyed by the
        ' same group indexes.
        Dim command As New TriangleTextureLayersChangeCommand(groups, indexes, oldLayers, newLayers,
                                                              TranslateDrawView("Command.RemoveTexture"))
        _proyecto.EjecutarComando(command)
    End Sub

    ''' <summary>
    ''' Expanded and selected state is captured as keys holding only type and group index with an
    ''' empty subkey, because the rebuild replaces the nodes; after the rebuild, new nodes are
    ''' matched back by those two fields.
    ''' </summary>
    Public Sub RefreshProjectInterface()
        If _proyecto Is Nothing Then Return

        ProjectLegendUsageService.SynchronizeOverlayStates(_proyecto)
        Dim allNodes = GetAllNodes(RootNodes).ToList()
        Dim selectedKeys = allNodes.Where(Function(node) node.IsSelected).Select(Function(node) New EntityKey(node.Tipo, node.GroupIndex, "")).Distinct().ToList()
        Dim expandedKeys = allNodes.Where(Function(node) node.IsExpanded).Select(Function(node) New EntityKey(node.Tipo, node.GroupIndex, "")).Distinct().ToList()

        ' The _restoringTreeState counter stays raised while the tree is rebuilt and the selection
        ' restored. It is lowered only in a ContextIdle dispatcher callback, so it stays up until
        ' the dispatcher reaches that priority, and Math.Max keeps it from going below zero.
        _restoringTreeState += 1
        Try
            RebuildTreeFromProyecto()
            Dim flatNodes = GetAllNodes(RootNodes).ToList()
            For Each node In flatNodes
                ' Each rebuilt node is expanded only if a saved key matches its type and group
                ' index; every other node ends up collapsed.
                node.IsExpanded = expandedKeys.Any(Function(key) key.Tipo = node.Tipo AndAlso key.GroupIndex = node.GroupIndex AndAlso key.SubKey = "")
            Next

            ClearSelection()
            For Each key In selectedKeys
                SelectByKey(key.Tipo, key.GroupIndex)
            Next
            ' The first selected node in flattened tree order becomes the last selected node, or
            ' Nothing when no saved key selected anything.
            _lastSelectedNode = flatNodes.FirstOrDefault(Function(node) node.IsSelected)
        Finally
            ' Queuing the decrement in Finally means it still happens if the rebuild or the
            ' reselection throws.
            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, New Action(Sub()
                                                                                  _restoringTreeState = Math.Max(0, _restoringTreeState - 1)
                                                                              End Sub))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the file path of the first raster in the node's group, but only for image nodes;
    ''' other types, a missing project or an empty raster group give Nothing.
    ''' </summary>
    Private Function GetRasterFilePath(node As NodeVM) As String
        If node Is Nothing OrElse node.Tipo <> GarmeRen.TipoEntidad.Imagen OrElse _proyecto Is Nothing Then Return Nothing
        Dim raster = _proyecto.Rasters.GetRastersOfGroup(node.GroupIndex).FirstOrDefault()
        Return If(raster Is Nothing, Nothing, raster.FilePath)
    End Function

    ''' <summary>
    ''' Adds a layer for the selected raster on top of each selected triangle group, then, depending
    ''' on _rasterTextureSourceAction, may also hide or delete the source raster group in the same
    ''' undo step.
    ''' </summary>
    Private Sub CtxAplicarTextura_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        Dim summary = BuildSelectionSummary()
        If Not CanApplyTexture(summary) Then Exit Sub

        ' Single throws unless the summary holds exactly one raster node.
        Dim rasterNode = summary.Rasters.Single()
        Dim rasterPath = GetRasterFilePath(rasterNode)
        If String.IsNullOrWhiteSpace(rasterPath) Then Exit Sub

        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        Dim targetIndexes = summary.Triangulos.Select(Function(node) node.GroupIndex).Distinct().Where(Function(index) index >= 0 AndAlso index < groups.Count).ToList()

        If targetIndexes.Count = 0 Then Exit Sub

        Dim oldLayers As New Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))()
        Dim newLayers As New Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))()
        For Each groupIndex In targetIndexes
            Dim triangleGroup = DirectCast(groups(groupIndex), GarmeRen.TriangleGroup)
            triangleGroup.EnsureTextureLayers()
            oldLayers(groupIndex) = CloneTextureLayers(triangleGroup.TextureLayers)
            ' A second clone is the list that gets changed, so the old snapshot stays untouched.
            Dim newTriangleLayers = CloneTextureLayers(triangleGroup.TextureLayers)
            ' The new layer is ordered one past the highest existing Order, or 0 when there are no
            ' layers; existing orders 0, 1 and 3 give 4.
            Dim order As Integer = 0
            If newTriangleLayers.Count > 0 Then
                order = newTriangleLayers.Max(Function(layer) layer.Order) + 1
            End If
            newTriangleLayers.Add(New GarmeRen.TriangleTextureLayer With {
                .RasterPath = rasterPath,
                .Visible = True,
                .Opacity = 1.0,
                .Order = order
            })
            newLayers(groupIndex) = newTriangleLayers
        Next

        Dim commands As New List(Of IEditCommand)()
        commands.Add(New TriangleTextureLayersChangeCommand(groups, targetIndexes, oldLayers, newLayers,
                                                            TranslateDrawView("Command.ApplyTexture")))

        Dim rasterGroupIndex = rasterNode.GroupIndex
        ' The raster index is checked against Rasters.Groups before the image group list is
        ' indexed with it.
        If rasterGroupIndex >= 0 AndAlso rasterGroupIndex < _proyecto.Rasters.Groups.Count Then
            Dim rasterGroups = _proyecto.GetGroups(TipoEntidad.Imagen)
            Dim rasterIndexes As Integer() = {rasterGroupIndex}

            ' Hide adds a command only if the raster group is still visible, and Delete only if it
            ' is not already deleted; any other value adds nothing, so only the texture command
            ' runs.
            Select Case _rasterTextureSourceAction
                Case RMFreeCore.Configuration.RasterTextureSourceAction.Hide
                    Dim rasterGroup = rasterGroups(rasterGroupIndex)
                    If rasterGroup IsNot Nothing AndAlso rasterGroup.Visible Then
                        commands.Add(New GroupPropertyChangeCommand(Of Boolean)(
                            _proyecto,
                            rasterGroups,
                            rasterIndexes,
                            Function(group As IEntityGroup) group.Visible,
                            Sub(group As IEntityGroup, value As Boolean) group.Visible = value,
                            False,
                            TranslateDrawView("Command.ApplyTexture")))
                    End If

                Case RMFreeCore.Configuration.RasterTextureSourceAction.Delete
                    Dim rasterGroup = rasterGroups(rasterGroupIndex)
                    If rasterGroup IsNot Nothing AndAlso Not rasterGroup.Deleted Then
                        commands.Add(New GroupPropertyChangeCommand(Of Boolean)(
                            _proyecto,
                            rasterGroups,
                            rasterIndexes,
                            Function(group As IEntityGroup) group.Deleted,
                            Sub(group As IEntityGroup, value As Boolean) group.Deleted = value,
                            True,
                            TranslateDrawView("Command.ApplyTexture")))
                    End If
            End Select
        End If

        ' A lone command runs directly; otherwise the texture change and the raster change are
        ' combined into one composite step.
        Dim cmd As IEditCommand = If(commands.Count = 1, commands(0), New CompositeCommand(commands, TranslateDrawView("Command.ApplyTexture")))
        _proyecto.EjecutarComando(cmd)
    End Sub


    ''' <summary>
    ''' Recolouring is all-or-nothing: one non-editable node cancels it. The dialog starts with the
    ''' current colour only when exactly one node is selected.
    ''' </summary>
    Private Sub CtxCambiarColor_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        Dim selectedNodes = Me.SelectedNodes.ToList()
        If selectedNodes.Count = 0 Then Exit Sub
        If selectedNodes.Any(Function(node) Not IsNodeEditable(node)) Then Exit Sub

        Using dlg As New GeometryColorDialog(GeometryColorPicker.IsDark(Me))
            If selectedNodes.Count = 1 Then
                dlg.Color = System.Drawing.Color.FromArgb(selectedNodes(0).ColorArgb)
            End If
            If GeometryColorPicker.Show(dlg, Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            Dim argb = dlg.Color.ToArgb()
            Dim commands As New List(Of IEditCommand)()

            For Each node In selectedNodes
                Dim tipo As GarmeRen.TipoEntidad = node.Tipo
                Dim idx As Integer = node.GroupIndex
                Dim groups = _proyecto.GetGroups(tipo)
                ' Nodes whose index is outside their type's group list are skipped.
                If idx < 0 OrElse idx >= groups.Count Then Continue For

                Dim grp = groups(idx)
                ' Groups that already have the chosen colour are skipped, so picking the same
                ' colour for all of them executes nothing.
                If grp Is Nothing OrElse grp.ColorArgb = argb Then Continue For

                ' Unlike the other handlers, this one builds one command per selected node rather
                ' than one per entity type.
                commands.Add(New GroupPropertyChangeCommand(Of Integer)(
                    _proyecto, groups, {idx},
                    Function(item As IEntityGroup) item.ColorArgb,
                    Sub(item As IEntityGroup, value As Integer) item.ColorArgb = value,
                    argb,
                    TranslateDrawView("Command.ChangeColor")))
            Next
            If commands.Count = 0 Then Exit Sub

            Dim cmd As IEditCommand = If(commands.Count = 1, commands(0), New CompositeCommand(commands, TranslateDrawView("Command.ChangeEntityColors")))
            _proyecto.EjecutarComando(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Shared helper for single-property changes: it builds one GroupPropertyChangeCommand per
    ''' entity type that covers only the groups whose value would actually change.
    ''' </summary>
    Private Sub ChangeSelectedGroupsProperty(Of T)(
        getter As Func(Of IEntityGroup, T),
        setter As Action(Of IEntityGroup, T),
        newValue As T,
        description As String)
        If _proyecto Is Nothing Then Exit Sub

        Dim selectedNodes = Me.SelectedNodes.ToList()
        If selectedNodes.Count = 0 Then Exit Sub

        Dim commands As New List(Of IEditCommand)()

        For Each group In selectedNodes.GroupBy(Function(node) node.Tipo)
            Dim tipo As TipoEntidad = group.Key
            Dim groups = _proyecto.GetGroups(tipo)
            ' The default equality comparer checks each group's current value against the new
            ' value; showing groups 1 and 3 when group 3 is already visible gives [1].
            Dim indexes = group.Select(Function(item) item.GroupIndex).Distinct().Where(Function(index) index >= 0 AndAlso index < groups.Count AndAlso Not EqualityComparer(Of T).Default.Equals(getter(groups(index)), newValue)).ToList()
            If indexes.Count = 0 Then Continue For
            commands.Add(New GroupPropertyChangeCommand(Of T)(_proyecto, groups, indexes, getter, setter, newValue, description))
        Next

        If commands.Count = 0 Then Exit Sub
        Dim cmd As IEditCommand = If(commands.Count = 1, commands(0), New CompositeCommand(commands, description))
        _proyecto.EjecutarComando(cmd)
    End Sub

    ''' <summary>
    ''' Deletion sets Deleted to True rather than removing groups from the list; unlike the helper,
    ''' groups that are already deleted are not filtered out here.
    ''' </summary>
    Private Sub CtxBorrar_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        Dim selectedNodes = Me.SelectedNodes.ToList()
        If selectedNodes.Count = 0 Then Exit Sub
        If selectedNodes.Any(Function(node) Not IsNodeEditable(node)) Then Exit Sub

        Dim commands As New List(Of IEditCommand)()

        For Each nodeGroup In selectedNodes.GroupBy(Function(n) n.Tipo)
            Dim tipo As GarmeRen.TipoEntidad = nodeGroup.Key
            Dim groups = _proyecto.GetGroups(tipo)
            Dim indexes = nodeGroup.Select(Function(n) n.GroupIndex).Distinct().Where(Function(index) index >= 0 AndAlso index < groups.Count).ToList()
            If indexes.Count = 0 Then Continue For
            commands.Add(New GroupPropertyChangeCommand(Of Boolean)(
                _proyecto, groups, indexes,
                Function(group As IEntityGroup) group.Deleted,
                Sub(group As IEntityGroup, value As Boolean) group.Deleted = value,
                True,
                TranslateDrawView("Command.DeleteEntities")))
        Next
        If commands.Count = 0 Then Exit Sub

        Dim cmd As IEditCommand = If(commands.Count = 1, commands(0), New CompositeCommand(commands, TranslateDrawView("Command.DeleteEntities")))
        _proyecto.EjecutarComando(cmd)
        ' After deleting, the hosting window is asked to refresh only if it is a MainWindow;
        ' TryCast yields Nothing for any other window or for none, and the ?. call is then
        ' skipped.
        Dim ownerWindow = TryCast(Window.GetWindow(Me), MainWindow)
        ownerWindow?.PostImportRefresh(Me)
    End Sub
End Class
