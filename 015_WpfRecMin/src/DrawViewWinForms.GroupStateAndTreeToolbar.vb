' Turns edits from the project tree into group property changes on the loaded project, and runs
' the tree's entity filter and toolbar. Each Apply method first checks that a project is loaded
' and that the group index is in range for its collection, then clamps or converts the input and
' exits when the group already holds that value. Otherwise it passes a getter, a setter, the new
' value and a translated command name to GroupEditService.ChangeProperty. The filter radio buttons
' map their Tag to an entity type, and AplicarFiltroArbol clears editing and selection before it
' stores that type and refreshes the tree view. Toolbar settings first choose an icon size and
' apply the theme to every view pane, then resize the toolbar controls, then reload their icons.
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports OreControl
Imports OSGeo.OSR
Imports QuavaRex.Dxf
Imports MelviLor
Imports MelviLor.DatosSondeosWPF
Imports MelviLor.ModeloGeometria
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeForms
Imports GarmeRen
Imports DalleTo
Imports WpfRecMin.Models
Imports WpfRecMin.View


Imports ACadSharp
Imports System.Windows.Forms.DataVisualization.Charting
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX

Partial Public Class DrawViewWinForms
    Inherits UserControl
    ''' <summary>
    ''' An out-of-range index or a missing project returns silently, and an unchanged value also
    ''' returns, so no command is issued for a change that would do nothing.
    ''' </summary>
    Private Sub ApplyLineActiveState(groupIndex As Integer, active As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Exit Sub
        If _proyecto.Lineas.Groups(groupIndex).Active = active Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Linea,
        {groupIndex},
        Function(entityGroup) entityGroup.Active,
        Sub(entityGroup, value) entityGroup.Active = value,
        active,
        TranslateDrawView("Command.ChangeActiveState"))
    End Sub
    ''' <summary>
    ''' Any change of this checkbox rebuilds the whole tree from the project, passing Nothing and -1
    ''' to RebuildTreeFromProyecto.
    ''' </summary>
    Private Sub chkShowPropsAsChild_Changed(sender As Object, e As RoutedEventArgs)
        RebuildTreeFromProyecto(Nothing, -1)
    End Sub
    ''' <summary>
    ''' Works for any entity type, because it takes the type and group index from the node. Unlike
    ''' the other Apply methods it neither checks the index nor skips an unchanged value before
    ''' calling the edit service.
    ''' </summary>
    Private Sub ApplyVisibleToModel(n As NodeVM, visible As Boolean)
        If _proyecto IsNot Nothing Then
            ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            n.Tipo,
            {n.GroupIndex},
            Function(group) group.Visible,
            Sub(group, value) group.Visible = value,
            visible,
            TranslateDrawView("Command.ChangeVisibility"))
        End If
    End Sub
    ''' <summary>
    ''' The percent is clamped to 0–100 and stored as a fraction, so 37 becomes 0.37 and 150 becomes
    ''' 1.0.
    ''' </summary>
    Private Sub ApplyTriangleTextureOpacity(groupIndex As Integer, opacityPercent As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        opacityPercent = Math.Max(0, Math.Min(100, opacityPercent))
        Dim newOpacity As Double = opacityPercent / 100.0
        ' Doubles are compared within 1e-6, so a value that differs only by rounding counts as
        ' unchanged.
        If Math.Abs(_proyecto.Triangulos.Groups(groupIndex).TextureOpacity - newOpacity) < 0.000001 Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, TriangleGroup).TextureOpacity,
        Sub(entityGroup, value) CType(entityGroup, TriangleGroup).TextureOpacity = value,
        newOpacity,
        TranslateDrawView("Command.ChangeTextureOpacity"))
    End Sub
    ''' <summary>
    ''' Same pattern as ApplyLineActiveState, checked against the triangle groups instead of the
    ''' line groups.
    ''' </summary>
    Private Sub ApplyTriangleActiveState(groupIndex As Integer, active As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        If _proyecto.Triangulos.Groups(groupIndex).Active = active Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) entityGroup.Active,
        Sub(entityGroup, value) entityGroup.Active = value,
        active,
        TranslateDrawView("Command.ChangeActiveState"))
    End Sub
    ''' <summary>
    ''' The input is transparency, so it is inverted into opacity: 25 gives 1 - 0.25 = 0.75, and -10
    ''' is clamped to 0, giving 1.0.
    ''' </summary>
    Private Sub ApplyTriangleTransparency(groupIndex As Integer, transparencyPercent As Double)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        transparencyPercent = Math.Max(0.0, Math.Min(100.0, transparencyPercent))
        Dim newOpacity = 1.0 - (transparencyPercent / 100.0)
        If Math.Abs(_proyecto.Triangulos.Groups(groupIndex).Opacity - newOpacity) < 0.000001 Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, TriangleGroup).Opacity,
        Sub(entityGroup, value) CType(entityGroup, TriangleGroup).Opacity = value,
        newOpacity,
        TranslateDrawView("Command.ChangeTriangleTransparency"))
    End Sub
    ''' <summary>
    ''' A boolean property, so plain equality decides whether the change is skipped.
    ''' </summary>
    Private Sub ApplyTriangleShowBackFaces(groupIndex As Integer, showBackFaces As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        If _proyecto.Triangulos.Groups(groupIndex).ShowBackFaces = showBackFaces Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, TriangleGroup).ShowBackFaces,
        Sub(entityGroup, value) CType(entityGroup, TriangleGroup).ShowBackFaces = value,
        showBackFaces,
        TranslateDrawView("Command.ChangeTriangleShowBackFaces"))
    End Sub
    ''' <summary>
    ''' Same skip-if-equal rule as ShowBackFaces, applied to FillEnabled.
    ''' </summary>
    Private Sub ApplyTriangleFillEnabled(groupIndex As Integer, fillEnabled As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        If _proyecto.Triangulos.Groups(groupIndex).FillEnabled = fillEnabled Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, TriangleGroup).FillEnabled,
        Sub(entityGroup, value) CType(entityGroup, TriangleGroup).FillEnabled = value,
        fillEnabled,
        TranslateDrawView("Command.ChangeTriangleFill"))
    End Sub
    ''' <summary>
    ''' Angles are clamped to 0–180 degrees, so 200 becomes 180. This variant builds a
    ''' GroupPropertyChangeCommand itself, runs it through the project's CommandManager with a fixed
    ''' label, and then refreshes that triangle group in View3D when View3D exists.
    ''' </summary>
    Private Sub ApplyTriangleSmoothingAngle_antes(groupIndex As Integer, smoothingAngleDeg As Double)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        smoothingAngleDeg = Math.Max(0.0, Math.Min(180.0, smoothingAngleDeg))
        If Math.Abs(_proyecto.Triangulos.Groups(groupIndex).SmoothingAngleDeg - smoothingAngleDeg) < 0.000001 Then Exit Sub
        Dim groups = _proyecto.GetGroups(TipoEntidad.Triangulo)
        Dim cmd = New GroupPropertyChangeCommand(Of Double)(_proyecto, groups, {groupIndex}, Function(entityGroup) CType(entityGroup, TriangleGroup).SmoothingAngleDeg, Sub(entityGroup, value) CType(entityGroup, TriangleGroup).SmoothingAngleDeg = value, smoothingAngleDeg, "Cambiar ángulo de suavizado")
        _proyecto.CommandManager.Execute(cmd)
        If View3D IsNot Nothing Then
            View3D.RefrescarGrupoTriangulos3D(groupIndex)
        End If
    End Sub
    ''' <summary>
    ''' The notice is shown before the change is applied, using the group's current SmoothingMode
    ''' and the requested flag.
    ''' </summary>
    Private Sub ApplyTriangleSmoothing(groupIndex As Integer, smoothing As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        Dim triGroup As TriangleGroup = _proyecto.Triangulos.Groups(groupIndex)
        If triGroup.Suavizado = smoothing Then Exit Sub
        ShowTriangleAngleSmoothingNotice(triGroup, triGroup.SmoothingMode, smoothing)
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Triangulo,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, TriangleGroup).Suavizado,
        Sub(entityGroup, value) CType(entityGroup, TriangleGroup).Suavizado = value,
        smoothing,
        TranslateDrawView("Command.ChangeTriangleSmoothing"))
    End Sub
    Private Sub ApplyPointActiveState(groupIndex As Integer, active As Boolean)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Puntos.Groups.Count Then Exit Sub
        If _proyecto.Puntos.Groups(groupIndex).Active = active Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Punto,
        {groupIndex},
        Function(entityGroup) entityGroup.Active,
        Sub(entityGroup, value) entityGroup.Active = value,
        active,
        TranslateDrawView("Command.ChangeActiveState"))
    End Sub
    ''' <summary>
    ''' A size of zero or less is ignored, as are a missing project and an out-of-range index.
    ''' </summary>
    Private Sub ApplyPointSize(groupIndex As Integer, pointSize As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Puntos.Groups.Count OrElse pointSize <= 0 Then Exit Sub
        If _proyecto.Puntos.Groups(groupIndex).PointSize = pointSize Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(
        _proyecto,
        TipoEntidad.Punto,
        {groupIndex},
        Function(entityGroup) CType(entityGroup, PointGroup).PointSize,
        Sub(entityGroup, value) CType(entityGroup, PointGroup).PointSize = value,
        pointSize,
        TranslateDrawView("Command.ChangePointSize"))
    End Sub
    ''' <summary>
    ''' Skipped while the whole tree is being expanded at once or while saved tree state is being
    ''' restored (a counter above zero).
    ''' </summary>
    Private Sub TreeViewItem_Expanded(sender As Object, e As RoutedEventArgs)
        If _bulkTreeExpansion OrElse _restoringTreeState > 0 Then Exit Sub
        Dim item = TryCast(e.OriginalSource, TreeViewItem)
        ' Only items bound to a NodeVM change the width. The width adjustment is queued at Loaded
        ' priority, so it runs after the dispatcher's layout and render work for the newly
        ' expanded item.
        If item Is Nothing OrElse Not TypeOf item.DataContext Is NodeVM Then Exit Sub
        Me.Dispatcher.BeginInvoke(
            System.Windows.Threading.DispatcherPriority.Loaded,
            New System.Action(Sub() AdjustTreeWidthForProperties()))
    End Sub
    Private Sub FiltroEntidades_Click(sender As Object, e As RoutedEventArgs)
        Dim rb As RadioButton = TryCast(sender, RadioButton)
        If rb Is Nothing Then Return

        ' The button Tag picks the entity type; note that "Rasters" maps to Imagen. A missing Tag
        ' converts to an empty string, so it falls through to Case Else like any unknown tag, and
        ' Nothing is stored as the filter.
        Dim tag As String = Convert.ToString(rb.Tag)
        Dim tipo As TipoEntidad? = Nothing

        Select Case tag
            Case "Capas" : tipo = TipoEntidad.Capa
            Case "Lineas" : tipo = TipoEntidad.Linea
            Case "Superficies" : tipo = TipoEntidad.Superficie
            Case "Notas" : tipo = TipoEntidad.Nota
            Case "Puntos" : tipo = TipoEntidad.Punto
            Case "Triangulos" : tipo = TipoEntidad.Triangulo
            Case "Sondeos" : tipo = TipoEntidad.Sondeo
            Case "Bloques" : tipo = TipoEntidad.Bloque
            Case "Rasters" : tipo = TipoEntidad.Imagen
            Case Else : tipo = Nothing
        End Select

        AplicarFiltroArbol(tipo)
    End Sub
    ''' <summary>
    ''' Editing, selection, the last selected node and the dragged node are all cleared, and the
    ''' project selection is synced from the emptied tree before the filter changes, so no node the
    ''' new filter could hide keeps selection or drag state.
    ''' </summary>
    Private Sub AplicarFiltroArbol(tipo As TipoEntidad?)
        ClearEditing(Nothing)
        ClearSelection()
        _lastSelectedNode = Nothing
        _draggedNode = Nothing
        SincronizarSeleccionProyectoDesdeArbol()
        _tipoFiltroArbol = tipo
        ' If the tree view does not exist yet, the filter is only stored and is applied on the
        ' next refresh.
        _treeNodesView?.Refresh()
    End Sub
    ''' <summary>
    ''' Resolves the icon file from its name, pixel size and theme, then loads it with the same
    ''' dark-mode flag.
    ''' </summary>
    Private Function CargarIconoToolbarWpf(iconName As String, iconSize As Integer, darkMode As Boolean) As ImageSource
        Return ToolbarIconLoader.Load(ToolbarIconLoader.ResolvePath(iconName, iconSize, darkMode), darkMode)
    End Function
    ''' <summary>
    ''' Every toolbar image is reloaded at the current size and theme. This runs after the size or
    ''' theme changes, in AplicarConfiguracionToolbarArbol.
    ''' </summary>
    Private Sub ActualizarIconosToolbarArbol()
        imgMoveUp.Source = CargarIconoToolbarWpf("imgMoveUp", _treeToolbarIconSize, _treeDarkMode)
        imgMoveDown.Source = CargarIconoToolbarWpf("imgMoveDown", _treeToolbarIconSize, _treeDarkMode)
        imgExpandAll.Source = CargarIconoToolbarWpf("treeexpand", _treeToolbarIconSize, _treeDarkMode)
        imgCollapseAll.Source = CargarIconoToolbarWpf("treecollapse", _treeToolbarIconSize, _treeDarkMode)
        imgShowAll.Source = CargarIconoToolbarWpf("treeshow", _treeToolbarIconSize, _treeDarkMode)
        imgHideAll.Source = CargarIconoToolbarWpf("treehide", _treeToolbarIconSize, _treeDarkMode)

        imgFiltroTodos.Source = CargarIconoToolbarWpf("totopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroLineas.Source = CargarIconoToolbarWpf("linopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroSuperficies.Source = CargarIconoToolbarWpf("supopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroPuntos.Source = CargarIconoToolbarWpf("ptsopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroNotas.Source = CargarIconoToolbarWpf("notaopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroTriangulos.Source = CargarIconoToolbarWpf("t3open", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroSondeos.Source = CargarIconoToolbarWpf("sonopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroBloques.Source = CargarIconoToolbarWpf("blkopen", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroCapas.Source = CargarIconoToolbarWpf("capa", _treeToolbarIconSize, _treeDarkMode)
        imgFiltroRasters.Source = CargarIconoToolbarWpf("ima_a", _treeToolbarIconSize, _treeDarkMode)
    End Sub
    ''' <summary>
    ''' One button both expands and collapses. If any visible root is collapsed, all roots are
    ''' expanded; if all are already expanded, all are collapsed. With no roots, nothing changes.
    ''' </summary>
    Private Sub BtnExpandCollapse_Click(sender As Object, e As RoutedEventArgs)
        Dim rootNodes As List(Of NodeVM) = GetVisibleRootNodes()

        Dim shouldExpand As Boolean = False
        If rootNodes.Count <> 0 Then shouldExpand = rootNodes.Any(Function(node) Not node.IsExpanded)
        For Each node As NodeVM In rootNodes
            node.IsExpanded = shouldExpand
        Next
    End Sub
    ''' <summary>
    ''' The requested size maps to a smaller icon size: 16 or 20 gives 16, 24 gives 20, 32 gives 24,
    ''' 48 gives 32, and any other value gives 16.
    ''' </summary>
    Public Sub AplicarConfiguracionToolbarArbol(iconSize As Integer, darkMode As Boolean)
        Select Case iconSize
            Case 16, 20
                _treeToolbarIconSize = 16
            Case 24
                _treeToolbarIconSize = 20
            Case 32
                _treeToolbarIconSize = 24
            Case 48
                _treeToolbarIconSize = 32
            Case Else
                _treeToolbarIconSize = 16
        End Select
        _treeDarkMode = darkMode
        ' The theme is pushed to the form of each open view pane, not only to the tree toolbar.
        For Each pane As ViewPane In _viewPanes
            pane.Form.AplicarTemaVisual(darkMode)
        Next

        ' Controls are resized to the new size before their icons are reloaded.
        ActualizarTamanoToolbarArbol()
        ActualizarIconosToolbarArbol()
    End Sub
    ''' <summary>
    ''' Each button is the icon size plus 6 pixels, so a 20-pixel icon sits in a 26-pixel button.
    ''' </summary>
    Private Sub ActualizarTamanoToolbarArbol()
        Dim iconPx As Double = _treeToolbarIconSize
        Dim btnPx As Double = iconPx + 6.0

        Dim images As Image() = {imgMoveUp, imgMoveDown, imgExpandAll, imgCollapseAll, imgShowAll, imgHideAll,
            imgFiltroTodos, imgFiltroLineas, imgFiltroSuperficies, imgFiltroPuntos, imgFiltroNotas, imgFiltroTriangulos,
            imgFiltroSondeos, imgFiltroBloques, imgFiltroCapas, imgFiltroRasters}

        For Each img As Image In images
            ' A null control is skipped, so a toolbar missing any of these controls is still
            ' resized without error.
            If img Is Nothing Then Continue For
            img.Width = iconPx
            img.Height = iconPx
        Next

        ' Only the command buttons and the filter radio buttons are sized here; their images were
        ' sized in the loop above.
        Dim buttons As Button() = {btnMoveUp, btnMoveDown, btnExpandAll, btnCollapseAll, btnShowAll, btnHideAll}
        For Each button As Button In buttons
            If button Is Nothing Then Continue For
            button.Width = btnPx
            button.Height = btnPx
        Next

        Dim radioButtons As RadioButton() = {btnFiltroTodos, btnFiltroLineas, btnFiltroSuperficies, btnFiltroPuntos, btnFiltroNotas, btnFiltroTriangulos, btnFiltroSondeos, btnFiltroBloques, btnFiltroCapas, btnFiltroRasters}
        For Each radio As RadioButton In radioButtons
            If radio Is Nothing Then Continue For
            radio.Width = btnPx
            radio.Height = btnPx
        Next
    End Sub
End Class
