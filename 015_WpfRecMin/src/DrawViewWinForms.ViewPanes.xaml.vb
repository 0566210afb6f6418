' Splits the drawing area into up to four independent view panes and keeps one of them active.
' CreateViewPanes builds four panes in a 3x3 grid whose middle row and column hold splitters. Pane
' 0 reuses the existing 2D host, form and 3D view, and panes 1 to 3 get new ones. ActivatePane
' hands the project's shared view state and the _frm reference to the clicked or scrolled pane.
' Each pane's selector switches its view through SetPaneView, and ArrangeViewPanes positions the
' frames for one, two or four panes. ResetViewPanes returns to the single default view, and the
' rest of the file holds context-menu and note commands that act on the selection.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports System.Windows.Media
Imports System.Windows.Threading
Imports QuavaRex.Labels
Imports MelviLor
Imports GalvaRo.Earthworks.BenchedSurface
Imports GarmeRen
Imports WinForms = System.Windows.Forms

Partial Public Class DrawViewWinForms
    Inherits UserControl

#Region "Private Methods"

    ''' <summary>
    ''' Replaces the single view with four panes; frames are positioned later by ArrangeViewPanes.
    ''' </summary>
    Private Sub CreateViewPanes()

        Dim oldGrid = ViewArea

        Dim oldForm = _frm
        ' Every pane starts from a clone of the project's current view and then diverges
        ' independently.
        Dim oldState = _proyecto.Vista

        ' Clearing ViewArea detaches DefaultHost2D and DefaultView3D so pane 0 can reparent them,
        ' since a WPF element may have only one parent.
        oldGrid.Children.Clear()
        _multipleGrid = New Grid
        _multipleGrid.ColumnDefinitions.Add(New ColumnDefinition)
        ' The middle column and row are 5 pixels and hold the splitters; panes occupy cells 0 and
        ' 2.
        _multipleGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(5)})
        _multipleGrid.ColumnDefinitions.Add(New ColumnDefinition)
        _multipleGrid.RowDefinitions.Add(New RowDefinition)
        _multipleGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(5)})
        _multipleGrid.RowDefinitions.Add(New RowDefinition)
        oldGrid.Children.Add(_multipleGrid)

        ' CREAMOS 4 PANELES, EN EL PRIMERO LE AJUSTAMOS EL FORMULARIO CON EL DIBUJO
        For i = 0 To 3

            Dim pane As New ViewPane With {.State = oldState.Clonar}

            ' Pane 0 reuses the host, form and 3D view already on screen, so the current drawing
            ' carries over.
            pane.Host = If(i = 0, DefaultHost2D, New WindowsFormsHost)
            pane.Form = If(i = 0, oldForm, New FrmDraw With {.TopLevel = False, .FormBorderStyle = WinForms.FormBorderStyle.None, .Dock = WinForms.DockStyle.Fill})
            pane.Form.SetRosetteGuide(_rosetteGuide)
            pane.ThreeD = If(i = 0, DefaultView3D, New Viewport3DView With {.Visibility = Visibility.Hidden})
            pane.Form.IndependentView = pane.State
            pane.Form.IsActiveViewport = False
            pane.ThreeD.IndependentView = pane.State
            pane.ThreeD.IsActiveViewport = False
            ' Only pane 0's 3D view already has the project; the others load it in SetPaneView the
            ' first time a 3D entry is chosen.
            pane.ThreeDReady = (i = 0)
            AddHandler pane.Form.LinearGeometryPreviewChanged, AddressOf OnLinearPreviewChanged

            ' HABILITAMOS EL FORMULARIO 2D
            If i > 0 Then
                ' New forms are not top-level, so each sits in a docked WinForms Panel that
                ' becomes the host's child; pane 0's form is already hosted.
                Dim panel2D As New WinForms.Panel With {.Dock = WinForms.DockStyle.Fill}
                panel2D.Controls.Add(pane.Form)
                pane.Host.Child = panel2D
                pane.Form.SetProyecto(_proyecto)
                pane.Form.Show()
                pane.Form.SetViewBackgroundColor(_multiBackground2D)
                pane.Form.AplicarTemaVisual(_treeDarkMode)
                pane.ThreeD.SetBackgroundColor(_multiBackground3D)
                AddHandler pane.Form.NoteRequested, AddressOf AddNoteAt
                AddHandler pane.ThreeD.NoteRequested, AddressOf AddNoteAt
                AddHandler pane.Form.RequestClearSelection, AddressOf OnRequestClearSelection
                ' Cursor coordinates from the new 2D and 3D views are forwarded to UpdateCoords
                ' when a handler is attached.
                AddHandler pane.Form.MouseWorldChanged, Sub(x, y, z, tv, snapped) UpdateCoords?.Invoke(x, y, z, tv, snapped)
                AddHandler pane.ThreeD.MouseWorldChanged, Sub(x, y, z, tv, snapped) UpdateCoords?.Invoke(x, y, z, tv, snapped)
            End If

            pane.Body = New Grid
            pane.Body.Children.Add(pane.Host)
            ' Host and 3D view share one Grid cell; SetPaneView toggles which one is visible.
            pane.Body.Children.Add(pane.ThreeD)
            pane.Header = New DockPanel With {.LastChildFill = True, .Margin = New Thickness(3)}
            Dim maximizeButton = New Button With {.Content = "⛶", .ToolTip = MultiText("Maximize"), .Padding = New Thickness(8, 1, 8, 1)}
            DockPanel.SetDock(maximizeButton, Dock.Right)
            pane.Header.Children.Add(maximizeButton)
            pane.Selector = New ComboBox With {.MinWidth = 115, .Foreground = Brushes.Black, .Background = Brushes.White, .Margin = New Thickness(0, 0, 4, 0)}
            ' The entry order is the index used by SetPaneView and SyncPaneSelector: 0 to 2 plan
            ' and elevations, 3 perspective, 4 orthographic, 5 to 7 bottom, north and west.
            For Each strTag In {"XY", "XZ", "YZ", "Perspective", "Orthographic", "Bottom", "North", "West"}
                pane.Selector.Items.Add(MultiText(strTag))
            Next
            pane.Header.Children.Add(pane.Selector)

            Dim container = New DockPanel
            DockPanel.SetDock(pane.Header, Dock.Top)
            container.Children.Add(pane.Header)
            container.Children.Add(pane.Body)

            pane.Frame = New Border With {.BorderThickness = New Thickness(2), .Child = container}
            pane.Frame.SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")

            _viewPanes.Add(pane)
            ' No row or column is set here; ArrangeViewPanes places and shows the frames.
            _multipleGrid.Children.Add(pane.Frame)

            AddHandler pane.Frame.PreviewMouseDown, AddressOf Pane_PreviewMouseDown
            AddHandler pane.Frame.PreviewMouseWheel, AddressOf Pane_PreviewMouseWheel
            AddHandler pane.Form.ViewportInteraction, AddressOf Pane_ViewportInteraction
            AddHandler pane.Selector.SelectionChanged, AddressOf ChangeViewPane
            AddHandler maximizeButton.Click, AddressOf MaximizePane
            AddHandler pane.Host.SizeChanged, AddressOf PnlBody2D_SizeChanged

            ' ChangeViewPane is already attached, so the flag keeps the initial selection from
            ' activating the pane or switching its view mid-construction.
            _paneChanging = True
            ' Resolves to i for all four panes: 0 XY, 1 XZ, 2 YZ, 3 Perspective.
            pane.Selector.SelectedIndex = If(i = 3, 3, i)
            _paneChanging = False

            If i > 0 Then
                ' Panes 1 to 3 get a state matching their entry: pane 1 XZ from Sur, pane 2 YZ
                ' from Este, pane 3 D3 with Libre; pane 0 keeps its cloned view.
                Dim lookups = {TipoVista.XY, TipoVista.XZ, TipoVista.YZ}
                pane.State.TipoVista = If(i = 3, TipoVista.D3, lookups(i))
                pane.State.Lado = {LadoVista.Sur, LadoVista.Este, LadoVista.Libre}(i - 1)
            End If

        Next

        ' Sits in column 1 across all three rows and resizes the columns on either side.
        Dim columnSplitter As New GridSplitter With {.Width = 5, .HorizontalAlignment = HorizontalAlignment.Stretch, .VerticalAlignment = VerticalAlignment.Stretch, .ResizeDirection = GridResizeDirection.Columns, .ResizeBehavior = GridResizeBehavior.PreviousAndNext}
        Grid.SetColumn(columnSplitter, 1)
        Grid.SetRowSpan(columnSplitter, 3)
        _multipleGrid.Children.Add(columnSplitter)

        Dim rowSplitter As New GridSplitter With {.Height = 5, .HorizontalAlignment = HorizontalAlignment.Stretch, .VerticalAlignment = VerticalAlignment.Stretch, .ResizeDirection = GridResizeDirection.Rows, .ResizeBehavior = GridResizeBehavior.PreviousAndNext}
        Grid.SetRow(rowSplitter, 1)
        Grid.SetColumnSpan(rowSplitter, 3)
        _multipleGrid.Children.Add(rowSplitter)

        ' With _activePane cleared, ActivatePane skips its early exit and its deactivation branch,
        ' so pane 0 becomes active with no previous pane to save.
        _activePane = Nothing
        ActivatePane(_viewPanes(0))

        ' Pane 0 keeps the view it already showed; pane 3's entry loads the project into its 3D
        ' view.
        For i = 1 To 3
            Dim pane = _viewPanes(i)
            SetPaneView(pane, pane.Selector.SelectedIndex)
        Next

        ' Fitting to extents is deferred to Loaded priority so it runs after layout has sized the
        ' new panes; each pane fits whichever of its 2D or 3D views is visible.
        Dispatcher.BeginInvoke(Sub()
                                   For Each pane In _viewPanes
                                       If pane.Host.Visibility = Visibility.Visible Then
                                           pane.Form.VerTodo()
                                       Else
                                           pane.ThreeD.VerTodo3D()
                                       End If
                                   Next
                               End Sub, DispatcherPriority.Loaded)

    End Sub

    ''' <summary>
    ''' Switches a pane to one selector entry, showing its 3D view for entries 3 and 4 and its 2D
    ''' form otherwise.
    ''' </summary>
    Private Sub SetPaneView(ByVal pane As ViewPane, ByVal index As Integer)

        ' A negative index means no selection, and nothing changes.
        If index < 0 Then Exit Sub

        ' Section drawing, measurement and linear geometry in progress belong to the old view and
        ' are cancelled before switching.
        pane.Form.CancelSectionDrawing()
        pane.Form.CancelMeasurement()
        pane.Form.EndLinearGeometry(True)
        pane.ThreeD.CancelSectionDrawing3D()
        pane.ThreeD.CancelMeasurement()

        ' Example: index 4 hides the 2D host, loads the project into the 3D view if not yet done
        ' and turns on orthographic projection.
        If index = 3 OrElse index = 4 Then
            ' VISTA PERSPECTIVAS
            pane.Host.Visibility = Visibility.Hidden
            pane.ThreeD.Visibility = Visibility.Visible
            If Not pane.ThreeDReady Then
                pane.ThreeD.SetProyecto(_proyecto)
                pane.ThreeDReady = True
            End If
            If index = 4 Then
                pane.ThreeD.ActivarVista3DOrtogonal()
            Else
                pane.ThreeD.ActivarVista3DConica()
            End If
        Else
            ' VISTA 2D
            pane.Host.Visibility = Visibility.Visible
            pane.ThreeD.Visibility = Visibility.Hidden
            ' Both arrays are indexed by selector entry; slots 3 and 4 are not read because those
            ' indices take the 3D branch. Example: index 6 gives XZ from Norte.
            Dim tiposVista = {TipoVista.XY, TipoVista.XZ, TipoVista.YZ, TipoVista.XY, TipoVista.XY, TipoVista.XY, TipoVista.XZ, TipoVista.YZ}
            Dim ladosVista = {LadoVista.Superior, LadoVista.Sur, LadoVista.Este, LadoVista.Superior, LadoVista.Superior, LadoVista.Inferior, LadoVista.Norte, LadoVista.Oeste}
            pane.Form.CambiarTipoVista(tiposVista(index), ladosVista(index))
        End If
        ' Listeners are told only when the change affects the active pane.
        If pane Is _activePane Then RaiseEvent ActiveViewportChanged()

    End Sub

    ''' <summary>
    ''' The active pane's State is the same object as _proyecto.Vista, so changes to the project
    ''' view apply to that pane directly.
    ''' </summary>
    Private Sub ActivatePane(ByVal pane As ViewPane)

        If pane Is _activePane Then Exit Sub

        If _activePane IsNot Nothing Then

            ' The outgoing pane keeps the project's current view object as its own, so its last
            ' orientation and zoom survive.
            _activePane.State = _proyecto.Vista
            _activePane.Form.IndependentView = _activePane.State
            _activePane.ThreeD.IndependentView = _activePane.State
            ' Drawing, measuring, note placement, vertex selection, zoom rectangle and camera
            ' motion are cancelled on both views so nothing stays half done in an inactive pane.
            _activePane.Form.CancelarDibujoPolilinea()
            _activePane.ThreeD.CancelarDibujo()
            _activePane.Form.CancelSectionDrawing()
            _activePane.ThreeD.CancelSectionDrawing3D()
            _activePane.Form.CancelMeasurement()
            _activePane.ThreeD.CancelMeasurement()
            _activePane.Form.CancelNotePlacement()
            _activePane.ThreeD.CancelNotePlacement()
            _activePane.Form.CancelBenchedSurfaceVertexSelection(False)
            _activePane.ThreeD.CancelBenchedSurfaceVertexSelection(False)
            _activePane.ThreeD.CancelZoomRectangle3D()
            _activePane.ThreeD.StopCameraLine()
            _activePane.ThreeD.StopAutoOrbit()
            ' The project's element editor is cancelled only when its selection region belongs to
            ' the outgoing pane's 2D or 3D view.
            If _proyecto.ElementEditor.HasSelectionRegion(_activePane.Form) _
                OrElse _proyecto.ElementEditor.HasSelectionRegion(_activePane.ThreeD) Then
                _proyecto.ElementEditor.Cancel()
            End If
            _activePane.Form.IsActiveViewport = False
            _activePane.ThreeD.IsActiveViewport = False

            _activePane.Selector.Tag = Nothing

        End If

        ' _frm follows the active pane, so members that use _frm act on it.
        _activePane = pane
        _frm = pane.Form
        ' The incoming form's IndependentView becomes the project view, and the pane and its 3D
        ' view point at that same object.
        _proyecto.Vista = pane.Form.IndependentView
        pane.State = _proyecto.Vista
        pane.ThreeD.IndependentView = pane.State
        pane.Form.IsActiveViewport = True
        pane.ThreeD.IsActiveViewport = True

        For Each eachPane In _viewPanes
            eachPane.Frame.BorderBrush = If(eachPane Is pane, Brushes.DodgerBlue, Brushes.Gray)
        Next

        SyncPaneSelector()

        RaiseEvent ActiveViewportChanged()

    End Sub


    ''' <summary>
    ''' Reverses SetPaneView's mapping. Example: XY from Inferior gives 5, XY from any other side
    ''' gives 0, and a type other than XY, XZ or YZ gives 4 when orthogonal, else 3.
    ''' </summary>
    Private Sub SyncPaneSelector()
        If _activePane Is Nothing Then Exit Sub
        Dim s = _proyecto.Vista
        Dim index As Integer
        Select Case s.TipoVista
            Case TipoVista.XY : index = If(s.Lado = LadoVista.Inferior, 5, 0)
            Case TipoVista.XZ : index = If(s.Lado = LadoVista.Norte, 6, 1)
            Case TipoVista.YZ : index = If(s.Lado = LadoVista.Oeste, 7, 2)
            Case Else : index = If(s.Proyeccion3D = TipoProyeccion3D.Ortogonal, 4, 3)
        End Select
        ' The flag keeps this programmatic selection from reaching ChangeViewPane.
        _paneChanging = True
        _activePane.Selector.SelectedIndex = index
        _paneChanging = False
    End Sub

    Private Sub ArrangeViewPanes()

        ' A maximized layout behaves like a single pane: only the active pane shows, spanning the
        ' whole grid.
        Dim singleFrame = _viewPaneCount = 1 OrElse _maximizedPane
        Dim stacked = Me.StackedViewsEnabled
        For i As Integer = 0 To _viewPanes.Count - 1
            Dim pane = _viewPanes(i)
            Dim paneIndex = _twoViewPanes.IndexOf(pane)
            ' With four panes all show; with two, only those listed in _twoViewPanes.
            Dim visible = If(singleFrame, pane Is _activePane, _viewPaneCount = 4 OrElse paneIndex >= 0)
            pane.Frame.Visibility = If(visible, Visibility.Visible, Visibility.Hidden)
            pane.Header.Visibility = If(_viewPaneCount > 1, Visibility.Visible, Visibility.Hidden)
            ' Four panes: pane i goes to row (i \ 2) * 2 and column (i Mod 2) * 2, so pane 3 lands
            ' at row 2, column 2. Two panes: the second listed pane goes to row 2 when stacked,
            ' else column 2; Math.Max puts unlisted, hidden panes at slot 0.
            Grid.SetRow(pane.Frame, If(singleFrame, 0, If(_viewPaneCount = 2, If(stacked, Math.Max(0, paneIndex) * 2, 0), (i \ 2) * 2)))
            Grid.SetColumn(pane.Frame, If(singleFrame, 0, If(_viewPaneCount = 2, If(stacked, 0, Math.Max(0, paneIndex) * 2), (i Mod 2) * 2)))
            Grid.SetRowSpan(pane.Frame, If(singleFrame OrElse (_viewPaneCount = 2 AndAlso Not stacked), 3, 1))
            Grid.SetColumnSpan(pane.Frame, If(singleFrame OrElse stacked, 3, 1))
        Next

        For Each splitter In _multipleGrid.Children.OfType(Of GridSplitter)()
            Dim resizeDirection = If(stacked, GridResizeDirection.Rows, GridResizeDirection.Columns)
            ' With two panes only the splitter between them shows: the row splitter when stacked,
            ' otherwise the column splitter; four panes show both.
            splitter.Visibility = If(singleFrame OrElse (_viewPaneCount = 2 AndAlso splitter.ResizeDirection <> resizeDirection), Visibility.Hidden, Visibility.Visible)
        Next

    End Sub

    ''' <summary>
    ''' Disposes pane 0 as well, whose controls are the default 2D host, form and 3D view.
    ''' </summary>
    Private Sub DisposeViewPanes()
        For Each pane In _viewPanes
            RemoveHandler pane.Form.LinearGeometryPreviewChanged, AddressOf OnLinearPreviewChanged
        Next
        _linearPreviewOwner = Nothing
        For Each pane In _viewPanes
            pane.ThreeD.Dispose()
            pane.Form.SetProyecto(Nothing)
            pane.Form.Dispose()
            pane.Host.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Returns to the single default view: panes 1 to 3 are disposed, and pane 0's controls go back
    ''' into ViewArea.
    ''' </summary>
    Private Sub ResetViewPanes()
        ' Nothing to undo when the panes were never created.
        If _viewPanes.Count = 0 Then Exit Sub
        For Each pane In _viewPanes
            RemoveHandler pane.Form.LinearGeometryPreviewChanged, AddressOf OnLinearPreviewChanged
            RemoveHandler pane.Form.ViewportInteraction, AddressOf Pane_ViewportInteraction
            RemoveHandler pane.Host.SizeChanged, AddressOf PnlBody2D_SizeChanged
            ' Shared linear previews are cleared on every view before panes 1 to 3 are disposed.
            pane.Form.SetSharedLinearPreview(Nothing)
            pane.ThreeD.SetSharedLinearPreview(Nothing)
        Next
        _linearPreviewOwner = Nothing

        Dim pane0 = _viewPanes(0)
        For Each pane In _viewPanes.Skip(1)
            pane.ThreeD.Dispose()
            pane.Form.SetProyecto(Nothing)
            pane.Form.Dispose()
            pane.Host.Dispose()
        Next

        ' pane0.Body still parents the default host and 3D view; clearing it frees them to be
        ' added to ViewArea.
        pane0.Body.Children.Clear()
        ViewArea.Children.Clear()

        ViewArea.Children.Add(DefaultHost2D)
        ViewArea.Children.Add(DefaultView3D)

        _frm = pane0.Form
        ' IndependentView is cleared and both default views are marked active, as the only views
        ' left.
        _frm.IndependentView = Nothing
        _frm.IsActiveViewport = True

        DefaultView3D.IndependentView = Nothing
        DefaultView3D.IsActiveViewport = True

        DefaultHost2D.Visibility = Visibility.Visible
        DefaultView3D.Visibility = Visibility.Hidden

        ' Collections, counts and flags return to single-view values so a later CreateViewPanes
        ' starts fresh.
        _viewPanes.Clear()
        _twoViewPanes.Clear()
        _activePane = Nothing
        _multipleGrid = Nothing
        _viewPaneCount = 1
        _stackedViews = False
        _maximizedPane = False

    End Sub

    ''' <summary>
    ''' Without panes only _frm is redrawn; otherwise every pane's 2D form is, visible or not.
    ''' </summary>
    Friend Sub Refresh2DAfterGeometryChange()
        If _viewPanes.Count = 0 Then
            _frm?.RefrescarDibujo()
        Else
            For Each pane In _viewPanes
                pane.Form.RefrescarDibujo()
            Next
        End If
    End Sub

    Public Sub RefreshMultipleEditingOverlays()
        For Each pane In _viewPanes
            pane.Form.RefreshElementEditingState()
            ' The 3D overlay is updated only in panes whose 3D view has the project loaded.
            If pane.ThreeDReady Then pane.ThreeD.UpdateElementEditingOverlay3D()
        Next
    End Sub

#End Region

    Private Sub CtxNaturalTexture_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _proyecto Is Nothing Then Exit Sub
        Dim summary = BuildSelectionSummary()
        If summary IsNot Nothing AndAlso summary.HasTriangulos Then
            ' Distinct group indices of the selected triangle nodes, kept only when in range,
            ' active and not deleted; e.g. nodes in groups 2, 2 and 5 give {2, 5} if both are
            ' live.
            Dim groups = summary.Triangulos.Select(Function(n) n.GroupIndex).Distinct().Where(Function(i) i >= 0 AndAlso i < _proyecto.Triangulos.Groups.Count AndAlso _proyecto.Triangulos.Groups(i).Active AndAlso Not _proyecto.Triangulos.Groups(i).Deleted).ToArray()
            If groups.Length <> 0 Then
                ' The dialog starts from the first group's texture, and the result is applied to
                ' every collected group.
                Dim dlg As New NaturalTextureDialog(_proyecto.Triangulos.Groups(groups(0)).NaturalTexture) With {.Owner = Window.GetWindow(Me)}
                If dlg.ShowDialog() = True Then
                    NaturalTextureOperations.Apply(_proyecto, groups, dlg.Result, NaturalTextureDialog.T("Title"))
                End If
            End If
        End If
    End Sub

    Public Sub EditSelectedNote()
        ' Only a single selected node is passed to the edit handler.
        If SelectedNodes.Count() = 1 Then
            CtxEditarNota_Click(Me, New RoutedEventArgs())
        End If
    End Sub

    Public Sub MoveSelectedNote()
        Dim nodes = SelectedNodes.ToArray()
        ' Moving a note reuses the element editor in vertex-move mode, after preparing 2D editing
        ' and cancelling any pending 3D note placement.
        If nodes.Length = 1 AndAlso nodes(0).Tipo = TipoEntidad.Nota Then
            _frm?.PrepareElementEditing()
            View3D.CancelNotePlacement()
            _proyecto.ElementEditor.SetKind(GeometryElementKind.Vertex)
            _proyecto.ElementEditor.SetAction(GeometryEditAction.Move)
        End If
    End Sub

    Public Sub DeleteSelectedNotes()
        ' Only active note nodes count; their groups are flagged Deleted through GroupEditService,
        ' not removed, and then the tree is rebuilt.
        Dim indices = SelectedNodes.Where(Function(n) n.Tipo = TipoEntidad.Nota AndAlso n.IsActive).Select(Function(n) n.GroupIndex).ToArray()
        If indices.Length = 0 Then Exit Sub
        ProyectoGeom.GroupEditService.ChangeProperty(Of Boolean)(_proyecto, TipoEntidad.Nota, indices,
                                                                 Function(g As IEntityGroup) g.Deleted,
                                                                 Sub(g As IEntityGroup, value As Boolean) g.Deleted = value,
                                                                 True, NoteDialog.T("Delete"))
        RebuildTreeFromProyecto(Nothing, -1)
    End Sub

    Private Sub AddNoteAt(ByVal position As GarmeRen.Point3D)
        If _proyecto Is Nothing Then Exit Sub
        ' The default name is numbered one past the current note count, e.g. 4 when three notes
        ' exist; the Arial, size 20, black defaults pass through the saved appearance preferences
        ' first.
        Dim dlg As New NoteDialog(NoteDialog.T("DefaultName", _proyecto.Notas.Groups.Count + 1),
                                  _noteAppearancePreferences.Apply(New NoteEntity With {.Position = position, .FontFamily = "Arial", .FontSize = 20, .ColorArgb = System.Drawing.Color.Black.ToArgb()}),
                                  _noteAppearancePreferences, "G17", 1)
        If ShowNoteDialog(dlg) Then
            NoteOperations.Add(_proyecto, dlg.NoteName, dlg.Note, NoteDialog.T("Add"))
            RebuildTreeFromProyecto(Nothing, -1)
            Frm?.RefrescarDibujo()
        End If
    End Sub

    ' Members the view panes, the slope-rosette guide and the section loft menu call.
    Private Function PaneOf(frame As Object) As ViewPane
        ' Matches the element that raised an event: Frame for mouse events, Host for SizeChanged,
        ' Selector for SelectionChanged.
        Return _viewPanes.FirstOrDefault(Function(pane) pane.Frame Is frame OrElse pane.Host Is frame OrElse pane.Selector Is frame)
    End Function

    ' A click or a wheel turn in a pane makes it the active one.
    Private Sub Pane_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim pane = PaneOf(sender)
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    Private Sub Pane_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
        Dim pane = PaneOf(sender)
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    ' The 2D forms take their mouse input outside WPF; the pane under the cursor is activated.
    Private Sub Pane_ViewportInteraction()
        ' The first visible form whose screen rectangle holds the cursor is taken as the one being
        ' used.
        Dim pane = _viewPanes.FirstOrDefault(Function(p) p.Form.Visible AndAlso p.Form.RectangleToScreen(p.Form.ClientRectangle).Contains(WinForms.Control.MousePosition))
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    Private Sub ChangeViewPane(sender As Object, e As SelectionChangedEventArgs)
        ' Ignored while code sets SelectedIndex itself.
        If _paneChanging Then Return
        Dim pane = PaneOf(sender)
        If pane Is Nothing Then Return
        ' Activation comes first so SetPaneView sees this pane as active and raises
        ' ActiveViewportChanged.
        ActivatePane(pane)
        SetPaneView(pane, pane.Selector.SelectedIndex)
    End Sub

    ' The maximize button shows its pane alone, or all panes again.
    Private Sub MaximizePane(sender As Object, e As RoutedEventArgs)
        ' The sender is a maximize button, so the pane is the one whose header contains it.
        Dim pane = _viewPanes.FirstOrDefault(Function(p) p.Header.Children.Contains(TryCast(sender, UIElement)))
        If pane Is Nothing Then Return
        ActivatePane(pane)
        ' Each click toggles between this pane alone and the full layout.
        _maximizedPane = Not _maximizedPane
        ArrangeViewPanes()
    End Sub

    Private Sub PnlBody2D_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' The sender is a pane's host, so only that pane's form is redrawn.
        PaneOf(sender)?.Form.RefrescarDibujo()
    End Sub

    Private Sub Host2D_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        _frm?.RefrescarDibujo()
    End Sub

    Private Sub DrawViewWinForms_Loaded(sender As Object, e As RoutedEventArgs)
        _frm?.RefrescarDibujo()
    End Sub

    ''' <summary>The slope rosette shown as a guide in the 2D views; Nothing removes it.</summary>
    Public Sub SetRosetteGuide(rosette As GalvaRo.Earthworks.BenchedSurface.SlopeRosette)
        ' Stored so panes created later by CreateViewPanes receive the same guide.
        _rosetteGuide = rosette
        _frm?.SetRosetteGuide(rosette)
        For Each pane In _viewPanes
            pane.Form.SetRosetteGuide(rosette)
        Next
    End Sub

    Private Function SelectedEntityRefs() As EntityRef()
        Return SelectedNodes.Select(Function(node) New EntityRef With {.Tipo = node.Tipo, .GroupIndex = node.GroupIndex}).ToArray()
    End Function

    Private Function CanGenerateSelectedSectionLoft() As Boolean
        Return _proyecto IsNot Nothing AndAlso SectionLoftOperations.CanGenerate(_proyecto, SelectedEntityRefs())
    End Function

    ' "Generate 3D model": a solid lofted through the selected sections.
    Private Sub CtxGenerarModelo3D_Click(sender As Object, e As RoutedEventArgs)
        ' Marked handled first so the click stops here even when generation is not possible.
        e.Handled = True
        If Not CanGenerateSelectedSectionLoft() Then Return
        Dim dialog As New SectionLoftDialog(_proyecto, SelectedEntityRefs()) With {.Owner = Window.GetWindow(Me)}
        AddHandler dialog.ModelGenerated, AddressOf RefreshAfterEllipsoidChange
        ' The dialog is modeless; ModelGenerated calls RefreshAfterEllipsoidChange whenever it
        ' fires.
        dialog.Show()
    End Sub

End Class
