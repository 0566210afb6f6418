' Builds the 3D models for a drill-hole group's zones, provides two normal helpers for triangle
' meshes, reads triangle-group bounds and raster layers, sets the background colour and turns
' right-clicks into a context menu. AddSondeoZones3D walks the active sondeos of one group. Per
' colour it collects either flat line strokes or tube meshes, plus billboard labels. Every
' resulting model is added to the viewport and registered under an EntityKey for that group index.
' The two right-button handlers share _zoomRectangleSuppressRightUp and _contextRightDownPoint3D:
' the down handler decides whether the matching up is swallowed or treated as a click, and the up
' handler opens the menu.
Imports System.Globalization
Imports System.Numerics
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports HelixToolkit
Imports HelixToolkit.Geometry
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore.Configuration
Imports RMFreeCore.Helper
Imports RMFreeCore.IO
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Common
Imports GarmeRen
Imports System.Windows.Media.Animation
Partial Public Class Viewport3DView
    Inherits UserControl

#Region "3D specific"

#End Region

#Region "3D Entities and Levels"


    ''' <summary>
    ''' Each ARGB colour gets one batch, so zones that share a colour are merged into a single
    ''' model. The style depends on the group flags: with neither assays nor lithology the zones are
    ''' lines, with lithology only they are tubes, and with assays on only the labels are produced
    ''' here.
    ''' </summary>
    Private Sub AddSondeoZones3D(manager As SondeoManager,
                                 group As SondeoGroup,
                                 index As Integer,
                                 activeFactor As Single,
                                 unitActive As Boolean)
        ' A group whose zone selection is None gets no zone geometry and no labels.
        If group.ZoneSelection = SondeoZoneSelection.None Then Exit Sub

        ' One mesh accumulator per zone colour, handed to AddAssayModels3D after all sondeos are
        ' processed.
        Dim materialCache As New Dictionary(Of Integer, MeshAcc)
        Dim labels As New List(Of TextInfoExt)


        ' One shared line geometry per zone colour, turned into a stroke model and a caps model
        ' after the loop.
        Dim inklines As Dictionary(Of Integer, LineGeometry3D) = New Dictionary(Of Integer, LineGeometry3D)
        For Each currentSondeo In manager.GetSondeosOfGroup(index).Where(Function(s) s.Active)
            ' The radius starts at half the lithology width, or 0 without lithology, and is then
            ' widened by the assay bars.
            Dim tubeRadius = If(group.DrawLithology, group.LithologyWidth / 2, 0.0)

            If group.DrawAssays Then
                ' Both the right and the left display are checked, so the radius ends up as the
                ' widest bar on either side.
                For Each assayDisplay In {group.RightAssayDisplay, group.LeftAssayDisplay}
                    If Not assayDisplay.Enabled Then Continue For

                    Dim assayFieldIndex = group.AssayFields.FindIndex(
                        Function(f) f.Name = assayDisplay.FieldName)

                    For Each it In currentSondeo.Assays
                        Dim assayValue = it.GetAssayValue(assayFieldIndex)
                        If assayValue Is Nothing Then Continue For

                        Dim numericValue = GetAssayNumericValue(assayValue)
                        If Not numericValue.HasValue Then Continue For

                        Dim displayWidth = assayDisplay.CalculateDisplayWidth(
                            numericValue.Value)
                        ' Non-finite, zero or negative widths are ignored, so a bad assay value
                        ' cannot shrink or corrupt the radius.
                        If IsFinite(displayWidth) AndAlso displayWidth > 0 Then
                            tubeRadius = Math.Max(tubeRadius, displayWidth)
                        End If
                    Next
                Next
            End If

            ' The radius gets 10% headroom and a floor of 0.05. For example, lithology width 2
            ' with no assays gives 1 → 1.1, and width 0 with no assays gives 0.05.
            tubeRadius = Math.Max(0.05, tubeRadius * 1.1)
            'Damos el caminio para generar la geometria tubular. 
            For Each zone In New SondeoZoneDisplay(currentSondeo, group).Zones
                ' This branch runs only when neither assays nor lithology are drawn.
                If Not group.DrawAssays AndAlso Not group.DrawLithology Then
                    If Not inklines.ContainsKey(zone.ColorArgb) Then _
                        inklines.Add(zone.ColorArgb, New LineGeometry3D With {
                            .Positions = New Vector3Collection,
                            .Indices = New IntCollection})

                    Dim lineGeometry As LineGeometry3D = inklines(zone.ColorArgb)
                    ' One segment per pair of consecutive path points, so a path with fewer than
                    ' two points adds nothing.
                    For j = 1 To zone.Path.Count - 1
                        AddLineGeometrySegment(
                            lineGeometry.Positions,
                            lineGeometry.Indices,
                            ToVec3(zone.Path(j - 1)),
                            ToVec3(zone.Path(j)))
                    Next

                ElseIf Not group.DrawAssays Then
                    ' This branch runs only when lithology is drawn and assays are not.
                    If Not materialCache.ContainsKey(zone.ColorArgb) Then _
                        materialCache.Add(zone.ColorArgb, New MeshAcc())

                    For j = 1 To zone.Path.Count - 1
                        AppendCylinder(
                            materialCache(zone.ColorArgb),
                            ToVec3(zone.Path(j - 1)),
                            ToVec3(zone.Path(j)),
                            tubeRadius, 20, True, True)
                    Next
                End If

                ' The label is moved along X by 1.2 times the tube radius, so it sits beside the
                ' tube and not inside it.
                If group.DrawZoneNames Then
                    Dim zoneLabel = CreateSondeoLabel3D(
                        zone.Name,
                        ToVec3(New Point3D(zone.LabelPoint.X + tubeRadius * 1.2,
                                           zone.LabelPoint.Y,
                                           zone.LabelPoint.Z)))
                    Dim labelColor = ArgbToColor4(
                        UnitActivityAppearance.Apply(zone.ColorArgb, unitActive))
                    ' An inactive unit dims its labels by the same activeFactor that is applied to
                    ' the strokes.
                    labelColor.Alpha *= activeFactor
                    zoneLabel.Foreground = labelColor
                    zoneLabel.HorizontalAlignment = BillboardHorizontalAlignment.Center

                    labels.Add(zoneLabel)
                End If
            Next
        Next
        'Dibujamos las lineas right y left
        AddAssayModels3D(materialCache, index, "zones", activeFactor, unitActive)

        ' Each colour yields two registered models: the stroke lines and round point caps at the
        ' segment endpoints.
        For Each k In inklines
            Dim strokeColor = ArgbToMediaColor(
                UnitActivityAppearance.Apply(k.Key, unitActive))
            ' Only the alpha is scaled. For example, A=255 with factor 0.4 gives 102.
            strokeColor = System.Windows.Media.Color.FromArgb(CType(strokeColor.A * activeFactor, Byte), strokeColor.R, strokeColor.G, strokeColor.B)
            ' Thickness is 5 × LineThickness3DFactor with a minimum of 3. The default factor 0.5
            ' gives 2.5, so the result is 3.
            Dim radius = Math.Max(3, 5 * LineThickness3DFactor)
            Dim strokeModel As LineGeometryModel3D = New LineGeometryModel3D With {
                .Geometry = k.Value,
                .Color = strokeColor,
                .Thickness = radius,
                .DepthBias = -1}
            viewport.Items.Add(strokeModel)
            ' The colour value is part of the key, so each colour's stroke is a separate
            ' registered entity.
            RegisterModel(New EntityKey(TipoEntidad.Sondeo, index, "zones_stroke_" & k.Key.ToString(CultureInfo.InvariantCulture)), strokeModel)
            ' The caps are drawn at each distinct endpoint with the same size and colour as the
            ' stroke, which rounds the joints between segments.
            Dim capsModel As PointGeometryModel3D = New PointGeometryModel3D With {
                .Geometry = New PointGeometry3D With {.Positions = New Vector3Collection(k.Value.Positions.Distinct.Cast(Of Vector3).ToList)},
                .Color = strokeColor,
                .Size = New Size(radius, radius),
                .Figure = PointFigure.Ellipse,
                .DepthBias = -1}

            viewport.Items.Add(capsModel)
            RegisterModel(New EntityKey(TipoEntidad.Sondeo, index, "zones_caps_" & k.Key.ToString(CultureInfo.InvariantCulture)), capsModel)
        Next

        ' Assign text labels
        Dim config = SondeoNameStyle.Current
        Const baseSize As Double = 128
        ' The chunk size shrinks with the square of the font size. Font 8 gives 128, font 16 gives
        ' 32, font 32 gives 8, and font 4 gives 512, which is clamped to 128.
        Dim scaleFactor = Math.Pow((8 / config.SondeoNameFontSize), 2)
        Dim expectedSize = CInt(baseSize * scaleFactor)
        Dim labelChunkSize = Clamp(expectedSize, 8, 128)
        Dim counter = 0

        ' Each chunk of labels is rendered into one 4096×4096 billboard image. The counter gives
        ' each chunk its own key.
        For Each chunk As TextInfoExt() In RecMinCompat.Chunk(labels, labelChunkSize)
            Dim sourceImage = BitmapExtensions.ToBillboardImage3D(
                chunk, viewport.EffectsManager,
                4096, 4096, False)

            Dim label = New BillboardTextModel3D() With {
                .Geometry = sourceImage,
                .FixedSize = True,
                .IsHitTestVisible = False,
                .Tag = chunk
                    }
            viewport.Items.Add(label)
            RegisterModel(New EntityKey(TipoEntidad.Sondeo, index, $"zone_labels-{counter}"), label)

            counter += 1
        Next
    End Sub

    ''' <summary>
    ''' Returns the face normal at corner a, scaled by the angle at a and not by area. For
    ''' a=(0,0,0), b=(1,0,0), c=(0,1,0) the cross product is (0,0,1) and the angle is π/2, so the
    ''' result is (0,0,≈1.5708).
    ''' </summary>
    Friend Shared Function CornerWeightedNormal(
        a As Point3D,
        b As Point3D,
        c As Point3D) As Vector3

        Dim abX = b.X - a.X
        Dim abY = b.Y - a.Y
        Dim abZ = b.Z - a.Z
        Dim acX = c.X - a.X
        Dim acY = c.Y - a.Y
        Dim acZ = c.Z - a.Z

        ' Normal of the triangle. Its length is doubled area, and therefore provides
        ' non-normalised area-based weighting.
        Dim areaX2X = abY * acZ - abZ * acY
        Dim areaX2Y = abZ * acX - abX * acZ
        Dim areaX2Z = abX * acY - abY * acX
        Dim areaX2Length = Math.Sqrt(areaX2X * areaX2X + areaX2Y * areaX2Y + areaX2Z * areaX2Z)
        ' Degenerate or non-finite triangles contribute a zero vector, so a sum of such vectors is
        ' not disturbed.
        If areaX2Length <= 0.0 OrElse Not IsFinite(areaX2Length) Then Return Vector3.Zero

        Dim dot = abX * acX + abY * acY + abZ * acZ
        ' Atan2 of the cross-product length and the dot product gives the corner angle in [0, π].
        Dim angle = Math.Atan2(areaX2Length, dot)

        Return New Vector3(
            CSng(areaX2X / areaX2Length * angle),
            CSng(areaX2Y / areaX2Length * angle),
            CSng(areaX2Z / areaX2Length * angle))
    End Function

    ' Squared distance under which two positions count as the same point (duplicated seam vertices).
    Private Const SondeoNormalPositionToleranceSquared As Single = 1.0E-12F

    ''' <summary>
    ''' Blends each vertex normal toward its mesh neighbours. positions and source must have the
    ''' same count, because neighbour indices come from positions but index the normal arrays. Zero
    ''' source normals become UnitZ. Neighbours are weighted by how many triangle edges link them to
    ''' the vertex.
    ''' </summary>
    Friend Shared Function ExtendVertexNormals(
        positions As IList(Of Vector3),
        indices As IList(Of Integer),
        source As IList(Of Vector3)) As List(Of Vector3)

        Dim unit = source.Select(
            Function(n) If(n.LengthSquared() > 0, Vector3.Normalize(n), Vector3.UnitZ)).ToArray()
        Dim result = unit.ToArray()
        Dim neighbors = Enumerable.Range(0, positions.Count).Select(Function(i) New Dictionary(Of Integer, Single)).ToArray()

        Dim addNeighbor = New Action(Of Integer, Integer)(
            Sub(a, b)
                ' Self-links, out-of-range indices and neighbours at the same position (seam
                ' duplicates) are skipped, so split seams keep their own normals.
                If a = b OrElse a < 0 OrElse b < 0 OrElse a >= positions.Count OrElse b >= positions.Count OrElse (positions(a) - positions(b)).LengthSquared() <= SondeoNormalPositionToleranceSquared Then Exit Sub

                Dim current As Single = 0
                ' An edge met again in another triangle raises that neighbour's weight.
                If neighbors(a).TryGetValue(b, current) Then
                    neighbors(a)(b) = current + 1
                Else
                    neighbors(a).Add(b, 1)
                End If
            End Sub)

        ' Indices are read in triples. Any leftover one or two indices are ignored.
        For i = 0 To indices.Count - 3 Step 3
            addNeighbor(indices(i), indices(i + 1))
            addNeighbor(indices(i + 1), indices(i + 2))
            addNeighbor(indices(i + 2), indices(i))
        Next

        For pass = 1 To 3
            ' Writes go to a copy, so every vertex in a pass reads the previous pass's normals and
            ' the result does not depend on vertex order.
            Dim smoothed = result.ToArray()

            For i = 0 To result.Length - 1
                Dim sum = Vector3.Zero
                Dim total = 0.0F

                For Each neighbor In neighbors(i)
                    ' The gate uses the original normals: a neighbour whose original direction
                    ' differs by more than about 81° (dot ≤ 0.15) is excluded, which keeps sharp
                    ' creases.
                    If Vector3.Dot(unit(i), unit(neighbor.Key)) <= 0.15F Then Continue For
                    sum += result(neighbor.Key) * neighbor.Value
                    total += neighbor.Value
                Next

                If total <= 0 Then Continue For

                ' The new normal keeps 55% of the current one. For example, current (0,0,1) and
                ' neighbour average (1,0,0) give (0.45,0,0.55) before normalising.
                Dim averaged = result(i) * 0.55F + (sum / total) * 0.45F
                If averaged.LengthSquared() <= 0 Then Continue For
                averaged = Vector3.Normalize(averaged)

                ' The blend is rejected if it drifts beyond about 69° from the original normal
                ' (dot < 0.35). The vertex then keeps the previous pass's value.
                If Vector3.Dot(averaged, unit(i)) >= 0.35F Then smoothed(i) = averaged
            Next

            result = smoothed
        Next

        Return result.ToList()
    End Function


    ''' <summary>
    ''' Scales the stroke thickness of zone lines in AddSondeoZones3D.
    ''' </summary>
    Public Property LineThickness3DFactor As Double = 0.5
    ''' <summary>
    ''' controla si el modelo activo debe recibir smoothing
    ''' </summary>
    Public Property SuavizadoActivo As Boolean = True
    Public Property FillEnabled As Boolean = True
    Public Property EdgeSameAsFill As Boolean = True

    ''' <summary>
    ''' Returns a Bounds2D with HasData False for a missing manager, an index outside Groups, a null
    ''' group, or bounds that are still unavailable after a recalculation.
    ''' </summary>
    Private Function GetTriangleGroupBoundsXY(triangleManager As GarmeRen.TriangleManager, groupIndex As Integer) As Bounds2D
        Dim empty As New Bounds2D With {.HasData = False}
        If triangleManager Is Nothing Then Return empty
        If groupIndex < 0 OrElse groupIndex >= triangleManager.Groups.Count Then Return empty

        Dim group = triangleManager.Groups(groupIndex)
        If group Is Nothing Then Return empty
        ' Bounds are recalculated on demand only when the group reports none.
        If Not group.HasBounds Then triangleManager.RecalculateGroupBounds(groupIndex)
        If Not group.HasBounds Then Return empty

        Return New Bounds2D With {.MinX = group.MinX, .MinY = group.MinY, .MaxX = group.MaxX, .MaxY = group.MaxY, .HasData = True}
    End Function

    ''' <summary>
    ''' Returns the visible raster layers whose file exists, lowest Order first. A null group or
    ''' null layer list gives an empty list.
    ''' </summary>
    Private Function GetTriangleTextureLayers(group As GarmeRen.TriangleGroup) As List(Of GarmeRen.TriangleTextureLayer)
        Dim result As New List(Of GarmeRen.TriangleTextureLayer)
        If group Is Nothing Then Return result
        group.EnsureTextureLayers()  'una capa de RASTER en cada grupo
        If group.TextureLayers Is Nothing Then Return result

        For Each it In group.TextureLayers
            If it Is Nothing OrElse Not it.Visible Then Continue For
            ' The file is checked on disk each time the method is called.
            If String.IsNullOrWhiteSpace(it.RasterPath) OrElse Not System.IO.File.Exists(it.RasterPath) Then Continue For
            result.Add(it)
        Next

        result.Sort(Function(a, b) a.Order.CompareTo(b.Order))
        Return result
    End Function

    'Fondo 3d
    Public Sub SetBackgroundColor(argb As Integer)
        ' Unpacks the packed integer into its bytes. For example, &HFF336699 gives A=255, R=&H33,
        ' G=&H66, B=&H99. The masks also hold for negative values.
        Dim alpha As Byte = CType((argb >> 24) And &HFF, Byte)
        Dim red As Byte = CType((argb >> 16) And &HFF, Byte)
        Dim green As Byte = CType((argb >> 8) And &HFF, Byte)
        Dim blue As Byte = CType(argb And &HFF, Byte)
        viewport.BackgroundColor = System.Windows.Media.Color.FromArgb(alpha, red, green, blue)
        ' Sondeo name colours are refreshed after the background changes.
        RefreshSondeoNameColors3D()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank name or when loading throws for any reason.
    ''' </summary>
    Private Shared Function LoadAssayLegend3D(legendName As String) As LegendDefinition
        If String.IsNullOrWhiteSpace(legendName) Then Return Nothing
        Try
            Return LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, legendName)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cases are tried in priority order: element editor, panning, region selection, measurement,
    ''' section drawing, zoom rectangle. Each cancellation sets the suppress flag, so the following
    ''' button-up does not also open a menu.
    ''' </summary>
    Private Sub RenderHost3D_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If _proyecto IsNot Nothing AndAlso _proyecto.ElementEditor.IsActive Then
            ' If the editor cannot open its selection menu, the right-click cancels editing and
            ' releases capture. Otherwise the press point is kept for the up handler.
            _zoomRectangleSuppressRightUp = Not _proyecto.ElementEditor.CanOpenSelectionMenu
            _contextRightDownPoint3D = If(_zoomRectangleSuppressRightUp, New Point?(), e.GetPosition(renderHost3D))
            If _zoomRectangleSuppressRightUp Then
                _proyecto.ElementEditor.Cancel()
                viewport.ReleaseMouseCapture()
                UpdateElementEditingOverlay3D()
            End If
            e.Handled = True
            Exit Sub
        End If
        If IsPanning Then
            CancelPan()
            _zoomRectangleSuppressRightUp = True
            _contextRightDownPoint3D = Nothing
            e.Handled = True
        ElseIf _proyecto IsNot Nothing AndAlso Not _proyecto.ElementEditor.IsActive AndAlso _proyecto.EntitySelection.HasRegion(Me) Then
            _proyecto.EntitySelection.Cancel()
            _entityCaptured3D = False
            viewport.ReleaseMouseCapture()
            _zoomRectangleSuppressRightUp = True
            _contextRightDownPoint3D = Nothing
            UpdateElementEditingOverlay3D()
            e.Handled = True
        ElseIf IsMeasuring Then
            CancelMeasurement()
            _zoomRectangleSuppressRightUp = True
            _contextRightDownPoint3D = Nothing
            e.Handled = True
        ElseIf IsDrawingSection3D Then
            CancelSectionDrawing3D()
            _zoomRectangleSuppressRightUp = True
            _contextRightDownPoint3D = Nothing
            e.Handled = True
        ElseIf _zoomRectangleActive Then
            CancelZoomRectangle3D()
            _zoomRectangleSuppressRightUp = True
            _contextRightDownPoint3D = Nothing
            e.Handled = True
        Else
            _zoomRectangleSuppressRightUp = False
            ' While the polygon tool is active, no press point is stored, so no menu will open.
            If _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
                _contextRightDownPoint3D = Nothing
            Else

                _contextRightDownPoint3D = e.GetPosition(renderHost3D)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Consumes the suppress flag first, then opens the menu only for a press that was recorded and
    ''' barely moved.
    ''' </summary>
    Private Sub RenderHost3D_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If _zoomRectangleSuppressRightUp Then
            _zoomRectangleSuppressRightUp = False
            _contextRightDownPoint3D = Nothing
            e.Handled = True
            Exit Sub
        End If
        If _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then
            _contextRightDownPoint3D = Nothing
            Exit Sub
        End If
        If _contextRightDownPoint3D IsNot Nothing Then
            Dim up As Point = e.GetPosition(renderHost3D)
            Dim down As Point = _contextRightDownPoint3D.Value
            _contextRightDownPoint3D = Nothing
            Dim dx = up.X - down.X
            Dim dy = up.Y - down.Y
            ' 16 is 4 pixels squared: a press and release within 4 px of each other count as a
            ' click, and a longer drag opens nothing.
            If dx * dx + dy * dy <= 16 Then
                ' clic en el punto
                Dim pos = e.GetPosition(viewport)
                ' The menu is opened later at ContextIdle priority, after the current mouse
                ' processing ends. The position is taken relative to the viewport, while the click
                ' test above uses renderHost3D coordinates.
                Me.Dispatcher.BeginInvoke(
                    System.Windows.Threading.DispatcherPriority.ContextIdle,
                    CType(Sub() OpenViewportContextMenu3D(pos), Action))
            End If
        End If
    End Sub

    ''' <summary>
    ''' With the element editor active, only the element menu opens. With the polygon tool active,
    ''' nothing opens. Otherwise the view menu is built with notes, legends, sondeo information and
    ''' block sections.
    ''' </summary>
    Private Sub OpenViewportContextMenu3D(Optional clickPosition As Point? = Nothing)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.ElementEditor.IsActive Then
            Dim elementMenu = CreateElementContextMenu3D()
            If elementMenu IsNot Nothing Then
                elementMenu.IsOpen = True
            End If
            Exit Sub
        End If
        If _polyTool IsNot Nothing AndAlso _polyTool.IsActive Then Exit Sub


        Dim viewMenu As New ContextMenu With {
            .PlacementTarget = renderHost3D,
            .Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint}

        'Pinta el punto para la adicion de notas
        AddNoteMenu3D(viewMenu, If(clickPosition, Mouse.GetPosition(viewport)))

        'items menu:
        '-------------------
        'Menu para los sombreados de plataforma y techo
        Dim legendsMenuItem As New MenuItem With {.Header = Translate("Context.Legends")}
        Dim legendNames As List(Of String) = GetUsedLegendNames()

        ' With no legends in use, a single disabled entry is shown in place of the list.
        If legendNames.Count = 0 Then
            legendsMenuItem.Items.Add(New MenuItem With {
                .Header = Translate("Context.NoLegends"), .IsEnabled = False})
        Else
            For Each legendName In legendNames
                Dim item As New MenuItem With {
                    .Header = legendName,
                    .IsCheckable = True,
                    .IsChecked = IsLegendVisible3D(legendName)}
                ' Each item toggles its own legend, then rebuilds the legend overlays.
                AddHandler item.Click,
                    Sub(s, ev)
                        Dim selected = CType(s, MenuItem)
                        SetLegendVisible3D(legendName, CBool(selected.IsChecked))
                        RefreshLegendOverlays3D()
                    End Sub
                legendsMenuItem.Items.Add(item)
            Next

            legendsMenuItem.Items.Add(New Separator())
            ' Hide-all is enabled only when at least one listed legend is visible.
            Dim hideAllLegendsItem As New MenuItem With {
                .Header = Translate("Context.HideAllLegends"),
                .IsEnabled = legendNames.Any(Function(legendName) IsLegendVisible3D(legendName))}
            AddHandler hideAllLegendsItem.Click,
                Sub()
                    HideAllLegendOverlays3D()
                    RefreshLegendOverlays3D()
                End Sub
            legendsMenuItem.Items.Add(hideAllLegendsItem)
        End If

        viewMenu.Items.Add(legendsMenuItem)
        ' The click position is used when given. Otherwise the current mouse position over the
        ' viewport is used.
        AddSondeoInformationMenu3D(viewMenu, If(clickPosition, Mouse.GetPosition(viewport)))
        AddBlockSectionsMenu3D(viewMenu, If(clickPosition, Mouse.GetPosition(viewport)))
        ApplyViewportContextMenuTheme(viewMenu)

        viewMenu.IsOpen = True
    End Sub
#End Region
End Class
