' Handles mouse and keyboard input on the 3D viewport in two modes and draws their feedback on a
' shared 2D overlay canvas. When the project's element editor is active, the element handlers
' drive hovering, dragging with snapping, and rectangle or polygon selection regions, and they
' handle Delete, Enter and Escape. When the element editor is not active and no other 3D tool is
' busy, the entity handlers drive click picking and region selection through the project's entity
' selection. Both paths pass screen positions as PointF to their controller and release mouse
' capture when a gesture ends, is cancelled or loses capture. After every change they rebuild the
' overlay through UpdateElementEditingOverlay3D, which projects 3D points to the screen and skips
' any point that does not project.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GarmeRen
Imports PointF = System.Drawing.PointF

Partial Public Class Viewport3DView
    Inherits UserControl

#Region "3D Elements"

    ''' <summary>
    ''' Cuando el elemento se está editando y se mueve el mouse en la perspectiva
    ''' </summary>
    Private Sub ElementMouseMove3D(sender As Object, e As MouseEventArgs) Handles viewport.PreviewMouseMove
        ' If the viewport is not active, there is no project or the editor is off, the method
        ' returns early, and the hover fields keep their last values.
        If Not IsActiveViewport OrElse _proyecto Is Nothing OrElse Not _proyecto.ElementEditor.IsActive Then Return
        Dim controller = _proyecto.ElementEditor
        Dim p = e.GetPosition(viewport)
        ' An open selection region takes priority over a drag, and a drag takes priority over
        ' hover tracking, so only one of the three is updated per move.
        If controller.HasSelectionRegion(Me) Then
            e.Handled = True
            controller.UpdateSelectionRegion(New PointF(CSng(p.X), CSng(p.Y)), Me)
        ElseIf controller.IsDragging Then
            e.Handled = True
            ' When EditWorldPoint has no value, the drag is not updated for this move, but the
            ' snap marker and overlay are still refreshed below.
            Dim worldPoint = EditWorldPoint(p)
            ' The projection callback lets the controller measure candidate snap points in screen
            ' pixels against SnapTolerancePx.
            If worldPoint.HasValue Then controller.UpdateDragWithSnapping(worldPoint.Value,
                            New PointF(CSng(p.X), CSng(p.Y)),
                            AddressOf EditProjection3D,
                            ViewportState.SnapTolerancePx)
        ElseIf controller.SelectionMode = GeometrySelectionMode.Pointer Then
            ' Hover indices are recomputed only in pointer mode while no region or drag is in
            ' progress.
            _elementHover3D = ElementHit3D(p)
            _elementInsertionHover3D = ElementInsertionHit3D(p)
        End If
        ' The snap target is published only during a drag; otherwise Nothing is published, which
        ' clears any earlier snap.
        PublishCursorSnap(If(controller.IsDragging, controller.DragSnapTarget, Nothing))
        UpdateElementEditingOverlay3D()
    End Sub

    ''' <summary>
    ''' Cuando se deja de presionar el botón del mouse sobre la vista 3D 
    ''' </summary>
    Private Sub ElementMouseUp3D(sender As Object, e As MouseButtonEventArgs) Handles viewport.PreviewMouseLeftButtonUp
        ' Finishing a selection rectangle is checked before ending a drag, and capture is released
        ' once the rectangle is finished.
        If _proyecto IsNot Nothing AndAlso _proyecto.ElementEditor.IsSelectingRectangle(Me) Then
            Dim p = e.GetPosition(viewport)
            _proyecto.ElementEditor.FinishSelectionRectangle(New PointF(CSng(p.X), CSng(p.Y)), Me)
            viewport.ReleaseMouseCapture()
            UpdateElementEditingOverlay3D()
            e.Handled = True
        ElseIf _proyecto IsNot Nothing AndAlso _proyecto.ElementEditor.IsDragging Then
            e.Handled = True
            Dim p = e.GetPosition(viewport)
            Dim worldPoint = EditWorldPoint(p)
            ' One last snapping update with the release position runs before EndDrag, so the drop
            ' uses where the button came up and not the last move event.
            If worldPoint.HasValue Then _proyecto.ElementEditor.UpdateDragWithSnapping(worldPoint.Value, New PointF(CSng(p.X), CSng(p.Y)),
                                                                                         AddressOf EditProjection3D, ViewportState.SnapTolerancePx)
            _proyecto.ElementEditor.EndDrag()
            viewport.ReleaseMouseCapture()
            UpdateElementEditingOverlay3D()
        End If
    End Sub

    ''' <summary>
    ''' Cuando se pierde el capture del mouse sobre la vista 3D
    ''' </summary>
    Private Sub ElementCaptureLost3D(sender As Object, e As MouseEventArgs) Handles viewport.LostMouseCapture
        If _proyecto Is Nothing Then Return
        ' Losing capture in the middle of a drag or rectangle cancels the gesture instead of
        ' leaving it half done.
        If _proyecto.ElementEditor.IsDragging OrElse _proyecto.ElementEditor.IsSelectingRectangle(Me) Then _proyecto.ElementEditor.Cancel()
    End Sub

    ''' <summary>
    ''' Cuando se presiona una tecla sobre la vista 3D con la edición activa
    ''' </summary>
    Private Sub ElementKeyDown3D(sender As Object, e As KeyEventArgs) Handles viewport.PreviewKeyDown
        If e.Handled Then Return
        ' Delete counts only with no modifiers, not on auto-repeat, and not while the polygon
        ' tool, measuring, section drawing or a text field is busy. The delete call comes last in
        ' the AndAlso chain, so it runs only when every other condition passes, and its result
        ' decides whether the key is consumed.
        If e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso Not e.IsRepeat AndAlso _proyecto IsNot Nothing AndAlso
            (_polyTool Is Nothing OrElse Not _polyTool.IsActive) AndAlso Not IsMeasuring AndAlso Not IsDrawingSection3D AndAlso
            Not MainWindow.IsEditingText(TryCast(e.OriginalSource, DependencyObject)) AndAlso _proyecto.ElementEditor.TryDeleteSelectionFromKeyboard() Then
            e.Handled = True
            Return
        End If

        ' Enter closes an open selection polygon region.
        If e.Key = Key.Enter AndAlso _proyecto IsNot Nothing AndAlso _proyecto.ElementEditor.HasSelectionRegion(Me) Then
            _proyecto.ElementEditor.FinishSelectionPolygon(Me)
            UpdateElementEditingOverlay3D()
            e.Handled = True
            Return
        End If

        ' Escape cancels any active editing and also drops mouse capture, because Cancel alone
        ' does not release it here.
        If e.Key = Key.Escape AndAlso _proyecto IsNot Nothing AndAlso _proyecto.ElementEditor.IsActive Then
            _proyecto.ElementEditor.Cancel()
            viewport.ReleaseMouseCapture()
            e.Handled = True
            UpdateElementEditingOverlay3D()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole overlay from the current controller state on each call. Children added
    ''' later draw on top, so the order below is the z-order: vertex handles, element edges, drag
    ''' markers, snap target, selection region, then the measurement tip.
    ''' </summary>
    Public Sub UpdateElementEditingOverlay3D()
        elementEditingOverlay.Children.Clear()
        ' The group move preview is updated even with no project, in which case Nothing is passed.
        UpdateGroupMovePreview3D(_proyecto?.ElementEditor)
        If _proyecto IsNot Nothing Then
            Dim controller = _proyecto.ElementEditor
            ' Capture taken for element editing is released once the controller no longer wants
            ' the pointer.
            If _elementCaptured3D AndAlso Not controller.WantsPointerCapture(Me) Then
                _elementCaptured3D = False
                viewport.ReleaseMouseCapture()
            End If
            ' With the element editor off, only the entity selection region is drawn.
            If Not controller.IsActive Then
                DrawEntitySelectionOverlay3D()
                Return
            End If
            ' Draws a handle centred on the projected point: 8 px orange when selected, 5 px blue
            ' when not. Points that fail to project are skipped.
            Dim drawVertex = Sub(vertex As Point3D, selected As Boolean)
                                 Dim screen As Point
                                 If ProjectBenched3DVertex(vertex, screen) Then
                                     Dim handleSize = If(selected, 8.0, 5.0)
                                     Dim handle = New Ellipse With {.Width = handleSize, .Height = handleSize,
                                                                    .Fill = If(selected, Brushes.Orange, Brushes.RoyalBlue)}
                                     Canvas.SetLeft(handle, screen.X - handleSize / 2)
                                     Canvas.SetTop(handle, screen.Y - handleSize / 2)
                                     elementEditingOverlay.Children.Add(handle)
                                 End If
                             End Sub

            ' In vertex mode every vertex gets a small unselected handle first, so selected
            ' vertices drawn later sit on top of it.
            If controller.Kind = GeometryElementKind.Vertex Then
                For Each element In controller.Elements
                    drawVertex(element.Points(0), False)
                Next
            End If

            ' The list is a copy, so the hovered element can be added without touching the
            ' controller's selection. A hover index of -1, or one left stale after the element
            ' list shrank, fails the range check and is skipped.
            Dim selectedElements = controller.SelectedElements.ToList
            If controller.SelectionMode = GeometrySelectionMode.Pointer AndAlso Not controller.IsDragging AndAlso
               _elementHover3D >= 0 AndAlso _elementHover3D < controller.Elements.Count Then selectedElements.Add(controller.Elements(_elementHover3D))
            For Each element In selectedElements
                ' Despite the name, these are still 3D points, passed through PreviewPoint; they
                ' are projected to the screen only when drawn.
                Dim screenPoints = element.Points.Select(AddressOf controller.PreviewPoint).ToArray
                ' Group bounds show only their edges, with no vertex handles.
                If Not element.IsGroupBounds Then
                    For Each vertex In screenPoints
                        drawVertex(vertex, True)
                    Next
                End If
                ' Faces are closed outlines, so the last edge wraps to the first point through
                ' Mod. For example, a 3-point face draws edges 0-1, 1-2 and 2-0, while a 3-point
                ' open element draws only 0-1 and 1-2. A one-point open element gives 0 edges, and
                ' an empty one gives -1, so the loop does not run.
                Dim edgeCount = If(controller.Kind = GeometryElementKind.Face, screenPoints.Length, screenPoints.Length - 1)
                For edgeIndex = 0 To edgeCount - 1
                    Dim firstScreen As Point
                    Dim secondScreen As Point
                    If ProjectBenched3DVertex(screenPoints(edgeIndex), firstScreen) AndAlso ProjectBenched3DVertex(screenPoints((edgeIndex + 1) Mod screenPoints.Length), secondScreen) Then
                        elementEditingOverlay.Children.Add(New Line With {.X1 = firstScreen.X, .Y1 = firstScreen.Y, .X2 = secondScreen.X, .Y2 = secondScreen.Y,
                                                                            .Stroke = Brushes.Orange, .StrokeThickness = 3.0})
                    End If
                Next
            Next

            ' The drag reference point is marked with a hollow 12 px circle centred on its
            ' projection.
            If controller.DragReference IsNot Nothing Then
                Dim referenceScreen As Point
                If ProjectBenched3DVertex(controller.DragReference.Value, referenceScreen) Then
                    Dim handle = New Ellipse With {.Width = 12.0, .Height = 12.0,
                                                   .Stroke = Brushes.DeepSkyBlue, .StrokeThickness = 2.0}
                    Canvas.SetLeft(handle, referenceScreen.X - 6.0)
                    Canvas.SetTop(handle, referenceScreen.Y - 6.0)
                    elementEditingOverlay.Children.Add(handle)
                End If
            End If
            ' Connection previews from the current drag are drawn as the same orange lines as
            ' selected edges.
            For Each connection In controller.DragConnectionPreview
                Dim firstScreen As Point
                Dim secondScreen As Point
                If ProjectBenched3DVertex(connection.StartPoint, firstScreen) AndAlso ProjectBenched3DVertex(connection.EndPoint, secondScreen) Then
                    elementEditingOverlay.Children.Add(New Line With {.X1 = firstScreen.X, .Y1 = firstScreen.Y, .X2 = secondScreen.X, .Y2 = secondScreen.Y,
                                                                       .Stroke = Brushes.Orange, .StrokeThickness = 3.0})
                End If
            Next

            ' The insertion marker is a 12 px green square with an 18 px cross, shown only when
            ' the controller allows inserting by dragging.
            If controller.CanInsertByDragging AndAlso _elementInsertionHover3D IsNot Nothing Then
                Dim insertionScreen As Point
                If ProjectBenched3DVertex(_elementInsertionHover3D.Point, insertionScreen) Then
                    elementEditingOverlay.Children.Add(New Rectangle With {.Width = 12.0, .Height = 12.0,
                                                                           .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0})
                    ' The just-added rectangle is the last child, so it is positioned through that
                    ' index before the cross lines are appended.
                    Canvas.SetLeft(elementEditingOverlay.Children(elementEditingOverlay.Children.Count - 1), insertionScreen.X - 6.0)
                    Canvas.SetTop(elementEditingOverlay.Children(elementEditingOverlay.Children.Count - 1), insertionScreen.Y - 6.0)
                    elementEditingOverlay.Children.Add(New Line With {.X1 = insertionScreen.X - 9.0, .Y1 = insertionScreen.Y, .X2 = insertionScreen.X + 9.0, .Y2 = insertionScreen.Y,
                                                                       .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0})
                    elementEditingOverlay.Children.Add(New Line With {.X1 = insertionScreen.X, .Y1 = insertionScreen.Y - 9.0, .X2 = insertionScreen.X, .Y2 = insertionScreen.Y + 9.0,
                                                                       .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0})
                End If
            End If

            ' The snap target gets a larger 16 px square, so it stays visible around the insertion
            ' marker.
            If controller.DragSnapTarget IsNot Nothing Then
                Dim targetScreen As Point
                If ProjectBenched3DVertex(controller.DragSnapTarget.Value, targetScreen) Then
                    Dim handle = New Rectangle With {.Width = 16.0, .Height = 16.0,
                                                     .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0}
                    Canvas.SetLeft(handle, targetScreen.X - 8.0)
                    Canvas.SetTop(handle, targetScreen.Y - 8.0)
                    elementEditingOverlay.Children.Add(handle)
                End If
            End If

            ' Region points are already in screen coordinates, so they are not projected, and
            ' fewer than two points draws nothing.
            Dim points = controller.SelectionRegionPoints(Me)
            If points.Length >= 2 Then
                ' Crossing selection is shown green and window selection blue; the fill reuses
                ' that colour at alpha 25 of 255.
                Dim regionColor = If(controller.IsCrossingSelection(Me), Colors.SeaGreen, Colors.RoyalBlue)
                elementEditingOverlay.Children.Add(New Polygon With {.Points = New PointCollection(points.Select(Function(p) New Point(CDbl(p.X), CDbl(p.Y)))),
                                                                      .Stroke = New SolidColorBrush(regionColor), .StrokeThickness = 1.5,
                                                                      .StrokeDashArray = New DoubleCollection From {4.0, 3.0},
                                                                      .Fill = New SolidColorBrush(Color.FromArgb(25, regionColor.R, regionColor.G, regionColor.B))})
                If controller.SelectionMode = GeometrySelectionMode.Polygon Then
                    ' Every region point except the last gets a small orange handle.
                    For Each regionPoint In points.Take(points.Length - 1)
                        Dim handle = New Ellipse With {.Width = 6.0, .Height = 6.0, .Fill = Brushes.Orange}
                        Canvas.SetLeft(handle, regionPoint.X - 3.0F)
                        Canvas.SetTop(handle, regionPoint.Y - 3.0F)
                        elementEditingOverlay.Children.Add(handle)
                    Next
                    ' The first point is ringed in green when the controller reports the polygon
                    ' can close, given the last point and 8.0.
                    If controller.CanCloseSelectionPolygon(points.Last, Me, 8.0F) Then
                        Dim firstPoint = points(0)
                        Dim handle = New Ellipse With {.Width = 14.0, .Height = 14.0,
                                                       .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0}
                        Canvas.SetLeft(handle, firstPoint.X - 7.0F)
                        Canvas.SetTop(handle, firstPoint.Y - 7.0F)
                        elementEditingOverlay.Children.Add(handle)
                    End If
                End If
            End If

            ' The hovered index is passed only in pointer mode; otherwise -1 is passed.
            Dim measurement = controller.GetVertexMeasurement(If(controller.SelectionMode = GeometrySelectionMode.Pointer, _elementHover3D, -1))
            Dim measurementScreen As Point
            ' The measurement tip appears only when its point projects inside the viewport bounds.
            If measurement IsNot Nothing AndAlso ProjectBenched3DVertex(measurement.Position, measurementScreen) AndAlso
               measurementScreen.X >= 0.0 AndAlso measurementScreen.Y >= 0.0 AndAlso
               measurementScreen.X <= viewport.ActualWidth AndAlso measurementScreen.Y <= viewport.ActualHeight Then
                ' MaxWidth is the smaller of 320 and the viewport width minus 28, but never below
                ' 1, so a very narrow viewport still gives a valid width.
                Dim measurementTip = New Border With {.Child = New TextBlock With {.Text = measurement.DisplayText, .Foreground = Brushes.WhiteSmoke, .TextWrapping = TextWrapping.Wrap,
                                                                              .MaxWidth = Math.Max(1.0, Math.Min(320.0, viewport.ActualWidth - 28.0))},
                                                .Padding = New Thickness(6.0, 5.0, 6.0, 5.0),
                                                .Background = New SolidColorBrush(Color.FromArgb(235, 30, 35, 40)),
                                                .BorderBrush = Brushes.DarkOrange, .BorderThickness = New Thickness(1.0),
                                                .IsHitTestVisible = False}
                ' Measuring with unlimited space fills DesiredSize before layout, which the
                ' clamping below needs.
                measurementTip.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
                ' The tip sits 16 px right of and below the point, kept 2 px inside the edges. For
                ' example, with an 800 px wide viewport and a 200 px wide tip, the left edge is at
                ' most 598, so a point at x = 700 puts the tip at 598 and not 716. Math.Max keeps
                ' the upper bound at least 2 when the tip is wider than the viewport.
                Canvas.SetLeft(measurementTip, Clamp(measurementScreen.X + 16.0, 2.0, Math.Max(2.0, viewport.ActualWidth - measurementTip.DesiredSize.Width - 2.0)))
                Canvas.SetTop(measurementTip, Clamp(measurementScreen.Y + 16.0, 2.0, Math.Max(2.0, viewport.ActualHeight - measurementTip.DesiredSize.Height - 2.0)))
                elementEditingOverlay.Children.Add(measurementTip)
            End If
        End If
    End Sub

#End Region

#Region "3D Entities Selection And Editing"

    ''' <summary>
    ''' Cancels every other 3D gesture or tool, then resets entity selection, so that only one
    ''' interaction is in progress when entity selection starts.
    ''' </summary>
    Public Sub PrepareEntitySelection()
        CancelPan()
        CancelSectionDrawing3D()
        CancelMeasurement()
        CancelNotePlacement()
        CancelBenchedSurfaceVertexSelection(False)
        CancelarDibujo()
        CancelZoomRectangle3D()
        _proyecto?.EntitySelection.Cancel()
    End Sub

    ''' <summary>
    ''' Entity selection works only on the active viewport with a project, and only when no element
    ''' editing, measuring, section drawing, zoom rectangle, note placement, benched vertex
    ''' selection or polygon tool is active.
    ''' </summary>
    Private Function CanSelectEntities3D() As Boolean
        Return IsActiveViewport AndAlso _proyecto IsNot Nothing AndAlso
            Not _proyecto.ElementEditor.IsActive AndAlso Not IsMeasuring AndAlso
            Not IsDrawingSection3D AndAlso Not _zoomRectangleActive AndAlso Not _placingNote3D AndAlso Not IsSelectingBenchedSurfaceVertex AndAlso
            (_polyTool Is Nothing OrElse Not _polyTool.IsActive)
    End Function

    ''' <summary>
    ''' An event already handled by another handler is ignored. In pointer mode the press only
    ''' records its position; the pick waits for the button release, so dragging the camera is not
    ''' taken for a click.
    ''' </summary>
    Private Sub EntityDown3D(sender As Object, e As MouseButtonEventArgs) Handles viewport.PreviewMouseLeftButtonDown
        If e.Handled OrElse Not CanSelectEntities3D() Then Return
        Dim p = e.GetPosition(viewport)
        Dim controller = _proyecto.EntitySelection
        viewport.Focus()
        If controller.Mode = GeometrySelectionMode.Pointer Then
            _entityPointerStart3D = p
            Return
        End If
        ' The other modes pass Shift, Control and double-click state to the controller, and
        ' capture the mouse only when the controller started a rectangle.
        controller.Down(New PointF(CSng(p.X), CSng(p.Y)), AddressOf EditProjection3D, Me,
                        (Keyboard.Modifiers And ModifierKeys.Shift) <> 0, (Keyboard.Modifiers And ModifierKeys.Control) <> 0,
                        e.ClickCount >= 2)
        If controller.IsRectangle(Me) Then
            _entityCaptured3D = True
            viewport.CaptureMouse()
        End If
        UpdateElementEditingOverlay3D()
        e.Handled = True
    End Sub

    Private Sub EntityMove3D(sender As Object, e As MouseEventArgs) Handles viewport.PreviewMouseMove
        ' Moves are forwarded only while a selection region exists.
        If Not CanSelectEntities3D() OrElse Not _proyecto.EntitySelection.HasRegion(Me) Then Return
        Dim p = e.GetPosition(viewport)
        _proyecto.EntitySelection.Move(New PointF(CSng(p.X), CSng(p.Y)), Me)
        UpdateElementEditingOverlay3D()
        e.Handled = True
    End Sub

    Private Sub EntityUp3D(sender As Object, e As MouseButtonEventArgs) Handles viewport.PreviewMouseLeftButtonUp
        ' The pointer start is cleared even when selection is not allowed, so a press recorded
        ' earlier cannot produce a pick later.
        If Not CanSelectEntities3D() Then
            _entityPointerStart3D = Nothing
            Return
        End If
        Dim p = e.GetPosition(viewport)
        Dim controller = _proyecto.EntitySelection
        Dim screen As New PointF(CSng(p.X), CSng(p.Y))
        If controller.IsRectangle(Me) Then
            controller.FinishRectangle(screen, Me)
            _entityCaptured3D = False
            viewport.ReleaseMouseCapture()
            e.Handled = True
        ElseIf _entityPointerStart3D.HasValue Then
            Dim start = _entityPointerStart3D.Value
            _entityPointerStart3D = Nothing
            ' Movement over 5 px is not treated as a click. For example, a press at (100,100) and
            ' release at (103,104) is exactly 5 and picks, while (104,104) is about 5.66 and
            ' returns without picking or redrawing.
            If (p - start).Length > 5.0 Then Return
            Dim camera = TryCast(viewport.Camera, ProjectionCamera)
            If camera Is Nothing Then Return
            Dim look = camera.LookDirection
            ' The depth callback is the dot product of a vertex with the camera look direction, so
            ' larger values lie farther along the view. The last argument tells the controller
            ' whether the camera is perspective.
            controller.Pick(screen, AddressOf EditProjection3D,
                (Keyboard.Modifiers And ModifierKeys.Shift) <> 0, (Keyboard.Modifiers And ModifierKeys.Control) <> 0,
                Function(vertex As Point3D) vertex.X * look.X + vertex.Y * look.Y + vertex.Z * look.Z, TypeOf camera Is PerspectiveCamera)
            e.Handled = True
        End If
        UpdateElementEditingOverlay3D()
    End Sub

    Private Sub EntityCaptureLost3D(sender As Object, e As MouseEventArgs) Handles viewport.LostMouseCapture
        ' Only capture taken by entity selection is handled here; the element editor has its own
        ' capture-lost handler.
        If Not _entityCaptured3D OrElse _proyecto Is Nothing Then Return
        _entityCaptured3D = False
        _proyecto.EntitySelection.Cancel()
        UpdateElementEditingOverlay3D()
    End Sub

    Private Sub EntityKey3D(sender As Object, e As KeyEventArgs) Handles viewport.PreviewKeyDown
        ' Keys are handled only while a region exists. Enter closes the polygon, Escape cancels
        ' and drops capture, and every other key passes through unhandled.
        If Not CanSelectEntities3D() OrElse Not _proyecto.EntitySelection.HasRegion(Me) Then Return
        If e.Key = Key.Enter Then
            _proyecto.EntitySelection.FinishPolygon(Me)
        ElseIf e.Key = Key.Escape Then
            _proyecto.EntitySelection.Cancel()
            _entityCaptured3D = False
            viewport.ReleaseMouseCapture()
        Else
            Return
        End If
        UpdateElementEditingOverlay3D()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws the entity selection region, and releases entity capture once the controller no longer
    ''' reports a rectangle in progress.
    ''' </summary>
    Private Sub DrawEntitySelectionOverlay3D()
        Dim controller = _proyecto.EntitySelection
        Dim region = controller.RegionPoints(Me)
        If _entityCaptured3D AndAlso Not controller.IsRectangle(Me) Then
            _entityCaptured3D = False
            viewport.ReleaseMouseCapture()
        End If
        ' A region with fewer than two points draws nothing.
        If region.Length < 2 Then Return
        elementEditingOverlay.Children.Add(New Polygon With {
            .Points = New PointCollection(region.Select(Function(p) New Point(CDbl(p.X), CDbl(p.Y)))),
            .Stroke = Brushes.RoyalBlue, .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection From {4.0, 3.0},
            .Fill = New SolidColorBrush(Color.FromArgb(25, 65, 105, 225))})
        ' When the controller reports the region can close at its last point, the first point gets
        ' a 14 px green ring.
        If controller.CanClose(region.Last, Me) Then
            Dim firstPoint = region(0)
            Dim handle = New Ellipse With {.Width = 14.0, .Height = 14.0,
                                           .Stroke = Brushes.LimeGreen, .StrokeThickness = 2.0}
            Canvas.SetLeft(handle, firstPoint.X - 7.0F)
            Canvas.SetTop(handle, firstPoint.Y - 7.0F)
            elementEditingOverlay.Children.Add(handle)
        End If
    End Sub

#End Region

End Class
