' Keeps the entity tree in step with the project's draw items and switches the control between its
' 2D and 3D views. RebuildTreeFromProyecto and AñadirEntidadNuevaAlArbol turn each non-deleted
' DrawItem into a NodeVM through CrearNodeDesdeDrawItem, which wires the node's callbacks back to
' the model. Dragging selected nodes packs them into a DataObject, and dropping them on another
' node reorders _proyecto's draw list and registers an undoable command. Title and numeric editors
' commit on Enter or focus loss and restore on Escape. MostrarVista2D and MostrarVista3D cancel
' the hidden view's pending interactions before they swap visibility.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Numerics
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GalvaRo.BlockModels
Imports GalvaRo.BlockModels.Estimation
Imports RMFreeCore.Configuration
Imports GarmeRen
Imports DalleTo.Utilitats

Imports System.Windows.Forms.DataVisualization
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class DrawViewWinForms
    Inherits UserControl

#Region "Rellenado de mallas.  DEFINO VARIABLES Y TIMER"
    ''' <summary>
    ''' Dispatcher timer with a one-second interval; DispatcherTimer ticks on the UI thread, so its
    ''' handlers can touch controls directly.
    ''' </summary>
    Private ReadOnly _calculationTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
#End Region

#Region "2D: Funciones de entrada para hacer cada cosa"


#End Region

#Region "3D: Funciones de entrada para hacer cada cosa"



#End Region

#Region "Gestión de vistas simultaneas (1 o 2 vistas)"
    ' ─── Colección de panes ────────────────────────────────────────────
    Private ReadOnly _viewPanes As New List(Of ViewPane)()
    Private _viewPaneCount As Integer = 1
    Private ReadOnly _twoViewPanes As New List(Of ViewPane)()  ' hasta 2 simultáneos

#End Region

#Region "CONFIGURACIÓN DEL ASPECTO GRÁFICO"
    ''' <summary>
    ''' Background colours are kept as System.Drawing ARGB integers, one for 2D and one for 3D, and
    ''' both start as WhiteSmoke.
    ''' </summary>
    Private _multiBackground2D As Integer = System.Drawing.Color.WhiteSmoke.ToArgb()
    Private _multiBackground3D As Integer = System.Drawing.Color.WhiteSmoke.ToArgb()

    Private _noteAppearancePreferences As New NoteAppearancePreferences(Nothing)
#End Region

