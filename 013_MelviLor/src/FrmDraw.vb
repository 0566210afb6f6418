' Routes mouse input on the 2D canvas to the project's geometry element editor while that editor
' is active, and paints the editor's overlays, the cleanup diagnostics and the dynamic-information
' marker over the scene. Mouse-down starts a region selection, an insertion drag or a pointer
' drag, and takes canvas capture only while a drag or rectangle is in progress. Mouse-move and
' mouse-up keep feeding the same editor until capture is released. Losing capture cancels whatever
' the editor or entity selection still reports as running. Change notifications that may arrive on
' other threads are marshalled back to the UI thread before the canvas is invalidated.
Imports System.Text.Encoding
Imports System.Text.Json
Imports RMFreePhreatic.Wells
Imports System.Text.RegularExpressions
Imports GarmeRen
Imports GalvaRo
Imports RMLabels
Imports RMFreeCore.Localization

Partial Public Class FrmDraw
    ''' <summary>
    ''' True while the canvas holds mouse capture for an editor drag or rectangle selection;
    ''' RefreshElementEditingState clears it and releases capture once the editor no longer wants
    ''' the pointer.
    ''' </summary>
    Private _elementCaptured As Boolean
    ''' <summary>
    ''' Insertion point under the cursor, computed only in pointer mode with no modifier keys held;
    ''' cleared on mouse-down and painted as a green cross-box when the editor allows insertion by
    ''' dragging.
    ''' </summary>
    Private _elementInsertionHover As GeometryInsertionHit
    ''' <summary>
    ''' Only one context menu is kept alive: the previous one is closed and disposed before a new
    ''' one replaces it.
    ''' </summary>
    Private _elementContextMenu As ContextMenuStrip
    Private _placingNote As Boolean
    ''' <summary>
    ''' Screen rectangle of the last reversible zoom frame; drawing the same reversible frame again
    ''' erases it, which PrepareElementEditing relies on.
    ''' </summary>
    Private zoomLastScreenRect As Rectangle
    Public Event MouseWorldChanged As MouseWorldChangedEventHandler
    ''' <summary>
    ''' A Nothing tool counts as inactive in CanSelectEntities2D.
    ''' </summary>
    Private _polyTool As DrawPolylineTool


    Private Const MaxViewHistory As Integer = 30

    ''' <summary>
    ''' Each edge and point is drawn twice, first with a 5-pixel pen in the theme's contrast colour
    ''' and then with a 2-pixel coloured pen on top, giving an outlined mark on either theme. Points
    ''' become circles of radius 5 centred on the projection. Anything whose projected coordinates
    ''' are not finite is skipped.
    ''' </summary>
    Private Sub DrawCleanupDiagnostics(g As Graphics)
        If Proyecto Is Nothing Then Return

        Using normalPen As New Pen(If(_darkMode, Color.Black, Color.White), 5)
            Using debugPen As New Pen(If(_darkMode, Color.Orange, Color.Crimson), 2)
                For Each edge As LineSegment In Proyecto.CleanupDiagnosticEdges
                    Dim p1 = EditProjectPoint(edge.StartPoint)
                    Dim p2 = EditProjectPoint(edge.EndPoint)
                    If IsFinite(p1.X) AndAlso IsFinite(p1.Y) AndAlso
                           IsFinite(p2.X) AndAlso IsFinite(p2.Y) Then
                        g.DrawLine(normalPen, p1, p2)
                        g.DrawLine(debugPen, p1, p2)
                    End If
                Next

                For Each point As Point3D In Proyecto.CleanupDiagnosticPoints
                    Dim p = EditProjectPoint(point)
                    If IsFinite(p.X) AndAlso IsFinite(p.Y) Then
                        g.DrawEllipse(normalPen, p.X - 5, p.Y - 5, 10, 10)
                        g.DrawEllipse(debugPen, p.X - 5, p.Y - 5, 10, 10)
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Listeners get the snapped point when one exists and is finite, otherwise the free cursor
    ''' point; the final flag tells them which of the two they received.
    ''' </summary>
    Private Sub PublishCursorCoordinates(freePoint As Point3D, Optional snappedPoint As Point3D? = Nothing)
        Dim hasSnap As Boolean = snappedPoint.HasValue AndAlso
                                 CursorCoordinateReadout.IsFinite(snappedPoint.Value)
        Dim displayPoint As Point3D = If(hasSnap, snappedPoint.Value, freePoint)
        RaiseEvent MouseWorldChanged(displayPoint.X, displayPoint.Y, displayPoint.Z, ViewportState.TipoVista, hasSnap)
    End Sub

    ''' <summary>
    ''' Can be raised from a non-UI thread, so it re-posts itself with BeginInvoke, which does not
    ''' block the caller. It returns early once the form is disposing, because posting to a
    ''' destroyed handle would throw.
    ''' </summary>
    Private Sub OnDynamicInformationPointChanged()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf OnDynamicInformationPointChanged))
            Return
        End If
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>The cleanup diagnostics are drawn over the scene at each paint; same threading as above.</summary>
    Private Sub CleanupDiagnosticsChanged()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf CleanupDiagnosticsChanged))
            Return
        End If
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Paints a black 4-pixel ring under a yellow 2-pixel ring of radius 7, then a black 6-pixel
    ''' dot with a yellow 3-pixel centre, so the marker stays visible on any background.
    ''' </summary>
    Private Sub DrawDynamicInformationMarker(g As Graphics)
        Dim marker As Point3D? = Proyecto.DynamicInformationPoint
        If Not marker.HasValue Then Return

        Dim p As PointF = EditProjectPoint(marker.Value)
        If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Return

        Using outlinePen As New Pen(Color.Black, 4)
            Using markerPen As New Pen(Color.Yellow, 2)
                g.DrawEllipse(outlinePen, p.X - 7, p.Y - 7, 14, 14)
                g.DrawEllipse(markerPen, p.X - 7, p.Y - 7, 14, 14)
                g.FillEllipse(Brushes.Black, p.X - 3, p.Y - 3, 6, 6)
                g.FillEllipse(Brushes.Yellow, p.X - 1.5F, p.Y - 1.5F, 3, 3)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Leaving the canvas clears the dynamic-information point; the null-conditional call covers a
    ''' form with no project loaded.
    ''' </summary>
    Private Sub DynamicInformationMouseLeave(sender As Object, e As EventArgs) Handles pnlCanvas.MouseLeave
        Proyecto?.ClearDynamicInformation()
    End Sub

    ''' <summary>
    ''' While the editor is active it sets its own cursor in HandleElementMouseMove, so the cursor
    ''' is only reset here once editing has ended.
    ''' </summary>
    Public Sub RefreshElementEditingState()
        If Proyecto Is Nothing Then Return

        If _elementCaptured AndAlso Not Proyecto.ElementEditor.WantsPointerCapture(Me) Then
            _elementCaptured = False
            pnlCanvas.Capture = False
        End If
        If Not Proyecto.ElementEditor.IsActive Then
            pnlCanvas.Cursor = If(IsPanning, Cursors.Hand, Cursors.Default)
        End If
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Cancels every other canvas interaction so the element editor has sole control of the
    ''' pointer. Any zoom frame still on screen is erased by redrawing the same reversible frame,
    ''' and then the zoom flags are reset.
    ''' </summary>
    Public Sub PrepareElementEditing()
        CancelPan()
        Proyecto?.EntitySelection.Cancel()
        CancelSectionDrawing()
        CancelNotePlacement()
        EndLinearGeometry(True)
        CancelarDibujoPolilinea()
        If zoomHasLastRect Then
            ControlPaint.DrawReversibleFrame(zoomLastScreenRect, Color.Cyan, FrameStyle.Dashed)
        End If
        zoomBoxActive = False
        zoomDragging = False
        zoomHasLastRect = False
    End Sub

    ''' <summary>
    ''' This projection is passed as a delegate to the editor's hit tests and region handling; its
    ''' coordinates are whole pixels because WorldToScreen returns a Point.
    ''' </summary>
    Private Function EditProjectPoint(point As Point3D) As PointF
        Dim screenPoint As Point = WorldToScreen(point)
        Return New PointF(screenPoint.X, screenPoint.Y)
    End Function

    ''' <summary>
    ''' Returns True when the event has been consumed and False when the caller should handle it
    ''' instead: the editor is inactive, or a button other than left or right was pressed.
    ''' </summary>
    Private Function HandleElementMouseDown(e As MouseEventArgs) As Boolean
        If Proyecto Is Nothing OrElse Not Proyecto.ElementEditor.IsActive Then Return False

        Dim editor As GeometryElementEditor = Proyecto.ElementEditor

        ' A right click opens the selection menu when the editor allows one; otherwise it cancels
        ' the current edit and drops capture.
        If e.Button = MouseButtons.Right Then
            Dim menu As ContextMenuStrip = CreateElementContextMenu2D()
            If menu IsNot Nothing Then
                _elementContextMenu?.Close()
                _elementContextMenu?.Dispose()
                _elementContextMenu = menu
                menu.Show(pnlCanvas, e.Location)
                Return True
            End If
            editor.Cancel()
            pnlCanvas.Capture = False
            pnlCanvas.Invalidate()
            Return True
        End If

        If e.Button <> MouseButtons.Left Then Return False

        pnlCanvas.Focus()

        ' In the region selection modes the Shift and Control states, a double click and an
        ' 8-pixel tolerance go to the editor. Capture is held only while a rectangle is being
        ' dragged.
        If editor.SelectionMode <> GeometrySelectionMode.Pointer Then
            editor.RegionPointerDown(e.Location, AddressOf EditProjectPoint, Me,
                                     (Control.ModifierKeys And Keys.Shift) <> Keys.None,
                                     (Control.ModifierKeys And Keys.Control) <> Keys.None,
                                     e.Clicks >= 2, 8.0F)
            _elementCaptured = editor.IsSelectingRectangle(Me)
            pnlCanvas.Capture = _elementCaptured
            pnlCanvas.Invalidate()
            Return True
        End If

        ' In pointer mode an element hit test uses 10 pixels and the insertion hit test uses 8
        ' pixels, the latter only with no modifier keys held. An ordinary pointer-down with the
        ' hit index runs when there is no insertion hit or the editor refuses to start an
        ' insertion drag.
        Dim hitIndex As Integer = editor.HitTest(e.Location, AddressOf EditProjectPoint, 10.0, Nothing, False)
        Dim insertionHit As GeometryInsertionHit = If(Control.ModifierKeys = Keys.None,
                                                      editor.HitTestInsertion(e.Location, AddressOf EditProjectPoint, 8.0, Nothing, False),
                                                      Nothing)
        If insertionHit Is Nothing OrElse Not editor.BeginInsertionDrag(insertionHit, ScreenToWorld(e.Location)) Then
            editor.PointerDown(hitIndex, ScreenToWorld(e.Location),
                               (Control.ModifierKeys And Keys.Shift) <> Keys.None,
                               (Control.ModifierKeys And Keys.Control) <> Keys.None)
        End If
        ' Clearing the hover removes the insertion marker, and capture is taken only if a drag
        ' actually began, so moves and the release keep arriving even outside the canvas.
        _elementInsertionHover = Nothing
        _elementCaptured = editor.IsDragging
        pnlCanvas.Capture = _elementCaptured
        pnlCanvas.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no editor or its selection does not allow a menu, which makes
    ''' the right-click path cancel the edit instead. The menu joins the form's components
    ''' container, and the item handlers close over the current editor instance. The invert-faces
    ''' item appears only when the editor reports it can invert the selected faces.
    ''' </summary>
    Private Function CreateElementContextMenu2D() As ContextMenuStrip
        Dim editor As GeometryElementEditor = Proyecto?.ElementEditor
        If editor Is Nothing OrElse Not editor.CanOpenSelectionMenu Then Return Nothing

        Dim menu As New ContextMenuStrip(components)
        Dim moveItem As New ToolStripMenuItem(LocalizationService.T("MainWindow", "Edit.Move")) With {.Name = "editMove"}
        Dim deleteItem As New ToolStripMenuItem(LocalizationService.T("MainWindow", "Edit.Delete")) With {.Name = "editDelete"}
        AddHandler moveItem.Click, Sub(sender, args) editor.SetAction(GeometryEditAction.Move)
        AddHandler deleteItem.Click, Sub(sender, args) editor.DeleteSelected()
        menu.Items.Add(moveItem)
        menu.Items.Add(deleteItem)

        If editor.CanInvertSelectedFaces Then
            Dim invertItem As New ToolStripMenuItem(LocalizationService.T("MainWindow", "Edit.InvertFaces")) With {.Name = "editInvertFaces"}
            AddHandler invertItem.Click, Sub(sender, args) editor.InvertSelectedFaces()
            menu.Items.Add(invertItem)
        End If

        AplicarTemaMenuContextual(menu)
        Return menu
    End Function

    ''' <summary>
    ''' Checks are made in priority order: an open selection region is updated first, then an active
    ''' drag is moved with snapping, and only in pointer mode with neither running are the hover and
    ''' insertion hover recomputed. The coordinates published carry the drag snap target when there
    ''' is one.
    ''' </summary>
    Private Function HandleElementMouseMove(e As MouseEventArgs) As Boolean
        If Proyecto Is Nothing OrElse Not Proyecto.ElementEditor.IsActive Then Return False

        Dim editor As GeometryElementEditor = Proyecto.ElementEditor
        If editor.HasSelectionRegion(Me) Then
            editor.UpdateSelectionRegion(e.Location, Me)
        ElseIf editor.IsDragging Then
            editor.UpdateDragWithSnapping(ScreenToWorld(e.Location), e.Location, AddressOf EditProjectPoint, ViewportState.SnapTolerancePx)
        ElseIf editor.SelectionMode = GeometrySelectionMode.Pointer Then
            _elementHover = editor.HitTest(e.Location, AddressOf EditProjectPoint, 10.0, Nothing, False)
            _elementInsertionHover = If(Control.ModifierKeys = Keys.None,
                                        editor.HitTestInsertion(e.Location, AddressOf EditProjectPoint, 8.0, Nothing, False),
                                        Nothing)
        End If

        pnlCanvas.Cursor = If(editor.Action = GeometryEditAction.Move, Cursors.SizeAll, Cursors.Cross)
        PublishCursorCoordinates(ScreenToWorld(e.Location), editor.DragSnapTarget)
        pnlCanvas.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' On release the drag is updated once more at the release position before EndDrag, so the
    ''' final movement and snap are kept. It returns True for any button while the editor is active,
    ''' so the caller does nothing further.
    ''' </summary>
    Private Function HandleElementMouseUp(e As MouseEventArgs) As Boolean
        If Proyecto Is Nothing OrElse Not Proyecto.ElementEditor.IsActive Then Return False

        If e.Button = MouseButtons.Left AndAlso Proyecto.ElementEditor.IsSelectingRectangle(Me) Then
            Proyecto.ElementEditor.FinishSelectionRectangle(e.Location, Me)
            pnlCanvas.Capture = False
            pnlCanvas.Invalidate()
            Return True
        End If

        If e.Button = MouseButtons.Left AndAlso Proyecto.ElementEditor.IsDragging Then
            Proyecto.ElementEditor.UpdateDragWithSnapping(ScreenToWorld(e.Location), e.Location, AddressOf EditProjectPoint, ViewportState.SnapTolerancePx)
            Proyecto.ElementEditor.EndDrag()
            pnlCanvas.Capture = False
            pnlCanvas.Invalidate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' The selection is finished or the drag ended before Capture is cleared in
    ''' HandleElementMouseUp, so by then this only cancels operations the editor still reports as
    ''' running, such as those interrupted by a capture loss mid-drag.
    ''' </summary>
    Private Sub ElementCaptureChanged(sender As Object, e As EventArgs) Handles pnlCanvas.MouseCaptureChanged
        If Not pnlCanvas.Capture AndAlso Proyecto IsNot Nothing Then
            If Proyecto.ElementEditor.IsDragging OrElse Proyecto.ElementEditor.IsSelectingRectangle(Me) Then
                Proyecto.ElementEditor.Cancel()
                pnlCanvas.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overlays are layered in this order: vertex dots in vertex mode, highlighted elements with
    ''' their handles, the drag reference ring, the connection preview, the insertion marker, the
    ''' snap target and the selection region. Later layers therefore paint over earlier ones.
    ''' </summary>
    Private Sub DrawElementEditing(graphics As Graphics)
        If Proyecto Is Nothing OrElse Not Proyecto.ElementEditor.IsActive Then Return

        Dim editor As GeometryElementEditor = Proyecto.ElementEditor
        Using vertexBrush As New SolidBrush(Color.FromArgb(180, 60, 110, 255))
            Using handleBrush As New SolidBrush(Color.Orange)
                Using selectionPen As New Pen(Color.Orange, 3)
                    If editor.Kind = GeometryElementKind.Vertex Then
                        For Each element As GeometryEditElement In editor.Elements
                            Dim p As PointF = EditProjectPoint(element.Points(0))
                            graphics.FillEllipse(vertexBrush, p.X - 3, p.Y - 3, 6, 6)
                        Next
                    End If

                    ' ToList makes a new list, so adding the hovered element does not change the
                    ' editor's selection. The hover index is bounds-checked against the current
                    ' element count and ignored while dragging.
                    Dim highlighted As List(Of GeometryEditElement) = editor.SelectedElements.ToList()
                    If editor.SelectionMode = GeometrySelectionMode.Pointer AndAlso Not editor.IsDragging AndAlso
                       _elementHover >= 0 AndAlso _elementHover < editor.Elements.Count Then
                        highlighted.Add(editor.Elements(_elementHover))
                    End If

                    For Each element As GeometryEditElement In highlighted
                        Dim screenPoints As PointF() = element.Points.Select(Function(worldPoint) EditProjectPoint(worldPoint)).ToArray()
                        If screenPoints.Length > 1 Then
                            graphics.DrawLines(selectionPen, screenPoints)
                        End If
                        ' DrawLines only connects points 0-1-2, so a triangular face needs this
                        ' extra 2-to-0 segment to close its outline.
                        If editor.Kind = GeometryElementKind.Face AndAlso screenPoints.Length = 3 Then
                            graphics.DrawLine(selectionPen, screenPoints(2), screenPoints(0))
                        End If
                        If Not element.IsGroupBounds Then
                            For Each handle As PointF In screenPoints
                                graphics.FillEllipse(handleBrush, handle.X - 4, handle.Y - 4, 8, 8)
                            Next
                        End If
                    Next

                    If editor.DragReference.HasValue Then
                        Dim reference As PointF = EditProjectPoint(editor.DragReference.Value)
                        Using referencePen As New Pen(Color.DeepSkyBlue, 2)
                            graphics.DrawEllipse(referencePen, reference.X - 6, reference.Y - 6, 12, 12)
                        End Using
                    End If

                    For Each segment As LineSegment In editor.DragConnectionPreview
                        graphics.DrawLine(selectionPen, EditProjectPoint(segment.StartPoint), EditProjectPoint(segment.EndPoint))
                    Next

                    If editor.CanInsertByDragging AndAlso _elementInsertionHover IsNot Nothing Then
                        Dim insertion As PointF = EditProjectPoint(_elementInsertionHover.Point)
                        Using insertionPen As New Pen(Color.LimeGreen, 2)
                            graphics.DrawRectangle(insertionPen, insertion.X - 6, insertion.Y - 6, 12, 12)
                            graphics.DrawLine(insertionPen, insertion.X - 9, insertion.Y, insertion.X + 9, insertion.Y)
                            graphics.DrawLine(insertionPen, insertion.X, insertion.Y - 9, insertion.X, insertion.Y + 9)
                        End Using
                    End If

                    If editor.DragSnapTarget.HasValue Then
                        Dim snap As PointF = EditProjectPoint(editor.DragSnapTarget.Value)
                        Using snapPen As New Pen(Color.LimeGreen, 2)
                            graphics.DrawRectangle(snapPen, snap.X - 8, snap.Y - 8, 16, 16)
                        End Using
                    End If

                    ' Two region points are drawn as a dashed line; three or more become a dashed
                    ' polygon over a fill at alpha 25. The colour is sea green for a crossing
                    ' selection and royal blue otherwise.
                    Dim regionPoints As PointF() = editor.SelectionRegionPoints(Me)
                    If regionPoints.Length >= 2 Then
                        Dim regionColor As Color = If(editor.IsCrossingSelection(Me), Color.SeaGreen, Color.RoyalBlue)
                        Using regionPen As New Pen(regionColor, 1.5F)
                            Using regionBrush As New SolidBrush(Color.FromArgb(25, regionColor))
                                regionPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
                                If regionPoints.Length >= 3 Then
                                    graphics.FillPolygon(regionBrush, regionPoints)
                                    graphics.DrawPolygon(regionPen, regionPoints)
                                Else
                                    graphics.DrawLines(regionPen, regionPoints)
                                End If

                                ' In polygon mode every region vertex except the last gets a
                                ' handle dot. A green ring marks the first vertex when the editor
                                ' reports the polygon can be closed within 8 pixels.
                                If editor.SelectionMode = GeometrySelectionMode.Polygon Then
                                    For Each regionVertex As PointF In regionPoints.Take(regionPoints.Length - 1)
                                        graphics.FillEllipse(handleBrush, regionVertex.X - 3, regionVertex.Y - 3, 6, 6)
                                    Next
                                    If editor.CanCloseSelectionPolygon(regionPoints.Last(), Me, 8.0F) Then
                                        Dim firstPoint As PointF = regionPoints(0)
                                        Using closePen As New Pen(Color.LimeGreen, 2)
                                            graphics.DrawEllipse(closePen, firstPoint.X - 7, firstPoint.Y - 7, 14, 14)
                                        End Using
                                    End If
                                End If
                            End Using
                        End Using
                    End If
                End Using
            End Using
        End Using

        ' Called after all the pens and brushes above have been disposed, since it creates its
        ' own.
        DrawVertexMeasurement(graphics)
    End Sub

    ''' <summary>
    ''' The hovered index is passed only in pointer mode, otherwise -1. Nothing is drawn unless the
    ''' anchor projects inside the canvas.
    ''' </summary>
    Private Sub DrawVertexMeasurement(graphics As Graphics)
        Dim measurement As GeometryVertexMeasurement = Proyecto.ElementEditor.GetVertexMeasurement(
            If(Proyecto.ElementEditor.SelectionMode = GeometrySelectionMode.Pointer, _elementHover, -1))
        If measurement Is Nothing Then Return

        Dim anchor As PointF = EditProjectPoint(measurement.Position)
        If Not IsFinite(anchor.X) OrElse Not IsFinite(anchor.Y) OrElse
           anchor.X < 0 OrElse anchor.Y < 0 OrElse
           anchor.X > pnlCanvas.Width OrElse anchor.Y > pnlCanvas.Height Then Return

        Dim text As String = measurement.DisplayText()
        ' The wrap width is the canvas width less 24, capped at 320 and at least 1; for example, a
        ' 200-pixel canvas gives 176 and a 10-pixel canvas gives 1.
        Dim maxWidth As Integer = Math.Max(1, Math.Min(320, pnlCanvas.Width - 24))
        Dim textSize As SizeF = graphics.MeasureString(text, pnlCanvas.Font, maxWidth)
        Dim boxWidth As Single = textSize.Width + 12.0F
        Dim boxHeight As Single = textSize.Height + 10.0F
        ' The box sits 16 pixels right of and below the anchor, clamped to a 2-pixel margin. For
        ' example, with a canvas width of 400, a box width of 112 and anchor X 350, X would be 366
        ' but is clamped to 286. Math.Max keeps the upper bound from dropping below 2 on a tiny
        ' canvas.
        Dim boxX As Single = Clamp(anchor.X + 16.0F, 2.0F, Math.Max(2.0F, pnlCanvas.Width - boxWidth - 2.0F))
        Dim boxY As Single = Clamp(anchor.Y + 16.0F, 2.0F, Math.Max(2.0F, pnlCanvas.Height - boxHeight - 2.0F))

        Using backBrush As New SolidBrush(If(_darkMode, Color.FromArgb(235, 30, 35, 40), Color.FromArgb(245, 255, 255, 255)))
            Using textBrush As New SolidBrush(If(_darkMode, Color.WhiteSmoke, Color.Black))
                Using borderPen As New Pen(Color.DarkOrange, 1)
                    graphics.FillRectangle(backBrush, boxX, boxY, boxWidth, boxHeight)
                    graphics.DrawRectangle(borderPen, boxX, boxY, boxWidth, boxHeight)
                    graphics.DrawString(text, pnlCanvas.Font, textBrush, New RectangleF(boxX + 6.0F, boxY + 5.0F, textSize.Width, textSize.Height))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Entity selection is allowed only when a project is loaded and no other canvas mode is
    ''' active: element editing, measuring, box zoom, section or linear drawing, benched-surface
    ''' vertex picking, the polyline tool or note placement.
    ''' </summary>
    Private Function CanSelectEntities2D() As Boolean
        Return Proyecto IsNot Nothing AndAlso Not Proyecto.ElementEditor.IsActive AndAlso
               Not IsMeasuring AndAlso Not zoomBoxActive AndAlso Not IsDrawingSection AndAlso
               Not IsDrawingLinearGeometry AndAlso Not IsSelectingBenchedSurfaceVertex AndAlso
               (_polyTool Is Nothing OrElse Not _polyTool.IsActive) AndAlso
               Not _placingNote
    End Function

    ''' <summary>
    ''' Handles the same capture event as ElementCaptureChanged; if capture is lost while an entity
    ''' rectangle is being dragged, that selection is cancelled.
    ''' </summary>
    Private Sub EntityCaptureLost(sender As Object, e As EventArgs) Handles pnlCanvas.MouseCaptureChanged
        If Not pnlCanvas.Capture AndAlso Proyecto IsNot Nothing AndAlso Proyecto.EntitySelection.IsRectangle(Me) Then
            Proyecto.EntitySelection.Cancel()
            pnlCanvas.Invalidate()
        End If
    End Sub


End Class
