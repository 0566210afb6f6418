' Manages selection in the entity tree of the drawing view and builds the option lists shown in
' its property dropdowns. Mouse handlers on tvEntidades set IsSelected on NodeVM items, with Shift
' ranges, Ctrl toggling and a deferred single selection so a multi-selection can be dragged. After
' each change the selection is pushed to the project as EntityRef values. BuildSelectionSummary
' groups the selected nodes by entity type, and the Can* checks read that summary to decide which
' menu actions apply. The mouse-down and mouse-up handlers share _pendingSingleSelection,
' _lastSelectedNode, _draggedNode and _dragStartPoint, so mouse-down must run before its matching
' mouse-up.
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GalvaRo
Imports GarmeRen
Imports GarmeRen.BlockReports
Imports GarmeRen.PitOptimizationStructures
Imports WpfRecMin.Dxf
Imports WpfRecMin.Labels
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization


Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ' -------------------------------------------------------------------------
    ' PROPIEDADES Y CAMPOS
    ' -------------------------------------------------------------------------

    Private Function CreateLineWidthOptions(currentWidth As Integer) As IEnumerable(Of PropOptionVM)
        ' Offers the fixed widths 1 to 10. A current width above 10 is added so the dropdown can
        ' still show it; for example 15 gives 1..10 then 15. A width of zero or below is not
        ' added.
        Dim widths As New List(Of Integer)
        For width As Integer = 1 To 10
            widths.Add(width)
        Next

        If currentWidth > 10 Then
            widths.Add(currentWidth)
        End If

        ' Distinct removes the duplicate when the current width already lies in 1..10, and sorting
        ' puts an added value at the end. Invariant culture keeps the labels free of locale
        ' formatting.
        Return widths.Distinct().
            OrderBy(Function(width) width).
            Select(Function(width) New PropOptionVM With {.Value = width, .DisplayName = width.ToString(System.Globalization.CultureInfo.InvariantCulture)}).
            ToList()
    End Function

    ' ---------------------------------------------------------------------------
    ' OPCIONES DE PROPIEDADES (Helpers)
    ' ---------------------------------------------------------------------------

    Private Function CreateLineTypeOptions() As IEnumerable(Of PropOptionVM)
        ' Values 0 to 6 are paired in order with translated line-style names, so the number stored
        ' on a group must match this order.
        Return {
            New PropOptionVM With {.Value = 0, .DisplayName = TranslateDrawView("LineStyle.Solid")},
            New PropOptionVM With {.Value = 1, .DisplayName = TranslateDrawView("LineStyle.Dash")},
            New PropOptionVM With {.Value = 2, .DisplayName = TranslateDrawView("LineStyle.Dot")},
            New PropOptionVM With {.Value = 3, .DisplayName = TranslateDrawView("LineStyle.DashDot")},
            New PropOptionVM With {.Value = 4, .DisplayName = TranslateDrawView("LineStyle.DashDotDot")},
            New PropOptionVM With {.Value = 5, .DisplayName = TranslateDrawView("LineStyle.Invisible")},
            New PropOptionVM With {.Value = 6, .DisplayName = TranslateDrawView("LineStyle.InsideSolid")}
        }
    End Function

    Private Function CreateFillOpacityOptions(currentOpacity As Integer) As IEnumerable(Of PropOptionVM)
        Dim opacities As New List(Of Integer)
        ' The base list is 10, 20 ... 100 percent. A current opacity from 1 to 100 that is not a
        ' multiple of ten is inserted in sorted order; for example 35 lands between 30 and 40.
        For value = 10 To 100 Step 10
            opacities.Add(value)
        Next
        ' Zero and values outside 1..100 are not added, so this list never offers 0 %.
        If currentOpacity >= 1 AndAlso currentOpacity <= 100 Then
            opacities.Add(currentOpacity)
        End If
        Return opacities.Distinct().OrderBy(Function(value) value).
            Select(Function(value) New PropOptionVM With {.Value = value, .DisplayName = value.ToString(System.Globalization.CultureInfo.InvariantCulture) & " %"}).ToList()
    End Function

    Private Function CreateTriangleEdgeWidthOptions(currentWidth As Single) As IEnumerable(Of PropOptionVM)
        Dim widths As New List(Of Integer)
        ' Unlike line width, this list starts at 0, and 0 is labelled with the translated no-edges
        ' text instead of a number.
        For width As Integer = 0 To 10 Step 1
            widths.Add(width)
        Next

        ' CInt rounds the Single to the nearest integer, with halves going to the even neighbour.
        ' So 12.5 becomes 12 and 10.4 becomes 10, which is already in the list and is not added
        ' again.
        Dim currentWidthValue As Integer = CInt(currentWidth)
        If currentWidthValue > 10 Then
            widths.Add(currentWidthValue)
        End If

        Return widths.Distinct().
            OrderBy(Function(width) width).
            Select(Function(width) New PropOptionVM With {
                .Value = width,
                .DisplayName = If(width = 0,
                                  TranslateDrawView("Value.NoEdges"),
                                  width.ToString(System.Globalization.CultureInfo.InvariantCulture))
            }).ToList()
    End Function

    Private Function CreateTextureOpacityOptions(currentOpacity As Integer) As IEnumerable(Of PropOptionVM)
        Dim opacities As New List(Of Integer)
        ' The texture list starts at 0 %, so a current value of 0 is accepted, whereas the
        ' fill-opacity list starts at 10.
        For value = 0 To 100 Step 10
            opacities.Add(value)
        Next
        If currentOpacity >= 0 AndAlso currentOpacity <= 100 Then
            opacities.Add(currentOpacity)
        End If
        Return opacities.Distinct().OrderBy(Function(value) value).
            Select(Function(value) New PropOptionVM With {.Value = value, .DisplayName = value.ToString(System.Globalization.CultureInfo.InvariantCulture) & " %"}).ToList()
    End Function

    Private Function CreateFillModeOptions() As IEnumerable(Of PropOptionVM)
        ' Values 0 to 7 map in order to translated fill-style names, so a stored fill mode must
        ' use the same numbering.
        Return {
            New PropOptionVM With {.Value = 0, .DisplayName = TranslateDrawView("FillStyle.Solid")},
            New PropOptionVM With {.Value = 1, .DisplayName = TranslateDrawView("FillStyle.Transparent")},
            New PropOptionVM With {.Value = 2, .DisplayName = TranslateDrawView("FillStyle.Horizontal")},
            New PropOptionVM With {.Value = 3, .DisplayName = TranslateDrawView("FillStyle.Vertical")},
            New PropOptionVM With {.Value = 4, .DisplayName = TranslateDrawView("FillStyle.UpwardDiagonal")},
            New PropOptionVM With {.Value = 5, .DisplayName = TranslateDrawView("FillStyle.DownwardDiagonal")},
            New PropOptionVM With {.Value = 6, .DisplayName = TranslateDrawView("FillStyle.Cross")},
            New PropOptionVM With {.Value = 7, .DisplayName = TranslateDrawView("FillStyle.DiagonalCross")}
        }
    End Function

    ''' <summary>
    ''' Indica si la vista 3D está activa (visible).
    ''' </summary>
    Public ReadOnly Property EstaEnVista3D As Boolean
        Get
            ' The 3D view counts as active only while View3D is Visible. Hidden and Collapsed both
            ' count as not active.
            Return View3D.Visibility = Visibility.Visible
        End Get
    End Property


    ''' <summary>
    ''' Stores the smoothing flag on View3D itself, so this control keeps no copy of its own.
    ''' </summary>
    Public Property SuavizadoActivo As Boolean
        Get
            Return View3D.SuavizadoActivo
        End Get
        Set(value As Boolean)
            View3D.SuavizadoActivo = value
            ' Rebuilds the 3D triangles only when the 3D view is showing. While it is hidden, only
            ' the flag changes.
            If View3D.Visibility = Visibility.Visible Then
                View3D.RefrescarTriangulos3D()
            End If
        End Set
    End Property