#Region "Pitoptimization"
    ''' <summary>
    ''' Second one-second dispatcher timer, separate from _calculationTimer.
    ''' </summary>
    Private ReadOnly _pitTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
#End Region

#Region "Acceso a la configuración de novedades"
    Private ReadOnly _sondeoAppearancePreferences As New SondeoAppearancePreferences(Nothing)
#End Region

#Region "Árbol de entidades"


''' <summary>
''' Starting at DateTime.MinValue makes any first click look far older than any double-click
''' interval.
''' </summary>
Private _lastClickTime As DateTime = DateTime.MinValue
Private _treeVisible As Boolean = True
''' <summary>
''' Copied into each NodeVM when it is built, so a change reaches existing nodes only after the tree
''' is rebuilt.
''' </summary>
Private _showActiveInTree As Boolean = False
#End Region

#Region "Control de propiedades BLOCK"
    Private ReadOnly _blockFieldReloadTokens As New Dictionary(Of Integer, CancellationTokenSource)
    Private ReadOnly _blockGroupsUpdating As New HashSet(Of Integer)
    Private ReadOnly _triangleGroupsUpdating As New HashSet(Of Integer)
    Private _restoringTreeState As Integer = 0
    ''' <summary>
    ''' Read by MostrarVista3D, which reloads the project into View3D when this is True and then
    ''' clears it.
    ''' </summary>
    Private _view3DNeedsRefresh As Boolean = False

#End Region

    Private _rasterTextureSourceAction As RasterTextureSourceAction = RasterTextureSourceAction.Ask
    Private _treeDarkMode As Boolean = False
    Private _treeToolbarIconSize As Integer = 16
    Private _bulkTreeExpansion As Boolean = False

    ''' <summary>
    ''' A drag starts only while the left button is held and _draggedNode is already set; this
    ''' handler only clears _draggedNode and never sets it.
    ''' </summary>
    Private Sub tvEntidades_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' Solo arranque de drag si presionas botón izquierdo Y ya tienes un nodo en _draggedNode
        If e.LeftButton = MouseButtonState.Pressed AndAlso _draggedNode IsNot Nothing Then
            ' No arrancar drag si hay texto editándose
            If IsAnyEditing() Then
                ' Clearing _draggedNode stops later moves in the same press from starting a drag
                ' while a title editor is open.
                _draggedNode = Nothing
                Exit Sub
            End If

            ' Verifica que movió suficiente para arrancar drag
            Dim pos = e.GetPosition(tvEntidades)
            ' AndAlso means the handler returns only when movement on both axes is under the
            ' system threshold; exceeding it on either axis starts the drag.
            If Math.Abs(pos.X - _dragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
           Math.Abs(pos.Y - _dragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance Then
                Exit Sub
            End If

            ' Usa la selección múltiple.
            Dim selected = SelectedNodes.ToList()
            If selected.Count = 0 Then
                _draggedNode = Nothing
                Exit Sub
            End If

            ' Each key is built from Tipo and GroupIndex, the same pair tvEntidades_Drop and
            ' SelectByKey use to identify an item.
            Dim keys = selected.Select(Function(n) New EntityKey(n.Tipo, n.GroupIndex, "")).ToList()
            Dim data As New DataObject()
            ' This list format is the one tvEntidades_DragOver and tvEntidades_Drop accept; the
            ' EntityDragData format below carries the project and keys for other drop targets.
            data.SetData(GetType(List(Of NodeVM)), selected) ' conserva el soporte existente de interacción de nodos
            data.SetData(EntityDragData.EntityDragFormat, New EntityDragData(_proyecto, keys))

            ' WPF's DoDragDrop does not return until the drag ends, so _draggedNode is cleared
            ' only after the drop has been handled.
            DragDrop.DoDragDrop(tvEntidades, data, DragDropEffects.Copy Or DragDropEffects.Move)
            _draggedNode = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Accepts a single NodeVM or a List(Of NodeVM) and always reports Move, even though the source
    ''' allows Copy; a drag carrying only EntityDragData is refused here.
    ''' </summary>
    Private Sub tvEntidades_DragOver(sender As Object, e As System.Windows.DragEventArgs)
        ' Permitir si el data es un NodeVM o una lista de NodeVM
        If Not (e.Data.GetDataPresent(GetType(NodeVM)) OrElse e.Data.GetDataPresent(GetType(List(Of NodeVM)))) Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Exit Sub
        End If
        e.Effects = DragDropEffects.Move
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Reorders the project's draw list so the dragged items land at the position of the node under
    ''' the cursor, and records one undoable command for the whole drop.
    ''' </summary>
    Private Sub tvEntidades_Drop(sender As Object, e As System.Windows.DragEventArgs)
        If _proyecto Is Nothing Then Exit Sub

        Dim draggedNodes As New List(Of NodeVM)()

        If e.Data.GetDataPresent(GetType(List(Of NodeVM))) Then
            draggedNodes = CType(e.Data.GetData(GetType(List(Of NodeVM))), List(Of NodeVM))
        ElseIf e.Data.GetDataPresent(GetType(NodeVM)) Then
            draggedNodes.Add(CType(e.Data.GetData(GetType(NodeVM)), NodeVM))
        Else
            Exit Sub
        End If

        If draggedNodes.Count = 0 Then Exit Sub

        ' The target is found by hit-testing at the drop point; a drop on empty tree space changes
        ' nothing.
        Dim targetNode = GetNodeUnderMouse(e.GetPosition(tvEntidades))
        If targetNode Is Nothing Then
            _draggedNode = Nothing
            Exit Sub
        End If

        ' The order snapshot is taken before any move so the command can restore it.
        Dim oldOrder = _proyecto.GetDrawOrderSnapshot()
        Dim items = _proyecto.GetDrawItemsOrdered()
        Dim targetIndex = items.FindIndex(Function(d) d.Key.Tipo = targetNode.Tipo AndAlso d.Key.GroupIndex = targetNode.GroupIndex)
        If targetIndex < 0 Then
            _draggedNode = Nothing
            Exit Sub
        End If

        ' After each move the list is fetched again and the target's index is looked up anew,
        ' because the move shifts positions; the index is then advanced by one so the next dragged
        ' item goes after the previous one.
        For Each dragged In draggedNodes
            ' Dropping a node onto itself is skipped, while the other selected nodes are still
            ' moved.
            If ReferenceEquals(dragged, targetNode) Then Continue For
            Dim draggedIndex = items.FindIndex(Function(d) d.Key.Tipo = dragged.Tipo AndAlso d.Key.GroupIndex = dragged.GroupIndex)
            If draggedIndex < 0 Then Continue For
            _proyecto.MoveDrawItem(draggedIndex, targetIndex)
            items = _proyecto.GetDrawItemsOrdered()
            targetIndex = items.FindIndex(Function(d) d.Key.Tipo = targetNode.Tipo AndAlso d.Key.GroupIndex = targetNode.GroupIndex)
            If targetIndex < 0 Then Exit For ' safety
            ' Clamped to the last index; with 4 items and the target at index 3, Min(3, 3 + 1)
            ' keeps 3.
            targetIndex = Math.Min(items.Count - 1, targetIndex + 1)
        Next

        Dim newOrder = _proyecto.GetDrawOrderSnapshot()
        _draggedNode = Nothing
        ' Comparing the snapshots means a drop that leaves the order unchanged creates no undo
        ' entry and no change notification.
        If ProyectoGeom.DrawOrdersEqual(oldOrder, newOrder) Then Exit Sub

        ' The moves have already been applied, so the command is only registered here and not run
        ' again; NotificarCambioOrdenDibujo follows so views redraw in the new order.
        Dim cmd = New DrawOrderChangeCommand(_proyecto, oldOrder, newOrder,
                                             TranslateDrawView("Command.ReorderEntities"))
        _proyecto.RegistrarComandoEjecutado(cmd)
        _proyecto.NotificarCambioOrdenDibujo()
    End Sub

    ''' <summary>
    ''' Replaces the selection with the single matching root node.
    ''' </summary>
    Private Sub RestaurarSeleccion(tipo As TipoEntidad, groupIndex As Integer)
        ClearSelection()
        SelectByKey(tipo, groupIndex)
    End Sub

    ''' <summary>
    ''' Does not clear first, so the given nodes are added to whatever is already selected.
    ''' </summary>
    Private Sub RestaurarSeleccionMultiple(nodes As List(Of NodeVM))
        For Each node In nodes
            SelectByKey(node.Tipo, node.GroupIndex)
        Next
    End Sub

    ''' <summary>
    ''' Checks every node returned by GetAllNodes for RootNodes, not just the top level.
    ''' </summary>
    Private Function IsAnyEditing() As Boolean
        Return GetAllNodes(RootNodes).Any(Function(n) n.IsEditing)
    End Function

    ''' <summary>
    ''' Searches only the top-level RootNodes and selects the first match; a key with no matching
    ''' root node selects nothing.
    ''' </summary>
    Private Sub SelectByKey(tipo As TipoEntidad, groupIndex As Integer)
        For Each node In RootNodes
            If node.Tipo = tipo AndAlso node.GroupIndex = groupIndex Then
                node.IsSelected = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the hit element to the first FrameworkElement whose
    ''' DataContext is a NodeVM, so a hit on an icon or text inside a tree row resolves to that
    ''' row's node; it returns Nothing over empty space.
    ''' </summary>
    Private Function GetNodeUnderMouse(pos As Point) As NodeVM
        Dim dep = tvEntidades.InputHitTest(pos)
        While dep IsNot Nothing
            Dim fe = TryCast(dep, FrameworkElement)
            If fe IsNot Nothing AndAlso TypeOf fe.DataContext Is NodeVM Then
                Return CType(fe.DataContext, NodeVM)
            End If
            dep = CType(System.Windows.Media.VisualTreeHelper.GetParent(CType(dep, DependencyObject)), IInputElement)
        End While
        Return Nothing
    End Function

    Public ReadOnly Property Frm As MelviLor.FrmDraw
        Get
            Return _frm
        End Get
    End Property

    Public ReadOnly Property Proyecto As MelviLor.ProyectoGeom
        Get
            Return _proyecto
        End Get
    End Property

    ''' <summary>
    ''' InitializeComponent must come first so named controls such as Host2D exist before handlers
    ''' are attached.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        InitializePitTracking()
        InitializeCalculationTracking()

        ' The filter is set on the default view of RootNodes, which is shared by controls bound
        ' straight to that collection, so FiltrarNodoArbol decides which nodes the tree shows.
        _treeNodesView = CollectionViewSource.GetDefaultView(RootNodes)
        _treeNodesView.Filter = AddressOf FiltrarNodoArbol

        ApplyLocalization()

        ' Add any initialization after the InitializeComponent() call.

        AddHandler Loaded, AddressOf DrawViewWinForms_Loaded
        AddHandler Host2D.SizeChanged, AddressOf Host2D_SizeChanged
        ' Binding to Me lets the XAML bind to properties of this control, such as RootNodes.
        Me.DataContext = Me

        ' A WinForms Panel docked to fill is hosted in Host2D as the surface for the 2D view.
        _panel = New System.Windows.Forms.Panel() With {.Dock = System.Windows.Forms.DockStyle.Fill}

        Host2D.Child = _panel

    End Sub

    ''' <summary>
    ''' Pending 3D actions (section drawing, note placement, vertex selection) are cancelled before
    ''' the 3D view is hidden so none stays active out of sight.
    ''' </summary>
    Public Sub MostrarVista2D()
        View3D.CancelSectionDrawing3D()
        View3D.CancelNotePlacement()
        View3D.CancelBenchedSurfaceVertexSelection(True)

        Host2D.Visibility = Visibility.Visible
        View3D.Visibility = Visibility.Collapsed

        ' SyncPaneSelector is queued on the dispatcher, so it runs after the visibility change has
        ' been processed.
        Dispatcher.BeginInvoke(
        New Action(AddressOf SyncPaneSelector))
    End Sub

    ''' <summary>
    ''' The 2D form's tools are cancelled through null-conditional calls, so this also works when
    ''' _frm is Nothing.
    ''' </summary>
    Public Sub MostrarVista3D()
        _frm?.CancelSectionDrawing()
        _frm?.CancelNotePlacement()
        _frm?.EndLinearGeometry(True)
        _frm?.CancelBenchedSurfaceVertexSelection(True)

        Host2D.Visibility = Visibility.Collapsed
        View3D.Visibility = Visibility.Visible

        ' Carga retardada de la vista 3D del pane activo.
        If _activePane IsNot Nothing AndAlso Not _activePane.ThreeDReady Then
            View3D.SetProyecto(_proyecto)
            _activePane.ThreeDReady = True
        End If

        Dispatcher.BeginInvoke(
        New Action(AddressOf SyncPaneSelector))

        ' Refrescar 3D solo si el proyecto cambió mientras estaba oculto
        If _view3DNeedsRefresh Then
            View3D.SetProyecto(_proyecto)
            _view3DNeedsRefresh = False
        End If

        ' Diferir al despachador de WPF
        Dispatcher.BeginInvoke(
            New Action(Sub()
                           If Me.View3D.Visibility = Visibility.Visible Then
                               View3D.EnfocarPolilineaEnCurso3D()
                           End If
                       End Sub),
            System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    Public Sub activar_dibujo_3D()
        View3D.ActivarDibujo()
    End Sub

    Public Sub cancelar_dibujo_3D()
        View3D.CancelarDibujo()
    End Sub
    Public Sub inicializa_DrawPolylineTool(tool As DrawPolylineTool)
        View3D.SetPolylineTool(tool)
    End Sub
#Region "Gestión del Treeview"
#Region "Gestión del tamaño de los elementos en el treeview"

    ''' <summary>
    ''' A width of zero or less falls back to 320 pixels; hiding sets both the tree column and the
    ''' splitter column to zero so no gap is left.
    ''' </summary>
    Public Sub SetTreeVisible(visible As Boolean, width As Double)
        If visible Then
            If width <= 0 Then width = 320
            colTree.Width = New GridLength(width, GridUnitType.Pixel)
            colSplitter.Width = New GridLength(5)
            panelTree.Visibility = Visibility.Visible
        Else
            colTree.Width = New GridLength(0)
            colSplitter.Width = New GridLength(0)
            panelTree.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The widest root title is measured and 110 px is added for expander, icon, checkbox and
    ''' margins; with a widest title of 100 px this gives 210, which is raised to 360 if any root
    ''' has children, or kept at 210 if none does; results are capped at 440, and an empty tree
    ''' gives 120.
    ''' </summary>
    Public Function CalcularAnchoInicialTreeDesdeNodos() As Double
        If RootNodes Is Nothing OrElse RootNodes.Count = 0 Then
            Return 120 ' ancho mínimo por defecto
        End If

        Dim maxTextWidth As Double = 0
        For Each node In RootNodes
            Dim w = MedirTexto(node.Title)
            If w > maxTextWidth Then maxTextWidth = w
        Next

        ' Suma ancho aproximado del expander, el icono, el checkbox y los márgenes
        Dim anchoFinal As Double = maxTextWidth + 24 + 16 + 70 ' (Expander + icono + checkbox + margenes)

        ' El tamaño mínimo depende de si hay hijos
        Dim hayHijos As Boolean = RootNodes.Any(Function(node) node.Children IsNot Nothing AndAlso node.Children.Count > 0)

        Dim minimo As Double
        If hayHijos Then
            minimo = 360 ' espacio necesario para especies o subprops
        Else
            minimo = 120    ' ancho sin expander
        End If

        anchoFinal = Math.Max(anchoFinal, minimo)

        ' Límite superior
        Return Math.Min(anchoFinal, 440)
    End Function
    ''' <summary>
    ''' Measures at 12 DIP Segoe UI using this control's DPI, so the width is in device-independent
    ''' units like the column widths; a null or empty text measures 0.
    ''' </summary>
    Private Function MedirTexto(texto As String) As Double
        If String.IsNullOrEmpty(texto) Then Return 0

        Dim formatted As New FormattedText(
        texto,
        CultureInfo.CurrentUICulture,
        FlowDirection.LeftToRight,
        New Typeface("Segoe UI"),
        12, ' tamaño de fuente estándar
        Brushes.Black,
        VisualTreeHelper.GetDpi(Me).PixelsPerDip
        )

        Return formatted.Width
    End Function
#End Region

    ''' <summary>
    ''' Editing of any other node is ended before the editability check, so a double-click on a
    ''' read-only title still closes an open editor.
    ''' </summary>
    Private Sub NodeTitle_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            ' Doble clic: activar edición
            ClearEditing()
            Dim node = CType(CType(sender, TextBlock).DataContext, NodeVM)
            If IsNodeEditable(node) Then
                node.IsEditing = True
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The editing node is captured before every flag is reset; it is deselected only when a
    ''' different clickedNode is given, which NodeTitle_MouseDown does not pass.
    ''' </summary>
    Private Sub ClearEditing(Optional clickedNode As NodeVM = Nothing)
        ' Cancelar edición en todos los nodos
        Dim editingNode = GetEditingNode()
        For Each node In GetAllNodes(RootNodes)
            node.IsEditing = False
        Next
        If editingNode IsNot Nothing AndAlso clickedNode IsNot Nothing AndAlso editingNode IsNot clickedNode Then
            editingNode.IsSelected = False
        End If
    End Sub
    ''' <summary>
    ''' Enter ends edit mode and then commits the typed text; other keys fall through to the
    ''' TextBox.
    ''' </summary>
    Private Sub NodeTitleEditor_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim textBox = TryCast(sender, TextBox)
        Dim node = TryCast(textBox?.DataContext, NodeVM)
        If node IsNot Nothing Then
            If e.Key = Key.Enter Then
                node.IsEditing = False
                node.CommitTitle(textBox.Text)
                e.Handled = True
            ElseIf e.Key = Key.Escape Then
                ' Escape restores the current title and leaves edit mode; CommitTitle is not called here.
                textBox.Text = node.Title
                node.IsEditing = False
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Losing focus also commits, so clicking elsewhere keeps the typed title just as Enter does.
    ''' </summary>
    Private Sub NodeTitleEditor_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim textBox = TryCast(sender, TextBox)
        Dim node = TryCast(textBox?.DataContext, NodeVM)
        If node IsNot Nothing Then
            node.IsEditing = False
            node.CommitTitle(textBox.Text)
        End If
    End Sub

    ''' <summary>
    ''' PreviewKeyDown handles Enter and Escape before the TextBox itself processes them.
    ''' </summary>
    Private Sub NumericPropertyEditor_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim textBox = TryCast(sender, TextBox)
        If textBox Is Nothing Then Return

        Select Case e.Key
            Case Key.Enter
                CommitNumericProperty(textBox)
                e.Handled = True
            Case Key.Escape
                RestoreNumericPropertyText(textBox)
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' If a mouse-wheel change is pending for this property, the wheel value is committed and the
    ''' typed text is discarded; otherwise the text is parsed and committed.
    ''' </summary>
    Private Sub NumericPropertyEditor_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Dim textBox = TryCast(sender, TextBox)
        If textBox Is Nothing Then Return

        Dim prop = TryCast(textBox.DataContext, PropVM)
        If prop IsNot Nothing AndAlso ReferenceEquals(_numericWheelProperty, prop) Then
            CommitPendingNumericWheel()
            RestoreNumericPropertyText(textBox)
        Else
            CommitNumericProperty(textBox)
        End If
    End Sub

    ''' <summary>
    ''' A disabled or missing property only gets its text restored; parsing tries the current
    ''' culture first and then the invariant one, so under a comma-decimal culture "1.5" fails the
    ''' first parse (Float style allows no thousands separator) and is read as 1.5 by the second.
    ''' </summary>
    Private Sub CommitNumericProperty(textBox As TextBox)
        Dim prop = TryCast(textBox.DataContext, PropVM)
        If prop Is Nothing OrElse Not prop.IsEnabled Then
            RestoreNumericPropertyText(textBox)
            Return
        End If

        Dim value As Double
        Dim parsed = Double.TryParse(textBox.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value)
        If Not parsed Then
            parsed = Double.TryParse(textBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End If

        ' "NaN" and "Infinity" parse successfully, so they are rejected here explicitly.
        If Not parsed OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            RestoreNumericPropertyText(textBox)
            Return
        End If

        prop.CommitNumericValue(value)
        ' The text is reloaded from NumericText after a commit, so the box shows the property's
        ' own formatting of the stored value.
        RestoreNumericPropertyText(textBox)
    End Sub

    Private Sub RestoreNumericPropertyText(textBox As TextBox)
        Dim prop = TryCast(textBox.DataContext, PropVM)
        If prop Is Nothing Then Return

        textBox.Text = prop.NumericText
        ' The caret is moved to the end so further typing appends.
        textBox.CaretIndex = textBox.Text.Length
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no item or no project, and callers skip adding the node in
    ''' that case.
    ''' </summary>
    Private Function CrearNodeDesdeDrawItem(item As DrawItem) As NodeVM
        If item Is Nothing Then Return Nothing
        If _proyecto Is Nothing Then Return Nothing

        Dim n As New NodeVM() With {
    .Tipo = item.Key.Tipo,
    .GroupIndex = item.Key.GroupIndex,
    .Title = item.Name,
    .InfoText = GetNodeInfoText(item.Key.Tipo, item.Key.GroupIndex),
    .ShowActiveInTree = _showActiveInTree
}
        With n
            ' The suppress flag is raised while initial state is copied from the item, so these
            ' setters do not write back to the model; the model callbacks are attached only after
            ' it is lowered.
            ._suppressModelUpdate = True
            .IsVisible = item.Visible
            .IsActive = item.Active
            .ColorArgb = GetColorArgbForItem(item)
            .Icon = LoadIconForTipo(item.Key.Tipo)
            ._suppressModelUpdate = False

            ' Callbacks
            .ApplyToModelVisible = AddressOf ApplyVisibleToModel
            .ApplyToModelActive = AddressOf ApplyActiveToModel
            .ApplyToModelColor = AddressOf ApplyColorToModel
            .ApplyToModelName = AddressOf ApplyNameToModel

            ' Subpropiedades
            For Each p In BuildProps(item)
                .Children.Add(p)
            Next
        End With
        Return n

    End Function

    ''' <summary>
    ''' The tree is cleared before the project check, so with no project it stays empty; groups
    ''' marked deleted are skipped.
    ''' </summary>
    Public Sub RebuildTreeFromProyecto(Optional selTipo As TipoEntidad? = Nothing, Optional selGroupIndex As Integer = -1)
        RootNodes.Clear()
        If _proyecto Is Nothing Then Exit Sub

        ' --- reconstruir nodos ---
        For Each item In _proyecto.GetDrawItemsOrdered()
            If _proyecto.IsGroupDeleted(item.Key.Tipo, item.Key.GroupIndex) Then Continue For
            Dim node = CrearNodeDesdeDrawItem(item)
            If node IsNot Nothing Then RootNodes.Add(node)
        Next

        ' --- restaurar selección tras reconstrucción del árbol ---
        If selTipo.HasValue AndAlso selGroupIndex >= 0 Then
            ' Selection is restored at Background priority, after the rebuilt tree has had a
            ' chance to create containers for the new nodes; it runs only when a type and a group
            ' index of zero or more are given.
            Dispatcher.BeginInvoke(
                New Action(Sub() RestaurarSeleccion(selTipo.Value, selGroupIndex)),
                System.Windows.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>
    ''' Comportamiento en la creación de nuevas entidades
    ''' </summary>
    ''' <remarks>
    ''' Se responde a la señal de creación de nueva entidad mediante la incorporación de un nuevo node al final del arbol
    ''' </remarks>
    Public Sub AñadirEntidadNuevaAlArbol(tipo As TipoEntidad, groupIndex As Integer)

        If _proyecto Is Nothing Then Exit Sub

        ' Localizar el elemento sin vista en el arbol de propiedades
        If groupIndex < 0 Then Return
        ' A negative index or a node already in the tree is ignored, so repeated creation signals
        ' do not duplicate nodes.
        If RootNodes.Any(Function(n) n.Tipo = tipo AndAlso n.GroupIndex = groupIndex) Then Return ' Si ya existe, no duplicar

        Dim item As DrawItem = _proyecto.GetDrawItemsOrdered().FirstOrDefault(Function(i) i.Key.Tipo = tipo AndAlso i.Key.GroupIndex = groupIndex)

        If item IsNot Nothing AndAlso Not _proyecto.IsGroupDeleted(tipo, groupIndex) Then
            Dim node = CrearNodeDesdeDrawItem(item)
            ' The node is appended at the end of the tree whatever its position in
            ' GetDrawItemsOrdered, so tree order can differ from draw order until the next
            ' rebuild.
            If node IsNot Nothing Then RootNodes.Add(node)
        End If

    End Sub

    ''' <summary>
    ''' Same steps as AñadirEntidadNuevaAlArbol.
    ''' </summary>
    Public Sub AñadirEntidadNuevaAlArbol_antes(tipo As TipoEntidad, groupIndex As Integer)

        If _proyecto Is Nothing Then Exit Sub

        ' Localizar el elemento sin vista en el arbol de propiedades
        If groupIndex < 0 Then Return
        If RootNodes.Any(Function(n) n.Tipo = tipo AndAlso n.GroupIndex = groupIndex) Then Return ' Si ya existe, no duplicar

        Dim item As DrawItem = _proyecto.GetDrawItemsOrdered().FirstOrDefault(Function(i) i.Key.Tipo = tipo AndAlso i.Key.GroupIndex = groupIndex)

        If item IsNot Nothing AndAlso Not _proyecto.IsGroupDeleted(tipo, groupIndex) Then
            Dim node = CrearNodeDesdeDrawItem(item)
            If node IsNot Nothing Then RootNodes.Add(node)
        End If

    End Sub

    ''' <summary>
    ''' The tree node is added before the 3D view is prepared; View3D is reached through a
    ''' null-conditional call.
    ''' </summary>
    Public Sub IncorporarEntidadNueva(tipo As TipoEntidad, groupIndex As Integer)
        ' 1. Arrancar Nuevo Nodo en el Árbol
        ' LLamar a la función de inicialización de nuevo nodo
        Me.AñadirEntidadNuevaAlArbol(tipo, groupIndex)
        ' 2. Preparar la vista 3D según el tipo de geometría: punto, línea

        View3D?.AñadirEntidadNueva(tipo, groupIndex)

    End Sub


    ''' <summary>
    ''' Builds each node inline with the same steps as CrearNodeDesdeDrawItem instead of calling it;
    ''' the rest matches RebuildTreeFromProyecto.
    ''' </summary>
    Public Sub RebuildTreeFromProyecto_antes(Optional selTipo As TipoEntidad? = Nothing, Optional selGroupIndex As Integer = -1)
        RootNodes.Clear()
        If _proyecto Is Nothing Then Exit Sub

        ' --- reconstruir nodos ---
        For Each item In _proyecto.GetDrawItemsOrdered()
            If _proyecto.IsGroupDeleted(item.Key.Tipo, item.Key.GroupIndex) Then Continue For
            Dim node As New NodeVM() With {
            .Tipo = item.Key.Tipo,
            .GroupIndex = item.Key.GroupIndex,
            .Title = item.Name,
            .InfoText = GetNodeInfoText(item.Key.Tipo, item.Key.GroupIndex),
            .ShowActiveInTree = _showActiveInTree
        }
            With node
                ._suppressModelUpdate = True
                .IsVisible = item.Visible
                .IsActive = item.Active
                .ColorArgb = GetColorArgbForItem(item)
                .Icon = LoadIconForTipo(item.Key.Tipo)
                ._suppressModelUpdate = False

                ' Callbacks
                .ApplyToModelVisible = AddressOf ApplyVisibleToModel
                .ApplyToModelActive = AddressOf ApplyActiveToModel
                .ApplyToModelColor = AddressOf ApplyColorToModel
                .ApplyToModelName = AddressOf ApplyNameToModel

                ' Subpropiedades
                For Each p In BuildProps(item)
                    .Children.Add(p)
                Next
            End With
            RootNodes.Add(node)
        Next

        ' --- restaurar selección tras reconstrucción del árbol ---
        If selTipo.HasValue AndAlso selGroupIndex >= 0 Then
            Dispatcher.BeginInvoke(
                New Action(Sub() RestaurarSeleccion(selTipo.Value, selGroupIndex)),
                System.Windows.Threading.DispatcherPriority.Background)
        End If
    End Sub


#End Region


End Class
