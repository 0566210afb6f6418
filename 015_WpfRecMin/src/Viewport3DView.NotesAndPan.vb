' Handles 3D navigation and annotation for the viewport: Escape, capture loss, hiding and
' unloading cancel the zoom rectangle; the wheel zooms toward the pointer; a note-placement tool
' and a pan tool are built on mouse capture; notes and styled points are rendered as billboards,
' point sprites or instanced spheres. The tools share state through _panActive3D, _panLast3D,
' _panCamera, _placingNote3D and _notePlacementAction. BeginPan and BeginNotePlacement cancel the
' other tools before they switch themselves on. Note anchors are turned back into project
' coordinates by adding _center to viewport positions.
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports GarmeRen
Imports MelviLor
Imports Point = System.Windows.Point
Imports Size = System.Windows.Size
Imports Cursor = System.Windows.Input.Cursor
Imports MouseEventArgs = System.Windows.Input.MouseEventArgs
Imports KeyEventArgs = System.Windows.Input.KeyEventArgs
Imports UserControl = System.Windows.Controls.UserControl
Imports ContextMenu = System.Windows.Controls.ContextMenu
Imports MenuItem = System.Windows.Controls.MenuItem

Partial Public Class Viewport3DView
    Inherits UserControl

    ' Navegacion 3D por arrastre (panning): la matematica del arrastre la da
    ' CameraWheelNavigation.

