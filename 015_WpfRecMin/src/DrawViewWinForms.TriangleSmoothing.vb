' Handles edits to a triangle group's smoothing angle and smoothing mode in this control. Each
' edit is range-checked, skipped if nothing changes, and applied as a GroupPropertyChangeCommand
' through the project's CommandManager, after which the tree node's properties are refreshed. The
' group is then marked as busy and the dispatcher yields so the tree can repaint before the 3D
' group is rebuilt. A Finally clears the busy state. A recursive iterator walks the tree's
' generated TreeViewItem containers.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports GarmeRen
Imports MelviLor

Partial Public Class DrawViewWinForms
    Inherits UserControl

    ''' <summary>
    ''' Depth-first walk that yields each parent before its children. Items with no generated
    ''' container, such as those under a collapsed or virtualized branch, are skipped along with
    ''' their whole subtree.
    ''' </summary>
    Private Iterator Function EnumerarTreeItems(parent As ItemsControl) As IEnumerable(Of TreeViewItem)
        For Each item As Object In parent.Items
            Dim tvi As TreeViewItem = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If tvi Is Nothing Then Continue For
            Yield tvi
            For Each child As TreeViewItem In EnumerarTreeItems(tvi)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Async Sub, so callers get control back at the first Await and cannot observe completion or
    ''' exceptions. The angle is clamped to 0..180, so 200 becomes 180 and -5 becomes 0.
    ''' </summary>
    Private Async Sub ApplyTriangleSmoothingAngle(groupIndex As Integer, smoothingAngleDeg As Double)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Return
        smoothingAngleDeg = Math.Max(0.0, Math.Min(180.0, smoothingAngleDeg))
        Dim grupo = _proyecto.Triangulos.Groups(groupIndex)
        ' The tolerance check stops a near-identical value, such as 45.0000001 against 45, from
        ' creating a command.
        If Math.Abs(grupo.SmoothingAngleDeg - smoothingAngleDeg) < 0.000001 Then Return

        ' The notice receives the group's current mode, because only the angle is changing.
        ShowTriangleAngleSmoothingNotice(grupo, grupo.SmoothingMode, grupo.Suavizado)
        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        ' The getter and setter lambdas cast the generic group to TriangleGroup. The index array
        ' limits the command to this single group.
        Dim command = New GroupPropertyChangeCommand(Of Double)(
            _proyecto,
            groups,
            {groupIndex},
            Function(entityGroup) DirectCast(entityGroup, TriangleGroup).SmoothingAngleDeg,
            Sub(entityGroup, value) DirectCast(entityGroup, TriangleGroup).SmoothingAngleDeg = value,
            smoothingAngleDeg,
            TranslateDrawView("Command.ChangeSmoothingAngle"))
        _proyecto.CommandManager.Execute(command)
        RefreshNodeProperties(TipoEntidad.Triangulo, groupIndex)

        ' The busy flag is set and the layout forced. Yielding at ContextIdle lets the tree paint
        ' the busy state before the 3D refresh blocks the UI thread.
        SetTriangleGroupUpdating(groupIndex, True)
        tvEntidades.UpdateLayout()
        Await Dispatcher.Yield(DispatcherPriority.ContextIdle)
        Try
            If View3D IsNot Nothing Then View3D.RefrescarGrupoTriangulos3D(groupIndex)
        Finally
            SetTriangleGroupUpdating(groupIndex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the angle method, the notice here receives the requested mode rather than the current
    ''' one.
    ''' </summary>
    Private Async Sub ApplyTriangleSmoothingMode(groupIndex As Integer, smoothingMode As TriangleSmoothingMode)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Return
        Dim grupo = _proyecto.Triangulos.Groups(groupIndex)
        If grupo.SmoothingMode = smoothingMode Then Return

        ShowTriangleAngleSmoothingNotice(grupo, smoothingMode, grupo.Suavizado)
        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        Dim command = New GroupPropertyChangeCommand(Of TriangleSmoothingMode)(
            _proyecto,
            groups,
            {groupIndex},
            Function(entityGroup) DirectCast(entityGroup, TriangleGroup).SmoothingMode,
            Sub(entityGroup, value) DirectCast(entityGroup, TriangleGroup).SmoothingMode = value,
            smoothingMode,
            TranslateDrawView("Command.ChangeSmoothingMode"))
        _proyecto.CommandManager.Execute(command)
        RefreshNodeProperties(TipoEntidad.Triangulo, groupIndex)

        ' The busy marking and the dispatcher yield happen only for angle smoothing. Other modes
        ' refresh the 3D group straight away.
        Dim useAngleSmoothing = smoothingMode = TriangleSmoothingMode.Angle OrElse smoothingMode = TriangleSmoothingMode.Angle
        If useAngleSmoothing Then
            SetTriangleGroupUpdating(groupIndex, True)
            tvEntidades.UpdateLayout()
            Await Dispatcher.Yield(DispatcherPriority.ContextIdle)
        End If

        Try
            If View3D IsNot Nothing Then View3D.RefrescarGrupoTriangulos3D(groupIndex)
        Finally
            If useAngleSmoothing Then SetTriangleGroupUpdating(groupIndex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the busy state by writing the node's InfoText directly rather than through
    ''' SetTriangleGroupUpdating, and uses a fixed, untranslated command description.
    ''' </summary>
    Private Async Sub ApplyTriangleSmoothingMode_antes1(groupIndex As Integer, smoothingMode As TriangleSmoothingMode)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Return
        If _proyecto.Triangulos.Groups(groupIndex).SmoothingMode = smoothingMode Then Return

        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        Dim command = New GroupPropertyChangeCommand(Of TriangleSmoothingMode)(
            _proyecto,
            groups,
            {groupIndex},
            Function(entityGroup) DirectCast(entityGroup, TriangleGroup).SmoothingMode,
            Sub(entityGroup, value) DirectCast(entityGroup, TriangleGroup).SmoothingMode = value,
            smoothingMode,
            "Cambiar modo de suavizado")
        _proyecto.CommandManager.Execute(command)
        RefreshNodeProperties(TipoEntidad.Triangulo, groupIndex)

        ' The node lookup can return Nothing. Both InfoText writes check for this, and the Finally
        ' rebuilds the text from GetNodeInfoText.
        Dim triangleNode = FindTreeNode(TipoEntidad.Triangulo, groupIndex)
        Dim useAngleSmoothing = smoothingMode = TriangleSmoothingMode.Angle
        If useAngleSmoothing Then
            If triangleNode IsNot Nothing Then triangleNode.InfoText = "Trabajando..."
            tvEntidades.UpdateLayout()
            Await Dispatcher.Yield(DispatcherPriority.ContextIdle)
        End If

        Try
            If View3D IsNot Nothing Then View3D.RefrescarGrupoTriangulos3D(groupIndex)
        Finally
            If triangleNode IsNot Nothing Then triangleNode.InfoText = GetNodeInfoText(TipoEntidad.Triangulo, groupIndex)
        End Try
    End Sub

End Class