#Region "Funcionalidad de arbol de entidades"

    ' -------------------------------------------------------------------------
    ' PROPIEDADES DE SELECCIÓN
    ' -------------------------------------------------------------------------

    ''' <summary>Nodos seleccionados actualmente.</summary>
    Public ReadOnly Property SelectedNodes As IEnumerable(Of NodeVM)
        Get
            ' The query is lazy, so every enumeration walks the whole tree again. Callers that
            ' read it more than once should materialize it first.
            Return GetAllNodes(RootNodes).Where(Function(n) n.IsSelected)
        End Get
    End Property

    Private Function BuildSelectionSummary() As TreeSelectionSummary
        ' Takes one snapshot of the selection so that the count and all per-type lists come from
        ' the same tree walk.
        Dim selectedList = SelectedNodes.ToList()

        Dim summary As New TreeSelectionSummary With {
            .Count = selectedList.Count,
            .SelectedNodes = selectedList
        }

        ' Each per-type list holds only the selected nodes of that TipoEntidad. Selected nodes of
        ' other types appear in SelectedNodes and Count but in none of these lists.
        summary.Puntos = selectedList.Where(Function(n) n.Tipo = TipoEntidad.Punto).ToList()
        summary.Superficies = selectedList.Where(Function(n) n.Tipo = TipoEntidad.Superficie).ToList()
        summary.Triangulos = selectedList.Where(Function(n) n.Tipo = TipoEntidad.Triangulo).ToList()
        summary.Rasters = selectedList.Where(Function(n) n.Tipo = TipoEntidad.Imagen).ToList()

        Return summary
    End Function

    ' -------------------------------------------------------------------------
    ' VISIBILIDAD DE MENÚS
    ' -------------------------------------------------------------------------

    Private Function CanApplyTexture(summary As TreeSelectionSummary) As Boolean
        If summary Is Nothing Then Return False
        If Not summary.HasTriangulos Then Return False
        If Not summary.HasRasters Then Return False
        ' Texturing needs at least one selected triangle group and exactly one selected raster.
        ' Two selected images disable the action.
        If summary.Rasters.Count <> 1 Then Return False
        Return True
    End Function

    Private Function CanMergeSelectedEntities(summary As TreeSelectionSummary) As Boolean
        If summary Is Nothing Then Return False
        ' Merging needs at least two selected nodes, all of the same type, and that type must be
        ' one of the five listed kinds. CtxFusionar_Click repeats these checks and also requires
        ' two distinct group indexes.
        If summary.Count < 2 Then Return False

        Dim nodes = summary.SelectedNodes
        If nodes Is Nothing OrElse nodes.Count < 2 Then Return False

        Dim tipo = nodes(0).Tipo
        If nodes.Any(Function(n) n.Tipo <> tipo) Then Return False

        Select Case tipo
            Case TipoEntidad.Linea,
             TipoEntidad.Punto,
             TipoEntidad.Superficie,
             TipoEntidad.Triangulo,
             TipoEntidad.Sondeo
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function CanTriangulatePoints(summary As TreeSelectionSummary) As Boolean
        If summary Is Nothing Then Return False
        ' Triangulation is offered only when the selection is exactly one node and that node is a
        ' point group.
        Return summary.Count = 1 AndAlso summary.HasPuntos
    End Function

    Private Function CanTriangulateSurface(summary As TreeSelectionSummary) As Boolean
        If summary Is Nothing Then Return False
        Return summary.Count = 1 AndAlso summary.HasSuperficies
    End Function

    Private Function CanRemoveTexture(summary As TreeSelectionSummary) As Boolean
        If summary Is Nothing Then Return False
        If Not summary.HasTriangulos Then Return False
        ' Without a loaded project there is no group data to inspect for texture layers.
        If _proyecto Is Nothing Then Return False

        For Each node In summary.Triangulos
            ' Node indexes outside the project's triangle group list are skipped, not treated as
            ' errors.
            If node.GroupIndex < 0 OrElse node.GroupIndex >= _proyecto.Triangulos.Groups.Count Then Continue For

            Dim triGroup = _proyecto.Triangulos.Groups(node.GroupIndex)
            If triGroup Is Nothing Then Continue For

            ' EnsureTextureLayers is called before TextureLayers is read. The loop returns True at
            ' the first selected group that has at least one layer.
            triGroup.EnsureTextureLayers()
            If triGroup.TextureLayers IsNot Nothing AndAlso triGroup.TextureLayers.Count > 0 Then Return True
        Next

        Return False
    End Function

    Private Sub SetMenuItemVisible(mi As MenuItem, visible As Boolean)
        If mi Is Nothing Then Exit Sub
        ' Collapsed is used instead of Hidden, so a hidden item takes no space in the menu.
        mi.Visibility = If(visible, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub SetSeparatorVisible(sep As Separator, visible As Boolean)
        If sep Is Nothing Then Exit Sub
        sep.Visibility = If(visible, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Obtiene el número de decimales configurado en un campo de assay del grupo.
    ''' </summary>
    Private Function GetSondeoAssayDecimals(group As SondeoGroup, fieldName As String) As Integer
        ' Falls back to 3 decimals when the group, its assay fields or the named field is missing.
        If group Is Nothing OrElse group.AssayFields Is Nothing Then Return 3
        Dim f = group.AssayFields.FirstOrDefault(Function(x) x.Name = fieldName)
        If f Is Nothing Then Return 3
        ' Clamps the configured count to 0..10; for example 12 gives 10 and -1 gives 0.
        Return Math.Max(0, Math.Min(10, f.NumDecimals))
    End Function

    ' -------------------------------------------------------------------------
    ' GESTIÓN DE ÁRBOL
    ' -------------------------------------------------------------------------

    Private Function GetAllNodes(nodes As IEnumerable(Of Object)) As List(Of NodeVM)
        ' Flattens the tree depth-first in pre-order, so each parent comes before its children.
        ' Items that are not NodeVM are skipped along with everything below them.
        Dim allNodes As New List(Of NodeVM)
        For Each node In nodes
            Dim nodeItem = TryCast(node, NodeVM)
            If nodeItem IsNot Nothing Then
                allNodes.Add(nodeItem)
                If nodeItem.Children IsNot Nothing AndAlso nodeItem.Children.Count > 0 Then
                    allNodes.AddRange(GetAllNodes(nodeItem.Children))
                End If
            End If
        Next
        Return allNodes
    End Function

    Private Sub SincronizarSeleccionProyectoDesdeArbol()
        ' Rebuilds the project's selection from the tree. With no project loaded, nothing is
        ' synchronized.
        If _proyecto Is Nothing Then Exit Sub

        Dim selection As New List(Of EntityRef)
        For Each n In SelectedNodes
            ' Nodes with a negative GroupIndex are left out, so only nodes tied to a project group
            ' reach SetSelection.
            If n IsNot Nothing AndAlso n.GroupIndex >= 0 Then
                selection.Add(New EntityRef With {.Tipo = n.Tipo, .GroupIndex = n.GroupIndex})
            End If
        Next

        _proyecto.SetSelection(selection)
    End Sub

    ''' <summary>Nodos raíz visibles teniendo en cuenta el filtro activo.</summary>
    Private Function GetVisibleRootNodes() As List(Of NodeVM)
        ' With no type filter, every root node is visible. With a filter, only the roots of that
        ' type are visible.
        If Not _tipoFiltroArbol.HasValue Then
            Return New List(Of NodeVM)(RootNodes)
        End If
        Dim t = _tipoFiltroArbol.Value
        Return RootNodes.Where(Function(node) node.Tipo = t).ToList()
    End Function

    Private Sub SelectRange(fromNode As NodeVM, toNode As NodeVM)
        ' Limitamos el rango a los nodos visibles para evitar seleccionar
        ' entidades de otros tipos que el usuario tiene ocultos en el árbol.
        Dim visibleNodes = GetVisibleRootNodes()
        ' Indexes come from the visible root list only, so a child node gives -1 and the range
        ' selection is dropped without changing anything.
        Dim fromIndex = visibleNodes.IndexOf(fromNode)
        Dim toIndex = visibleNodes.IndexOf(toNode)

        If fromIndex < 0 OrElse toIndex < 0 Then Exit Sub

        ' Swaps the indexes so the range also works when Shift-clicking above the anchor.
        If fromIndex > toIndex Then
            Dim temp = fromIndex
            fromIndex = toIndex
            toIndex = temp
        End If

        ' The whole tree is cleared, including nodes hidden by the filter, so the range replaces
        ' the selection instead of extending it.
        ClearSelection()

        For i = fromIndex To toIndex
            visibleNodes(i).IsSelected = True
        Next
    End Sub


    Private Sub SelectRange_antes(fromNode As NodeVM, toNode As NodeVM)
        ' This variant searches the flattened tree, so its range can span child nodes and nodes of
        ' any type.
        Dim allNodes = GetAllNodes(RootNodes)
        Dim fromIndex = allNodes.IndexOf(fromNode)
        Dim toIndex = allNodes.IndexOf(toNode)

        If fromIndex < 0 OrElse toIndex < 0 Then Exit Sub

        If fromIndex > toIndex Then
            Dim temp = fromIndex
            fromIndex = toIndex
            toIndex = temp
        End If

        ClearSelection()

        For i = fromIndex To toIndex
            allNodes(i).IsSelected = True
        Next
    End Sub

    Private Sub ClearSelection()
        ' Clears IsSelected on every node at every depth without pushing anything to the project.
        ' Callers synchronize afterwards.
        For Each node In GetAllNodes(RootNodes)
            node.IsSelected = False
        Next
    End Sub

    ' -------------------------------------------------------------------------
    ' DRAG AND DROP
    ' -------------------------------------------------------------------------

    ' -------------------------------------------------------------------------
    ' MANEJADORES DE EVENTOS DEL ÁRBOL
    ' -------------------------------------------------------------------------

    ' Nodo que recibe un click sencillo cuando ya formaba parte de una
    ' selección múltiple. Se deja pendiente hasta MouseUp para permitir
    ' iniciar arrastre sin colapsar inmediatamente la selección.

    Private Sub tvEntidades_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        ' A pending single selection left over from an earlier click is discarded before this
        ' click is processed.
        _pendingSingleSelection = Nothing

        Dim src As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If src Is Nothing Then Exit Sub

        ' 1. Verificar si se hizo clic en la barra de desplazamiento (ScrollBar)
        Dim sb As System.Windows.Controls.Primitives.ScrollBar = FindAncestor(Of System.Windows.Controls.Primitives.ScrollBar)(src)
        ' Each early exit below leaves the event unhandled so the control under the cursor gets
        ' the click. Each one also clears _draggedNode so no drag starts from that control.
        If sb IsNot Nothing Then
            _draggedNode = Nothing
            Exit Sub ' Dejar que el evento pase para el scroll
        End If

        ' 2. Verificar si se hizo clic en un botón de cabecera (Header de columna)
        Dim tb As System.Windows.Controls.Primitives.ToggleButton = FindAncestor(Of System.Windows.Controls.Primitives.ToggleButton)(src)
        If tb IsNot Nothing Then
            _draggedNode = Nothing
            Exit Sub ' Dejar que el evento pase para el clic de cabecera
        End If

        ' 3. Verificar si se hizo doble clic en un TextBlock (para edición en línea)
        Dim textBlockAncestor As TextBlock = FindAncestor(Of TextBlock)(src)
        If textBlockAncestor IsNot Nothing Then
            ' A single click on a TextBlock falls through to selection. Only a double click is
            ' handed on to the TextBlock.
            If e.ClickCount = 2 Then
                _draggedNode = Nothing
                Exit Sub ' Dejar que el evento pase para el doble click
            End If
        End If

        ' 4. Verificar si se hizo clic directamente en un CheckBox (Visible, Active)
        ' o TextBox (Label, Size, etc.). Para clics en otros elementos de la fila
        ' (color, grosor, relleno, patrón), procesamos la selección y el drag.
        Dim checkBoxAncestor As System.Windows.Controls.CheckBox = FindAncestor(Of System.Windows.Controls.CheckBox)(src)
        If checkBoxAncestor IsNot Nothing Then
            _draggedNode = Nothing
            Exit Sub
        End If

        Dim textBoxAncestor As System.Windows.Controls.TextBox = FindAncestor(Of System.Windows.Controls.TextBox)(src)
        If textBoxAncestor IsNot Nothing Then
            _draggedNode = Nothing
            Exit Sub
        End If

        ' Verificar si se hizo clic en un ComboBox representando un menú desplegable
        Dim comboBoxAncestor As System.Windows.Controls.ComboBox = FindAncestor(Of System.Windows.Controls.ComboBox)(src)
        If comboBoxAncestor IsNot Nothing Then
            _draggedNode = Nothing
            Exit Sub
        End If

        ' 4.5. Verificar si se hizo clic en un Border de Swatch de color para evitar que la selección del arbol interfiera
        Dim swatchBorder As System.Windows.Controls.Border = FindAncestor(Of System.Windows.Controls.Border)(src)
        ' A Border exits early only when SwatchHelper marks it as a color swatch. Ordinary borders
        ' in the row fall through to selection.
        If swatchBorder IsNot Nothing AndAlso SwatchHelper.GetIsColorSwatch(swatchBorder) Then
            _draggedNode = Nothing
            Exit Sub
        End If

        ' 5. No se hizo clic en ningún elemento interactivo, proceder con la selección
        Dim item As TreeViewItem = FindAncestor(Of TreeViewItem)(src)
        ' A click outside any tree item is treated as a click on the empty background.
        If item Is Nothing Then
            ' Clic en área de fondo limpia selección.
            LimpiarSeleccionActual()
            e.Handled = True
            Exit Sub
        End If

        Dim node As NodeVM = TryCast(item.DataContext, NodeVM)
        If node Is Nothing Then
            _draggedNode = Nothing
            Exit Sub
        End If

        Dim isCtrl As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
        Dim isShift As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift

        ' Shift takes priority over Ctrl. Without an anchor node, Shift only adds the clicked node
        ' without clearing the rest.
        If isShift Then
            If _lastSelectedNode IsNot Nothing Then
                SelectRange(_lastSelectedNode, node)
            Else
                node.IsSelected = True
            End If
        ElseIf isCtrl Then
            ' Ctrl toggles the clicked node and leaves the other nodes as they are.
            node.IsSelected = Not node.IsSelected
        Else
            ' Regla WinForms:
            '   - Si el nodo ya estaba seleccionado y forma parte de una selección
            '     múltiple, se mantiene la selección para permitir arrastrar el grupo.
            '     La selección única se aplicará en MouseUp si no hay arrastre.
            '   - En cualquier otro caso, el nodo se selecciona de forma exclusiva
            '     y se cancela cualquier selección previa.
            If node.IsSelected AndAlso SelectedNodes.Count > 1 Then
                ' El nodo ya estaba seleccionado como parte de una selección
                ' múltiple. Mantenemos la selección actual para permitir que el
                ' usuario pueda iniciar un arrastre del grupo sin perderla.
                ' Dejamos pendiente la selección única y la ejecutamos en
                ' MouseUp si no hubo arrastre.
                _pendingSingleSelection = node
            Else
                ' Selección exclusiva inmediata.
                ClearSelection()
                node.IsSelected = True
            End If
        End If

        ' The range anchor moves only when the selection was actually applied. A deferred click
        ' keeps the previous anchor until mouse-up.
        If _pendingSingleSelection Is Nothing Then
            _lastSelectedNode = node
        End If

        ClearEditing(node)
        SincronizarSeleccionProyectoDesdeArbol()

        ' If editing is still active after ClearEditing, no drag is armed and the event is not
        ' marked handled, so the editor keeps receiving input.
        If IsAnyEditing() Then
            _pendingSingleSelection = Nothing
            _draggedNode = Nothing
            Exit Sub
        End If

        ' The press position is stored in tree coordinates along with the pressed node. Marking
        ' the event handled stops the TreeView from running its own selection.
        _dragStartPoint = e.GetPosition(tvEntidades)
        _draggedNode = node
        e.Handled = True

    End Sub

    Private Sub tvEntidades_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Si se pulsó sobre un nodo que ya formaba parte de una selección
        ' múltiple y el usuario no inició un arrastre, colapsamos la
        ' selección a ese único nodo, replicando el comportamiento WinForms.
        If _pendingSingleSelection IsNot Nothing Then
            ' Collapses the selection to the deferred node, makes it the anchor and synchronizes
            ' the project. This happens only when _pendingSingleSelection is still set at
            ' mouse-up.
            Dim nodo = _pendingSingleSelection
            ClearSelection()
            nodo.IsSelected = True
            _lastSelectedNode = nodo
            SincronizarSeleccionProyectoDesdeArbol()
        End If
        ' Both fields are reset on every mouse-up, so a pending selection or drag never carries
        ' over to the next click.
        _pendingSingleSelection = Nothing
        _draggedNode = Nothing
    End Sub

    Private Function FormatSondeoAssayValue(group As SondeoGroup, fieldName As String, value As Double) As String
        Dim decimals As Integer = 3
        Dim unit As String = ""

        If group IsNot Nothing AndAlso group.AssayFields IsNot Nothing Then
            Dim f = group.AssayFields.FirstOrDefault(Function(x) x.Name = fieldName)
            If f IsNot Nothing Then
                decimals = Math.Max(0, Math.Min(10, f.NumDecimals))
                unit = (If(f.Unit, "")).Trim()
            End If
        End If

        Dim fmt As String
        If decimals = 0 Then
            fmt = "0"
        Else
            ' With "#" placeholders, trailing zeros are dropped. With 3 decimals, 1.5 shows as
            ' "1.5" and 2.0 shows as "2".
            fmt = "0." & New String("#"c, decimals)
        End If

        ' Uses the current culture, so the decimal separator follows the user's locale. A
        ' non-empty trimmed unit is appended after a space.
        Dim txt = value.ToString(fmt, System.Globalization.CultureInfo.CurrentCulture)
        If unit <> "" Then txt &= " " & unit
        Return txt
    End Function

    Private Function FindAncestor(Of T As DependencyObject)(current As DependencyObject) As T
        ' Checks the starting element itself first, then walks up through VisualTreeHelper
        ' parents. Returns Nothing if no element of type T is found before the root.
        While current IsNot Nothing
            Dim ancestor = TryCast(current, T)
            If ancestor IsNot Nothing Then Return ancestor
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    Private Sub tvEntidades_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' 1. Resetear selección pendiente (WinForms style)
        _pendingSingleSelection = Nothing

        Dim src As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If src Is Nothing Then Exit Sub

        Dim item As TreeViewItem = FindAncestor(Of TreeViewItem)(src)
        If item Is Nothing Then Exit Sub

        Dim node As NodeVM = TryCast(item.DataContext, NodeVM)
        If node Is Nothing Then Exit Sub

        ' WinForms style selection: If the item is not selected, select only it. Otherwise, keep selection.
        If Not node.IsSelected Then
            ClearSelection()
            node.IsSelected = True
        End If

        SincronizarSeleccionProyectoDesdeArbol()
        e.Handled = True
    End Sub


#End Region

#Region "Contextual menu"

    Private Sub CtxFusionar_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        ' Los IDs de grupo se toman de los nodos seleccionados directamente.
        Dim selNodes = SelectedNodes.ToList()
        ' The selection is read again here instead of trusting the menu state, and the type rules
        ' from CanMergeSelectedEntities are checked again before the command is built.
        If selNodes.Count < 2 Then Exit Sub

        Dim first = selNodes(0)
        If first Is Nothing Then Exit Sub

        Dim tipo As GarmeRen.TipoEntidad = first.Tipo
        Select Case tipo
            Case GarmeRen.TipoEntidad.Linea _
                , GarmeRen.TipoEntidad.Punto _
                , GarmeRen.TipoEntidad.Superficie _
                , GarmeRen.TipoEntidad.Triangulo _
                , GarmeRen.TipoEntidad.Sondeo
                ' ok
            Case Else
                Exit Sub
        End Select

        ' Todos deben ser del mismo tipo
        If selNodes.Any(Function(n) n.Tipo <> tipo) Then Exit Sub

        ' Several nodes may share one group index. For example, two nodes of group 4 give the
        ' single id 4, and the merge is then abandoned.
        Dim ids = selNodes.
            Select(Function(node) node.GroupIndex).
            Distinct().
            ToList()

        If ids.Count < 2 Then Exit Sub

        Dim cmd As New MelviLor.MergeEntityGroupsCommand(_proyecto, tipo, ids, TranslateDrawView("Command.MergeEntities"))
        ' The merge runs through the project's command executor with a translated label.
        _proyecto.EjecutarComando(cmd)

        Dim win = TryCast(Window.GetWindow(Me), MainWindow)
        ' The refresh runs only when the hosting window is a MainWindow. Otherwise the
        ' null-conditional call skips it.
        win?.PostImportRefresh(Me)
    End Sub


    Private Sub CtxActivar_Click(sender As Object, e As RoutedEventArgs)
        ' Passes a getter and setter for each group's Active flag, the target value True and a
        ' translated command label to ChangeSelectedGroupsProperty.
        ChangeSelectedGroupsProperty(Of Boolean)(
            Function(group) group.Active,
            Sub(group, value) group.Active = value,
            True,
            TranslateDrawView("Command.ActivateEntities")
        )
    End Sub

    Private Sub CtxDesactivar_Click(sender As Object, e As RoutedEventArgs)
        ' Same shape as the activate handler, with False as the target value for Active and its
        ' own translated label.
        ChangeSelectedGroupsProperty(Of Boolean)(
            Function(group) group.Active,
            Sub(group, value) group.Active = value,
            False,
            TranslateDrawView("Command.DeactivateEntities")
        )
    End Sub

    Private Sub CtxInvisible_Click(sender As Object, e As RoutedEventArgs)
        ' Passes the Visible flag's getter and setter with False as the target value. No handler
        ' in this part sets Visible back to True.
        ChangeSelectedGroupsProperty(Of Boolean)(
            Function(group) group.Visible,
            Sub(group, value) group.Visible = value,
            False,
            TranslateDrawView("Command.HideEntities")
        )
    End Sub
#End Region

End Class
