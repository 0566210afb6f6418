' Handles the 3D viewport's colored layer meshes, its 2D canvas overlays and its element editing.
' Overlays (cleanup diagnostics and the dynamic-information marker) project world points to screen
' and draw WPF shapes on canvases; they marshal to the UI thread and stop once the view is
' disposed. Mouse moves hand the screen position and a projection delegate to the project, which
' keeps the dynamic-information point that the marker redraw reads back. For editing, a
' left-button press picks a reference point and builds an edit plane through it, facing the
' camera, in coordinates relative to _center; the cursor is unprojected onto that plane before the
' editor is called. Group moves are previewed by wrapping each selected model's transform with a
' translation that is removed when the drag ends.
Imports Microsoft.Win32
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports HelixToolkit
Imports HelixToolkit.Maths
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GalvaRo.Capas
Imports GarmeRen
Imports PointF = System.Drawing.PointF

Partial Public Class Viewport3DView
    Inherits UserControl

#Region "Eventos Viewport"

    ''' <summary>
    ''' Raised by PublishCursorSnap with world X, Y, Z, the view type and a flag telling whether the
    ''' coordinates are valid.
    ''' </summary>
    Public Event MouseWorldChanged As MouseWorldChangedEventHandler
    ' Punto de referencia del plano de edición 3D. Se recalcula en cada MouseDown.

    Private Sub AddCapaState3D(ByVal index As Integer, ByVal faces As IEnumerable(Of CapaDisplayFace),
                               ByVal unitActive As Boolean)
        ' The same index later forms the EntityKey under which the finished model is registered.
        Dim group = _proyecto.Capas.Groups(index)
        Dim builder As New HelixToolkit.Geometry.MeshBuilder(True, False, False)
        Dim colors As New List(Of Color4)
        ' Normals come from the display faces, one per corner, and replace the geometry's normals
        ' once the mesh is built.
        Dim normals As New Vector3Collection

        ' Opacidad de la capa multiplicando la alfa que ya aporta cada vértice.
        Dim opacity As Single = CSng(Clamp(group.Opacity, 0.0, 1.0))

        For Each d In faces
            Dim color = ArgbToColor4(CapaDisplayGeometry.ColorArgb(group, d))
            color.Alpha *= opacity

            With d.Face
                builder.AddTriangle(ToVec3(.A), ToVec3(.B), ToVec3(.C))
            End With

            ' One color and one normal per triangle corner, so colors and normals stay
            ' index-aligned with the three positions each triangle adds.
            colors.Add(color)
            colors.Add(color)
            colors.Add(color)

            For Each normal In {d.NormalA, d.NormalB, d.NormalC}
                normals.Add(New Vector3(CSng(normal.X), CSng(normal.Y), CSng(normal.Z)))
            Next
        Next

        ' A layer with no faces gets no model and no registration, so nothing is stored for its
        ' key.
        If builder.Positions.Count = 0 Then Return

        Dim geometry = HelixToolkit.SharpDX.Converter.ToMeshGeometry3D(builder)
        geometry.Colors = New Color4Collection(colors)
        geometry.Normals = normals

        ' White diffuse with a vertex blending factor of 1 lets the per-vertex colors set the
        ' surface color; the specular term is kept weak.
        Dim material As New HelixToolkit.Wpf.SharpDX.PhongMaterial With {
            .DiffuseColor = New Color4(1, 1, 1, 1),
            .VertexColorBlendingFactor = 1,
            .AmbientColor = New Color4(0.25F, 0.25F, 0.25F, 1),
            .SpecularColor = New Color4(0.05F, 0.05F, 0.05F, 1),
            .SpecularShininess = 20F
        }
        _materials.Add(material)

        ' Transparent whenever the unit is inactive or the opacity is below 0.999, so only active
        ' layers at full opacity render as opaque.
        Dim model As New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D With {
            .Geometry = geometry,
            .Material = material,
            .CullMode = Global.SharpDX.Direct3D11.CullMode.Back,
            .IsTransparent = (Not unitActive) OrElse (opacity < 0.999F)
        }

        viewport.Items.Add(model)
        RegisterModel(New EntityKey(TipoEntidad.Capa, index, ""), model)
    End Sub
    Private Sub UpdateCleanupDiagnostics()
        ' No overlay canvas means there is nothing to draw into.
        If _disposed OrElse cleanupDiagnosticsOverlay Is Nothing Then Return
        ' Called off the UI thread, it queues itself on the dispatcher and returns; the redraw
        ' then runs asynchronously.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateCleanupDiagnostics))
            Return
        End If

        ' Cleared before the project check so that old markers vanish even when no project is
        ' loaded.
        cleanupDiagnosticsOverlay.Children.Clear()
        If _proyecto Is Nothing Then Return

        ' A dark background gets orange, e.g. RGB 30,30,30 sums to 90, which is under 380; a white
        ' background (765) gets crimson.
        Dim brush = If(CInt(viewport.BackgroundColor.R) + CInt(viewport.BackgroundColor.G) + CInt(viewport.BackgroundColor.B) < 380,
                       Brushes.Orange,
                       Brushes.Crimson)
        For Each segment In _proyecto.CleanupDiagnosticEdges
            Dim p1 = SectionProjection3D(segment.StartPoint)
            Dim p2 = SectionProjection3D(segment.EndPoint)
            ' A segment is drawn only when both projected endpoints are finite; any NaN or
            ' infinite coordinate drops the whole segment.
            If IsFinite(p1.X) AndAlso IsFinite(p1.Y) AndAlso
               IsFinite(p2.X) AndAlso IsFinite(p2.Y) Then
                cleanupDiagnosticsOverlay.Children.Add(New Line() With {
                    .X1 = p1.X, .Y1 = p1.Y, .X2 = p2.X, .Y2 = p2.Y,
                    .Stroke = brush, .StrokeThickness = 3})
            End If
        Next

        For Each point In _proyecto.CleanupDiagnosticPoints
            Dim projected = SectionProjection3D(point)
            If Not IsFinite(projected.X) OrElse Not IsFinite(projected.Y) Then Continue For
            Dim marker As New Ellipse() With {
                .Width = 12, .Height = 12, .Stroke = brush, .StrokeThickness = 3}
            ' Offsets of half the 12-pixel size center the circle on the projected point.
            Canvas.SetLeft(marker, projected.X - 6)
            Canvas.SetTop(marker, projected.Y - 6)
            cleanupDiagnosticsOverlay.Children.Add(marker)
        Next
    End Sub
    Private Sub ApplyViewportContextMenuTheme(ByVal menu As ContextMenu)
        ' Refresca brushes locales con los valores actuales; DynamicResource no
        ' se propaga a ventanas/ContextMenus fuera del árbol principal.
        For Each resourceKey In {"AppForegroundBrush", "MenuBackgroundBrush", "ToolbarBorderBrush",
                                 "ToolbarHoverBrush", "ToolbarCheckedBrush", "MenuHoverBackgroundBrush",
                                 "MenuHoverForegroundBrush", "MenuHoverBorderBrush", "MenuDisabledForegroundBrush"}
            ' Only keys that resolve are copied, so a missing theme key leaves the menu's own
            ' resource untouched.
            Dim resource = TryFindResource(resourceKey)
            If resource IsNot Nothing Then menu.Resources(resourceKey) = resource
        Next

        Dim appForeground = TryCast(TryFindResource("AppForegroundBrush"), Brush)
        Dim menuBackground = TryCast(TryFindResource("MenuBackgroundBrush"), Brush)
        ' Falls back to the system menu brushes when the theme brushes are missing or not brushes.
        menu.Foreground = If(appForeground, SystemColors.MenuTextBrush)
        menu.Background = If(menuBackground, SystemColors.MenuBrush)

        ' Based on the implicit MenuItem style when one is found; otherwise TryCast gives Nothing
        ' and the style has no base.
        Dim menuItemStyle As New Style(GetType(MenuItem), TryCast(TryFindResource(GetType(MenuItem)), Style))
        menuItemStyle.Setters.Add(New Setter(Control.ForegroundProperty, menu.Foreground))
        menuItemStyle.Setters.Add(New Setter(Control.BackgroundProperty, menu.Background))
        ' Disabled items show the system gray text color instead of the menu foreground.
        Dim disabledTrigger As New Trigger() With {.Property = UIElement.IsEnabledProperty, .Value = False}
        disabledTrigger.Setters.Add(New Setter(Control.ForegroundProperty, SystemColors.GrayTextBrush))
        menuItemStyle.Triggers.Add(disabledTrigger)
        ApplyViewportSubmenuStyle(menu.Items, menuItemStyle)
    End Sub
    Private Sub ApplyViewportSubmenuStyle(ByVal items As ItemCollection, ByVal itemStyle As Style)
        ' Recurses through submenus so items at every depth get the same style object.
        For Each menuItem In items.OfType(Of MenuItem)()
            menuItem.Style = itemStyle
            ApplyViewportSubmenuStyle(menuItem.Items, itemStyle)
        Next
    End Sub

    Private Sub PublishCursorSnap(Optional ByVal point As Point3D? = Nothing)
        ' A missing or non-finite point is published as NaN with the flag set to False, so
        ' listeners can clear their readout.
        If point.HasValue AndAlso CursorCoordinateReadout.IsFinite(point.Value) Then
            RaiseEvent MouseWorldChanged(point.Value.X, point.Value.Y, point.Value.Z, TipoVista.D3, True)
        Else
            RaiseEvent MouseWorldChanged(Double.NaN, Double.NaN, Double.NaN, TipoVista.D3, False)
        End If
    End Sub

    Private Sub UpdateDynamicInformationMarker3D()
        If _disposed Then Return
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateDynamicInformationMarker3D))
            Return
        End If
        ' The interval mark and live machines are refreshed before the project check, so they also
        ' update when no project is loaded.
        UpdateSondeoIntervalMark3D()
        UpdateLiveMachines3D()
        dynamicInformationOverlay.Children.Clear()
        If _proyecto Is Nothing Then Return

        If _proyecto.DynamicInformationPoint.HasValue Then
            Dim worldPoint = _proyecto.DynamicInformationPoint.Value
            Dim point = ProjectSondeoInformationEndpoint(worldPoint)
            If IsFinite(point.X) AndAlso IsFinite(point.Y) Then
                ' Black is drawn first with a stroke of 4 and yellow on top with a stroke of 2,
                ' giving a yellow ring with a dark outline; the -7 offsets center the 14-pixel
                ' ring.
                For Each color In {Brushes.Black, Brushes.Yellow}
                    Dim marker As New Ellipse() With {
                        .Width = 14, .Height = 14, .Stroke = color,
                        .StrokeThickness = If(color Is Brushes.Black, 4, 2)
                    }
                    Canvas.SetLeft(marker, point.X - 7)
                    Canvas.SetTop(marker, point.Y - 7)
                    dynamicInformationOverlay.Children.Add(marker)
                Next
                ' A 6-pixel filled dot centered by the -3 offsets marks the exact point inside the
                ' ring.
                Dim center As New Ellipse() With {
                    .Width = 6, .Height = 6, .Fill = Brushes.Yellow,
                    .Stroke = Brushes.Black, .StrokeThickness = 1.5
                }
                Canvas.SetLeft(center, point.X - 3)
                Canvas.SetTop(center, point.Y - 3)
                dynamicInformationOverlay.Children.Add(center)
            End If
        End If
    End Sub

    Private Sub DynamicInformationOverlaySizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) _
        Handles dynamicInformationOverlay.SizeChanged
        ' Screen positions depend on the overlay's size, so the marker is reprojected whenever it
        ' resizes.
        UpdateDynamicInformationMarker3D()
    End Sub
    Private Sub DynamicInformationMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles viewport.MouseMove
        Dim position = e.GetPosition(viewport)
        ' The project decides what the cursor is near, using the delegate to project its world
        ' points to this viewport's screen.
        _proyecto?.UpdateDynamicInformation(New PointF(CSng(position.X), CSng(position.Y)),
                                            AddressOf ProjectSondeoInformationEndpoint)
    End Sub

    Private Sub DynamicInformationMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) _
        Handles viewport.MouseLeave
        ' Leaving the viewport clears the project's dynamic information.
        _proyecto?.ClearDynamicInformation()
    End Sub

    Private Sub UpdateGroupMovePreview3D(ByVal editor As GeometryElementEditor)
        ' Outside a group drag, each model gets back the transform it had before the preview,
        ' which may be Nothing, and the preview map is emptied.
        If editor Is Nothing OrElse Not editor.IsEditingGroups OrElse Not editor.IsDragging Then
            For Each item In _groupMovePreview3D
                item.Key.Transform = item.Value.Item1
            Next
            _groupMovePreview3D.Clear()
            Return
        End If

        ' The wrappers are built once per drag, on the first call while the map is empty; later
        ' calls only change the offsets.
        If _groupMovePreview3D.Count = 0 Then
            Dim selectedEntities = editor.GroupMoveSelection.ToHashSet()
            For Each pair In _modelsByKey
                ' Only surface and triangle entities (the ones the editor shows as a bounding box) take part in a
                ' group move preview.
                If pair.Key.Tipo <> TipoEntidad.Superficie AndAlso pair.Key.Tipo <> TipoEntidad.Triangulo Then Continue For
                ' Selection is matched by type and group index only; the third part of the model
                ' key is not compared.
                If selectedEntities.Contains(New EntityRef With {.Tipo = pair.Key.Tipo, .GroupIndex = pair.Key.GroupIndex}) Then
                    For Each model In pair.Value
                        Dim originalTransform = model.Transform
                        Dim previewTransform As New Media3D.TranslateTransform3D()
                        Dim transformGroup As New Media3D.Transform3DGroup()
                        ' The original transform goes first so the preview translation is applied
                        ' after it.
                        If originalTransform IsNot Nothing Then transformGroup.Children.Add(originalTransform)
                        transformGroup.Children.Add(previewTransform)
                        _groupMovePreview3D(model) = (originalTransform, previewTransform)
                        model.Transform = transformGroup
                    Next
                End If
            Next
        End If

        ' Offsets are set, not added, so each call shows the total drag delta, e.g. a delta of (2,
        ' 0, -1) sets the translation to exactly that.
        Dim delta = editor.GroupMoveDelta
        For Each item In _groupMovePreview3D
            item.Value.Item2.OffsetX = delta.X
            item.Value.Item2.OffsetY = delta.Y
            item.Value.Item2.OffsetZ = delta.Z
        Next
    End Sub
    Private Function CreateElementContextMenu3D() As ContextMenu
        Dim editor = _proyecto?.ElementEditor
        ' Returns Nothing when there is no editor or no selection menu is allowed, so callers must
        ' handle a missing menu.
        If editor Is Nothing OrElse Not editor.CanOpenSelectionMenu Then Return Nothing

        Dim menu As New ContextMenu() With {
            .PlacementTarget = renderHost3D, .Placement = Primitives.PlacementMode.MousePoint}
        Dim moveItem As New MenuItem() With {.Name = "editMove", .Header = RMFreeCore.Localization.LocalizationService.T("MainWindow", "Edit.Move")}
        Dim deleteItem As New MenuItem() With {.Name = "editDelete", .Header = RMFreeCore.Localization.LocalizationService.T("MainWindow", "Edit.Delete")}
        ' The handlers capture this editor instance, not whatever editor the project holds when
        ' the item is clicked.
        AddHandler moveItem.Click, Sub(sender, args) editor.SetAction(GeometryEditAction.Move)
        AddHandler deleteItem.Click, Sub(sender, args) editor.DeleteSelected()
        menu.Items.Add(moveItem)
        menu.Items.Add(deleteItem)

        ' Invert faces is offered only when the editor reports that the selection can be inverted.
        If editor.CanInvertSelectedFaces Then
            Dim invertFacesItem As New MenuItem() With {.Name = "editInvertFaces",
                                                        .Header = RMFreeCore.Localization.LocalizationService.T("MainWindow", "Edit.InvertFaces")}
            AddHandler invertFacesItem.Click, Sub(sender, args) editor.InvertSelectedFaces()
            menu.Items.Add(invertFacesItem)
        End If

        ApplyViewportContextMenuTheme(menu)
        Return menu
    End Function
    Private Function EditProjection3D(ByVal p As Point3D) As PointF
        Dim point As Point
        ' A failed projection returns NaN coordinates so that hit tests can treat the vertex as
        ' off-screen.
        If Not ProjectBenched3DVertex(p, point) Then Return New PointF(Single.NaN, Single.NaN)
        Return New PointF(CSng(point.X), CSng(point.Y))
    End Function
    Private Function EditWorldPoint(ByVal position As Point) As Point3D?
        Dim local As Vector3
        ' Returns Nothing when the unprojection onto the edit plane fails.
        If Not viewport.UnProjectOnPlane(New Vector2(CSng(position.X), CSng(position.Y)),
                                         _editPlaneOrigin, _editPlaneNormal, local) Then Return Nothing
        ' The plane is stored relative to _center, so the center is added back, e.g. local (1, 2,
        ' 0) with center (100, 200, 50) gives (101, 202, 50).
        Return New Point3D(CDbl(local.X) + _center.X, CDbl(local.Y) + _center.Y, CDbl(local.Z) + _center.Z)
    End Function

    Private Function ElementHit3D(ByVal position As Point) As Integer
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        ' Returns -1, meaning no hit, when the camera is not a projection camera.
        If camera Is Nothing Then Return -1
        Dim cameraDirection = camera.LookDirection
        Dim depth As Func(Of Point3D, Double) = Function(p As Point3D) ScreenDepth(p, cameraDirection, Not TypeOf camera Is PerspectiveCamera)
        ' Elements are picked within a 10-pixel tolerance; the depth function lets the editor
        ' order overlapping hits.
        Return _proyecto.ElementEditor.HitTest(New PointF(CSng(position.X), CSng(position.Y)), AddressOf EditProjection3D, 10.0, depth,
                                               TypeOf camera Is PerspectiveCamera)
    End Function

    ''' <summary>
    ''' Depth of a world point along the camera's view direction (larger is farther). Hits are
    ''' ordered by it; a constant offset does not change the order, so both projections use it.
    ''' </summary>
    Private Shared Function ScreenDepth(ByVal p As Point3D, ByVal direction As Media3D.Vector3D, ByVal orthographic As Boolean) As Double
        ' Dot product with the look direction, e.g. looking along (0, 0, -1), z = 2 gives -2 and z
        ' = 5 gives -5, so the lower point is deeper; the direction's length scales every depth
        ' equally and keeps the order.
        Return p.X * direction.X + p.Y * direction.Y + p.Z * direction.Z
    End Function

    Private Function ElementInsertionHit3D(ByVal position As Point) As GeometryInsertionHit
        ' Any held modifier turns off insertion hits, so Shift or Ctrl clicks go to ordinary
        ' selection.
        If Keyboard.Modifiers <> ModifierKeys.None Then Return Nothing
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return Nothing
        Dim cameraDirection = camera.LookDirection
        Dim depth As Func(Of Point3D, Double) = Function(p As Point3D) ScreenDepth(p, cameraDirection, Not TypeOf camera Is PerspectiveCamera)
        ' Insertion points use an 8-pixel tolerance, tighter than the 10 pixels used for element
        ' hits.
        Return _proyecto.ElementEditor.HitTestInsertion(
            New PointF(CSng(position.X), CSng(position.Y)), AddressOf EditProjection3D, 8.0, depth,
            TypeOf camera Is PerspectiveCamera)
    End Function

    Private Sub ElementMouseDown3D(ByVal sender As Object, ByVal e As MouseButtonEventArgs) _
        Handles viewport.PreviewMouseLeftButtonDown
        If _proyecto Is Nothing OrElse Not _proyecto.ElementEditor.IsActive Then Return
        ' Marking the preview event handled stops the viewport's own left-button handling while
        ' the editor is active.
        e.Handled = True
        Dim editor = _proyecto.ElementEditor
        Dim position = e.GetPosition(viewport)
        viewport.Focus()

        ' Region selection modes take a separate path; the mouse is captured during rectangle
        ' selection so moves outside the viewport still reach it.
        If editor.SelectionMode <> GeometrySelectionMode.Pointer Then
            editor.RegionPointerDown(New PointF(CSng(position.X), CSng(position.Y)), AddressOf EditProjection3D, Me,
                                    (Keyboard.Modifiers And ModifierKeys.Shift) <> 0,
                                    (Keyboard.Modifiers And ModifierKeys.Control) <> 0,
                                    e.ClickCount >= 2, 8)
            If editor.IsSelectingRectangle(Me) Then
                _elementCaptured3D = True
                viewport.CaptureMouse()
            End If
            UpdateElementEditingOverlay3D()
            Return
        End If

        Dim hit = ElementHit3D(position)
        Dim insertionHit = ElementInsertionHit3D(position)
        ' The reference is chosen in order: the insertion point, the first point of the hit
        ' element, the first point of the first selected element, then the scene center.
        Dim reference As Point3D = If(insertionHit IsNot Nothing, insertionHit.Point,
            If(hit >= 0, editor.Elements(hit).Points(0),
               If(editor.SelectedCount > 0, editor.SelectedElements.First().Points(0),
                  New Point3D(_center.X, _center.Y, _center.Z))))

        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return
        ' El plano local pasa por la pieza y es paralelo al plano de la cámara.
        _editPlaneOrigin = New Vector3(CSng(reference.X - _center.X),
                                       CSng(reference.Y - _center.Y),
                                       CSng(reference.Z - _center.Z))
        _editPlaneNormal = New Vector3(CSng(camera.LookDirection.X), CSng(camera.LookDirection.Y), CSng(camera.LookDirection.Z))
        ' A near-zero look direction cannot define a plane, so the press is ignored.
        If _editPlaneNormal.LengthSquared() <= 0.000000000001 Then Return
        _editPlaneNormal = Vector3.Normalize(_editPlaneNormal)

        Dim point = EditWorldPoint(position)
        If Not point.HasValue Then Return
        viewport.Focus()
        ' An insertion drag is tried first; ordinary pointer handling runs when there is no
        ' insertion hit or the editor refuses the drag.
        If insertionHit Is Nothing OrElse Not editor.BeginInsertionDrag(insertionHit, point.Value) Then
            editor.PointerDown(hit, point.Value, (Keyboard.Modifiers And ModifierKeys.Shift) <> 0,
                               (Keyboard.Modifiers And ModifierKeys.Control) <> 0)
        End If
        ' Clears the insertion hover for the 3D view once the press has been handled.
        _elementInsertionHover3D = Nothing
        If editor.HasSelectionRegion(Me) Then
            If editor.IsSelectingRectangle(Me) Then e.Handled = True
            editor.UpdateSelectionRegion(New PointF(CSng(position.X), CSng(position.Y)), Me)
        ElseIf editor.IsDragging Then
            ' The mouse is captured while dragging so moves and the release still arrive when the
            ' cursor leaves the viewport.
            _elementCaptured3D = True
            viewport.CaptureMouse()
        End If
        ' Redraws the editing overlay to show the new selection, region or drag state.
        UpdateElementEditingOverlay3D()
    End Sub

#End Region

End Class