#Region "Extensión de vista (3D) — zoom por rectángulo"

    ' Estado del rectangulo de zoom

    Private Sub NavigationRectangleCaptureLost(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.LostMouseCapture
        ' The zoom rectangle is cancelled only if capture has really gone. PanLostCapture3D
        ' handles the same LostMouseCapture event.
        If _zoomRectangleActive AndAlso _zoomRectangleStart.HasValue AndAlso
           Not renderHost3D.IsMouseCaptured Then
            CancelZoomRectangle3D()
        End If
    End Sub

    ''' <summary>
    ''' PanKey3D also handles this PreviewKeyDown, so one Escape ends whichever tool is active.
    ''' </summary>
    Private Sub NavigationRectangleKeyDown(sender As Object, e As KeyEventArgs) _
        Handles renderHost3D.PreviewKeyDown
        If _zoomRectangleActive AndAlso e.Key = Key.Escape Then
            CancelZoomRectangle3D()
            e.Handled = True
        End If
    End Sub

    Private Sub NavigationViewHidden(sender As Object, e As DependencyPropertyChangedEventArgs) _
        Handles Me.IsVisibleChanged
        ' Each cancel runs only on hiding. Becoming visible again starts nothing.
        If Not IsVisible Then CancelPan()
        If Not IsVisible Then CancelSectionDrawing3D()
        If Not IsVisible Then CancelZoomRectangle3D()
    End Sub

    ' Por si la vista se desmonta: se cancela toda navegacion en curso.
    Private Sub NavigationViewUnloaded(sender As Object, e As System.Windows.RoutedEventArgs) _
        Handles Me.Unloaded
        ' No drag or tool may outlive the control, because each one holds mouse capture or a
        ' cursor.
        CancelPan()
        CancelSectionDrawing3D()
        CancelZoomRectangle3D()
    End Sub

#End Region

#Region "Extensión de vista (3D) — zoom a la rueda del mouse"

    ' Zoom a la posicion del puntero (rueda del mouse).
    Private Sub NavigationMouseWheel(sender As Object, e As MouseWheelEventArgs) _
        Handles viewport.PreviewMouseWheel
        ' Wheel zoom needs zoom enabled and Inspect mode, and acts only on events no earlier
        ' handler has consumed.
        If _disposed OrElse e.Handled OrElse Not viewport.IsZoomEnabled OrElse
           viewport.CameraMode <> CameraMode.Inspect Then Return

        Dim camera As ProjectionCamera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return

        ' The rectangle, spin and camera animation are stopped first so they do not fight the
        ' wheel zoom.
        CancelZoomRectangle3D()
        viewport.StopSpin()
        camera.StopAnimation()

        ' TryZoom gets the viewport size, pointer position, wheel delta, sensitivity and near/far
        ' distance limits. Its result reports whether the camera moved.
        Dim zoomed = CameraWheelNavigation.TryZoom(camera,
                                                   New Size(viewport.ActualWidth, viewport.ActualHeight),
                                                   e.GetPosition(viewport),
                                                   e.Delta,
                                                   viewport.ZoomSensitivity,
                                                   viewport.ZoomDistanceLimitNear,
                                                   viewport.ZoomDistanceLimitFar)

        ' If no zoom happened, the event stays unhandled and is left for other handlers.
        If zoomed Then
            e.Handled = True
            ' Clipping is recomputed after the camera moves and before the redraw.
            UpdateSceneClipping3D()
            viewport.InvalidateRender()
        End If
    End Sub

#End Region

#Region "Extensión de vista (3D) — notas"

    ''' <summary>
    ''' The callback is always cleared, but the cursor is reset only if placement was on. Repeated
    ''' calls are harmless.
    ''' </summary>
    Public Sub CancelNotePlacement()
        _notePlacementAction = Nothing
        If _placingNote3D Then
            _placingNote3D = False
            viewport.Cursor = System.Windows.Input.Cursors.Arrow
        End If
    End Sub

    ' Activa la herramienta "colocar nota": el siguiente clic izquierdo deja la nota
    ' en el punto del modelo bajo el puntero (onPlaced, si se indica, recibe ese punto).
    Public Sub BeginNotePlacement(Optional onPlaced As Action(Of Point3D) = Nothing)
        ' All other tools are cancelled first. CancelNotePlacement also drops any callback from an
        ' earlier placement.
        CancelPan()
        CancelNotePlacement()
        CancelSectionDrawing3D()
        CancelarDibujo()
        _proyecto.ElementEditor.Deactivate()
        _placingNote3D = True
        _notePlacementAction = onPlaced
        viewport.Cursor = System.Windows.Input.Cursors.Cross
    End Sub

    ' Colocar la nota en 3D: cae sobre el modelo bajo el puntero o, si no hay impacto,
    ' sobre el plano perpendicular a la vista por el centro de la escena.
    Private Sub NoteMouseDown3D(sender As Object, e As MouseButtonEventArgs) _
        Handles viewport.PreviewMouseLeftButtonDown
        ' The click is swallowed even when no anchor is found. In that case placement stays active
        ' and the user can click again.
        If Not _placingNote3D Then Return
        e.Handled = True
        Dim anchor = NoteAnchor3D(e.GetPosition(viewport))
        If Not anchor.HasValue Then Return
        ' The callback is copied before CancelNotePlacement clears the field.
        Dim action = _notePlacementAction
        CancelNotePlacement()
        ' Diferido: el dialogo debe abrirse sin estar el PreviewMouseDown parado sobre el viewport.
        Dispatcher.BeginInvoke(New Action(
           Sub()
               ' With no callback, listeners of NoteRequested receive the anchor instead.
               If action Is Nothing Then RaiseEvent NoteRequested(anchor.Value) Else action(anchor.Value)
           End Sub))
    End Sub

    ''' <summary>
    ''' This listens on the viewport, while PanKey3D and the zoom-rectangle handler listen on
    ''' renderHost3D.
    ''' </summary>
    Private Sub NoteKeyDown3D(sender As Object, e As KeyEventArgs) _
        Handles viewport.PreviewKeyDown
        If _placingNote3D AndAlso e.Key = Key.Escape Then
            CancelNotePlacement()
            e.Handled = True
        End If
    End Sub

    Public Event NoteRequested As NoteRequestedEventHandler

    ''' <summary>
    ''' The item is disabled when there is no anchor, so the Click closure only runs when anchor has
    ''' a value.
    ''' </summary>
    Private Sub AddNoteMenu3D(menu As ContextMenu, mouse As Point)
        Dim anchor = NoteAnchor3D(mouse)
        Dim noteItem As New MenuItem With {
            .Header = NoteDialog.T("Add"),
            .IsEnabled = anchor.HasValue}
        AddHandler noteItem.Click, Sub() RaiseEvent NoteRequested(anchor.Value)
        menu.Items.Add(noteItem)
    End Sub

    ''' <summary>
    ''' The first valid hit wins. Otherwise the pointer is unprojected onto the plane through the
    ''' viewport origin, normal to the look direction. Example: a hit at (1,2,3) with _center
    ''' (100,200,0) gives (101,202,3). Nothing is returned when the camera is not a ProjectionCamera
    ''' or the unprojection fails.
    ''' </summary>
    Private Function NoteAnchor3D(mouse As Point) As Point3D?
        Dim hit = viewport.FindHits(mouse)?.FirstOrDefault(Function(h) h.IsValid)
        If hit IsNot Nothing Then
            Return New Point3D(CDbl(hit.PointHit.X) + _center.X, CDbl(hit.PointHit.Y) + _center.Y, CDbl(hit.PointHit.Z) + _center.Z)
        End If
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing Then Return Nothing
        Dim normal As New Numerics.Vector3(CSng(camera.LookDirection.X), CSng(camera.LookDirection.Y), CSng(camera.LookDirection.Z))
        Dim position As Numerics.Vector3
        If Not viewport.UnProjectOnPlane(New Numerics.Vector2(CSng(mouse.X), CSng(mouse.Y)),
                                         Numerics.Vector3.Zero, normal, position) Then Return Nothing
        Return New Point3D(CDbl(_center.X) + position.X, CDbl(_center.Y) + position.Y, CDbl(_center.Z) + position.Z)
    End Function

    ''' <summary>
    ''' Notes are keyed "note-0", "note-1", ... in the order of GetNotesOfGroup. Unoutlined notes
    ''' become text billboards; outlined ones become image billboards.
    ''' </summary>
    Private Sub AddNotes3D(groupIndex As Integer)
        Dim group = _proyecto.Notas.Groups(groupIndex)
        Dim slot As Integer = 0
        For Each nota In _proyecto.Notas.GetNotesOfGroup(groupIndex)
            ' When the group uses its own colour, that colour replaces each note's colour.
            Dim feColor As System.Drawing.Color = System.Drawing.Color.FromArgb(If(group.UseGroupColor, group.ColorArgb, nota.ColorArgb))
            Dim visualBackground = viewport.BackgroundColor
            ' An outlined note whose background alpha is above 128 is judged by that background,
            ' dark when brightness is below 0.35. Otherwise the viewport background decides: dark
            ' when R+G+B is below 270. Example: (80,80,80) sums to 240, so it is dark.
            Dim darkBackground As Boolean = If(nota.Outline <> NoteOutline.None AndAlso System.Drawing.Color.FromArgb(nota.BackgroundArgb).A > 128,
                                               System.Drawing.Color.FromArgb(nota.BackgroundArgb).GetBrightness() < 0.35,
                                               CInt(visualBackground.R) + visualBackground.G + visualBackground.B < 270)
            ' Near-black text (brightness below 0.15) on a dark background is replaced by light
            ' grey 235, keeping its alpha.
            If feColor.GetBrightness() < 0.15 AndAlso darkBackground Then feColor = System.Drawing.Color.FromArgb(feColor.A, 235, 235, 235)
            If nota.Outline = NoteOutline.None Then
                ' An inactive group scales alpha by 0.35, so fully opaque text ends at 0.35.
                Dim color As New HelixToolkit.Maths.Color4(feColor.R / 255.0F, feColor.G / 255.0F, feColor.B / 255.0F, feColor.A / 255.0F * If(group.Active, 1.0F, 0.35F))
                Dim billboard As New BillboardSingleText3D With {
                    .TextInfo = New TextInfo(nota.Text, ToVec3(nota.Position)) With {.Foreground = color, .Scale = 1.0F},
                    .FontFamily = nota.FontFamily,
                    .FontSize = CInt(Clamp(nota.FontSize, 1.0, 512.0)),
                    .FontColor = color,
                    .FontWeight = If(nota.Bold, SharpDX.DirectWrite.FontWeight.Bold, SharpDX.DirectWrite.FontWeight.Regular),
                    .FontStyle = If(nota.Italic, SharpDX.DirectWrite.FontStyle.Italic, SharpDX.DirectWrite.FontStyle.Normal),
                    .HorizontalAlignment = BillboardHorizontalAlignment.Center,
                    .VerticalAlignment = BillboardVerticalAlignment.Center}
                ' FixedSize keeps the billboard at a constant screen size whatever the camera
                ' distance.
                Dim model As New BillboardTextModel3D With {.Geometry = billboard, .FixedSize = True}
                viewport.Items.Add(model)
                RegisterModel(New EntityKey(TipoEntidad.Nota, groupIndex, "note-" & slot), model)
                slot += 1
            Else
                ' The outlined note is drawn to a bitmap and saved as PNG in memory. The stream is
                ' rewound so BillboardSingleImage3D reads it from the start.
                Dim stream As New System.IO.MemoryStream()
                ' For an inactive group, the colour passed in has its alpha scaled by 0.35.
                Using bitmap = MelviLor.NoteDrawing.CreateBitmap(nota, If(group.Active, feColor, System.Drawing.Color.FromArgb(CInt(feColor.A * 0.35), feColor)), group.Active)
                    bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                stream.Position = 0
                Dim image As New BillboardSingleImage3D(stream) With {
                    .Center = ToVec3(nota.Position),
                    .HorizontalAlignment = BillboardHorizontalAlignment.Center,
                    .VerticalAlignment = BillboardVerticalAlignment.Center}
                ' IsTransparent is set so the bitmap's alpha blends over the scene.
                Dim model As New BillboardTextModel3D With {.Geometry = image, .FixedSize = True, .IsTransparent = True}
                viewport.Items.Add(model)
                RegisterModel(New EntityKey(TipoEntidad.Nota, groupIndex, "note-" & slot), model)
                slot += 1
            End If
        Next
    End Sub

#End Region

#Region "Extensión de vista (3D) — panning"

    Public Event PanStateChanged As PanStateChangedEventHandler

    Public ReadOnly Property IsPanning As Boolean
        Get
            Return _panActive3D
        End Get
    End Property

    Public Sub BeginPan()
        ' Without a project, a projection camera, or if disposed, the call does nothing and raises
        ' no event.
        If Not _disposed AndAlso _proyecto IsNot Nothing AndAlso TypeOf viewport.Camera Is ProjectionCamera Then
            ' CancelPan ends any earlier pan, restoring its cursor and raising PanStateChanged,
            ' before the new one starts.
            CancelPan()
            StopCameraLine()
            StopAutoOrbit()
            PrepareEntitySelection()
            _proyecto.ElementEditor.Deactivate()
            ' The camera is remembered so PanPointerMove3D can detect that it was replaced
            ' mid-pan.
            _panCamera = DirectCast(viewport.Camera, ProjectionCamera)
            viewport.StopSpin()
            _panCamera.StopAnimation()
            ' The cursor is saved before it is changed to Hand, so CancelPan can restore it.
            _panOldCursor = viewport.Cursor
            _panActive3D = True
            renderHost3D.Cursor = System.Windows.Input.Cursors.Hand
            viewport.Cursor = System.Windows.Input.Cursors.Hand
            ' Focus lets Escape reach PanKey3D.
            viewport.Focus()
            RaiseEvent PanStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' This acts only while panning, so it can be called freely from the cancel paths.
    ''' </summary>
    Public Sub CancelPan()
        If _panActive3D Then
            _panActive3D = False
            _panLast3D = Nothing
            _panCamera = Nothing
            If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
            renderHost3D.Cursor = Nothing
            viewport.Cursor = _panOldCursor
            RaiseEvent PanStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' A press only starts a drag segment. Capture keeps moves and the release coming even outside
    ''' the control.
    ''' </summary>
    Private Sub PanDown3D(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonDown
        If _panActive3D Then
            e.Handled = True
            _panLast3D = e.GetPosition(viewport)
            viewport.Focus()
            renderHost3D.CaptureMouse()
        End If
    End Sub

    Private Sub PanMove3D(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.PreviewMouseMove
        ' Moves are consumed throughout pan mode, but they shift the camera only after a press has
        ' set _panLast3D.
        If _panActive3D Then
            e.Handled = True
            PanPointerMove3D(e.GetPosition(viewport))
        End If
    End Sub

    ''' <summary>
    ''' The delta is screen pixels since the last move. Example: last (100,100), current (110,95)
    ''' gives (10,-5) for TryPan.
    ''' </summary>
    Private Sub PanPointerMove3D(current As Point)
        If Not _panActive3D Then Return
        ' If the viewport camera was swapped, panning the old camera would do nothing, so pan mode
        ' ends.
        If Not ReferenceEquals(_panCamera, viewport.Camera) Then
            CancelPan()
            Return
        End If
        If _panLast3D.HasValue Then
            If CameraWheelNavigation.TryPan(_panCamera, New Size(viewport.ActualWidth, viewport.ActualHeight), current - _panLast3D.Value) Then
                viewport.InvalidateRender()
            End If
            ' The anchor advances even when TryPan fails, so deltas never pile up.
            _panLast3D = current
        End If
    End Sub

    Private Sub PanUp3D(sender As Object, e As MouseButtonEventArgs) _
        Handles renderHost3D.PreviewMouseLeftButtonUp
        If _panActive3D Then
            ' The release position is applied as a final move. The drag then ends, but pan mode
            ' stays on.
            PanMove3D(sender, e)
            e.Handled = True
            _panLast3D = Nothing
            If renderHost3D.IsMouseCaptured Then renderHost3D.ReleaseMouseCapture()
        End If
    End Sub

    Private Sub PanLostCapture3D(sender As Object, e As MouseEventArgs) _
        Handles renderHost3D.LostMouseCapture
        ' Losing capture ends only the drag segment, not pan mode. NavigationRectangleCaptureLost
        ' handles the same event.
        If Not renderHost3D.IsMouseCaptured Then _panLast3D = Nothing
    End Sub

    Private Sub PanKey3D(sender As Object, e As KeyEventArgs) _
        Handles renderHost3D.PreviewKeyDown
        ' Escape leaves pan mode and releases capture.
        If _panActive3D AndAlso e.Key = Key.Escape Then
            CancelPan()
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Extensión de vista (3D) — puntos con estilo"

    ''' <summary>
    ''' Active points are added first. The inactive pass runs only if the group has an inactive
    ''' point.
    ''' </summary>
    Private Sub AddStyledPoints(groupIndex As Integer)
        AddStyledPointState(groupIndex, True)
        If _proyecto IsNot Nothing Then
            If _proyecto.Puntos.GetPointsOfGroup(groupIndex).Any(Function(p) Not p.Active) Then
                AddStyledPointState(groupIndex, False)
            End If
        End If
    End Sub

    Private Sub AddStyledPointState(groupIndex As Integer, unitActive As Boolean)
        Dim puntos = _proyecto?.Puntos
        ' An invalid index, a missing project, or a deleted, hidden or empty group adds nothing.
        If puntos Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= puntos.Groups.Count Then Return
        Dim group = puntos.Groups(groupIndex)
        If group.Deleted OrElse Not group.Visible OrElse group.Count = 0 Then Return

        Dim field As Integer = PointDisplay.FieldIndex(group)
        ' ordinal counts every point in the group, including skipped ones, so label numbering is
        ' the same in both passes.
        Dim ordinal As Integer = 0
        Dim geometries As New Dictionary(Of Integer, HelixToolkit.SharpDX.PointGeometry3D)()
        Dim sizes As New Dictionary(Of Integer, Double)()
        Dim labels As New HelixToolkit.SharpDX.BillboardText3D()
        Dim centers As New List(Of Numerics.Vector3)()
        Dim diameters As New List(Of Double)()
        Dim instances As New List(Of HelixToolkit.SharpDX.InstanceParameter)()

        For Each punto In puntos.GetPointsOfGroup(groupIndex)
            If punto.Active <> unitActive Then
                ordinal += 1
            Else
                Dim fieldValue = PointDisplay.Value(punto, field)
                Dim pointSize As Double = PointDisplay.Size(group, fieldValue)
                Dim minSize As Double = Clamp(group.MinimumPointSize, 1.0, 128.0)
                Dim maxSize As Double = Clamp(group.MaximumPointSize, minSize, 128.0)
                ' When sizes scale by value and max exceeds min, sizes are snapped to steps 0–15.
                ' Example: min 2, max 32, size 17 gives 7.5, which CInt rounds to 8, for a size of
                ' 2+8·30/15 = 18. Otherwise every point goes to step 0.
                Dim bucket As Integer = If(group.ScaleSizeByValue AndAlso maxSize > minSize,
                                           CInt((pointSize - minSize) / Math.Max(1.0E-30, maxSize - minSize) * 15.0), 0)
                pointSize = If(group.ScaleSizeByValue AndAlso maxSize > minSize, minSize + bucket * (maxSize - minSize) / 15.0, pointSize)
                Dim geometry As HelixToolkit.SharpDX.PointGeometry3D = Nothing
                ' In sprite mode there is one geometry per size step. Its size is fixed by the
                ' first point in that step, so without scaling all points share the first point's
                ' size.
                If Not group.RenderAsSpheres AndAlso Not geometries.TryGetValue(bucket, geometry) Then
                    geometry = New HelixToolkit.SharpDX.PointGeometry3D With {
                        .Positions = New HelixToolkit.Vector3Collection(),
                        .Colors = New HelixToolkit.Color4Collection()}
                    geometries.Add(bucket, geometry)
                    sizes.Add(bucket, pointSize)
                End If
                Dim position = ToVec3(punto.Position)
                ' The point's own colour is used when the group does not force its colour and the
                ' point has a non-zero colour or the group has a colour legend. Otherwise the
                ' group colour is used, or the default colour when the group colour is zero.
                Dim argb As Integer = If(Not group.UseGroupColor AndAlso (punto.ColorArgb <> 0 OrElse Not String.IsNullOrEmpty(group.ColorLegendName)),
                                         punto.ColorArgb,
                                         If(group.ColorArgb <> 0, group.ColorArgb, puntos.DefaultColor))
                Dim pointColor = PointStateColor3D(argb, punto.Active, group.Active)
                If group.RenderAsSpheres Then
                    centers.Add(position)
                    diameters.Add(pointSize)
                    instances.Add(New HelixToolkit.SharpDX.InstanceParameter With {.DiffuseColor = pointColor})
                Else
                    geometry.Positions.Add(position)
                    geometry.Colors.Add(pointColor)
                End If
                Dim label As String = PointDisplay.Label(group, punto, ordinal, field)
                ordinal += 1
                ' Points with an empty label get no label entry.
                If label.Length > 0 Then
                    ' Font size is clamped to 6–48 and divided by 12, so 24 gives scale 2. The
                    ' label sits to the right of the point, at half its size plus 3.
                    labels.TextInfo.Add(New TextInfo(label, position) With {
                        .Foreground = pointColor,
                        .Scale = CSng(Clamp(group.LabelFontSize, 6.0, 48.0) / 12.0),
                        .Offset = New Numerics.Vector2(CSng(pointSize / 2.0 + 3.0), 0.0F),
                        .HorizontalAlignment = BillboardHorizontalAlignment.Right})
                End If
            End If
        Next

        ' Spheres are drawn as one instanced model per pass, with centers, diameters and instances
        ' kept as parallel lists.
        If group.RenderAsSpheres AndAlso centers.Count > 0 Then
            ' Only the active pass can be hit-tested. Transparency is enabled if any instance
            ' alpha is below 0.999.
            Dim spheres As New PointSphereModel3D With {
                .UnitActive = unitActive,
                .Geometry = PointSphereGeometry.Value,
                .IsHitTestVisible = unitActive,
                .Centers = centers,
                .Diameters = diameters,
                .InstanceParamArray = instances,
                .Material = New HelixToolkit.Wpf.SharpDX.PhongMaterial With {
                    .DiffuseColor = New HelixToolkit.Maths.Color4(1.0F, 1.0F, 1.0F, 1.0F),
                    .AmbientColor = New HelixToolkit.Maths.Color4(0.25F, 0.25F, 0.25F, 1.0F),
                    .SpecularColor = New HelixToolkit.Maths.Color4(0.2F, 0.2F, 0.2F, 1.0F),
                    .SpecularShininess = 32.0F},
                .IsTransparent = instances.Any(Function(c) c.DiffuseColor.Alpha < 0.999F)}
            UpdatePointSphereSize(spheres)
            viewport.Items.Add(spheres)
            ' All models of a point group are registered under the same key, with an empty name.
            RegisterModel(New EntityKey(TipoEntidad.Punto, groupIndex, ""), spheres)
        End If

        For Each pair In geometries
            Dim diameter As Double = sizes(pair.Key)
            ' Each size step becomes one sprite model whose size is that step's diameter.
            Dim pointsModel As New PointActivityModel3D With {
                .UnitActive = unitActive,
                .Geometry = pair.Value,
                .IsHitTestVisible = unitActive,
                .Color = Colors.White,
                .Size = New Size(diameter, diameter),
                .Figure = PointFigure.Ellipse,
                .EnableColorBlending = True,
                .BlendingFactor = 1.0}
            viewport.Items.Add(pointsModel)
            RegisterModel(New EntityKey(TipoEntidad.Punto, groupIndex, ""), pointsModel)
        Next

        ' All labels of the pass go into one billboard model that hit-testing ignores.
        If labels.TextInfo.Count > 0 Then
            Dim labelModel As New BillboardTextModel3D With {
                .Geometry = labels,
                .FixedSize = True,
                .IsHitTestVisible = False}
            viewport.Items.Add(labelModel)
            RegisterModel(New EntityKey(TipoEntidad.Punto, groupIndex, ""), labelModel)
        End If
    End Sub

    ''' <summary>
    ''' The unit's active or inactive appearance is applied first. An inactive group then scales
    ''' alpha by 0.3, so 1.0 becomes 0.3.
    ''' </summary>
    Private Function PointStateColor3D(argb As Integer, unitActive As Boolean, groupActive As Boolean) As HelixToolkit.Maths.Color4
        Dim stateColor = ArgbToColor4(UnitActivityAppearance.Apply(argb, unitActive))
        If Not groupActive Then stateColor.Alpha *= 0.3F
        Return stateColor
    End Function

#End Region

End Class
