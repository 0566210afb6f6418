' Builds a WPF dialog that creates or edits a triangle-group ellipsoid and previews it in 3D
' against the project's other visible geometry. The constructor first takes a bounding box of the
' other groups, then snapshots triangles, blocks, line and surface segments, points, layer units,
' drill holes, notes and rasters into private lists, all under the project's SyncGeom lock. A text
' form edits radii and orientation, while the center is kept in a field that only SetDefinition
' changes. Every redraw rereads the form through ReadDefinition, maps world coordinates into a
' unit-sized scene with ToScene and reuses a cached frozen reference model. Mouse drags on
' projected rings or handles rewrite the form fields, which redraws the scene, and Generate passes
' the result to EllipsoidOperations.Apply.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports MelviLor
Imports GalvaRo.Capas
Imports RMFreeCore.Common
Imports RMFreeCore.Configuration
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports GarmeRen
Imports Point3D = GarmeRen.Point3D
Imports Vector3D = System.Windows.Media.Media3D.Vector3D

''' <summary>
''' Permite editar el elipsoide de un grupo o crear uno nuevo.
''' </summary>
Public Class EllipsoidDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up a localized string in the "Ellipsoid" section for the given key.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return LocalizationService.T("Ellipsoid", key)
    End Function

    ''' <summary>
    ''' The project is read while building the reference lists and written only through
    ''' EllipsoidOperations.Apply in Generate.
    ''' </summary>
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' _index is -1 when creating a new ellipsoid; otherwise it is the triangle group being edited,
    ''' which is left out of the reference and bounds snapshots. _refresh receives the group index
    ''' that Apply returns.
    ''' </summary>
    Private ReadOnly _index As Integer, _refresh As Action(Of Integer)
    ''' <summary>
    ''' Maps each EllipsoidDefinition property name to its text box; ReadDefinition and
    ''' SetDefinition use the keys with reflection, so each key must match a Double property of that
    ''' name.
    ''' </summary>
    Private ReadOnly _inputs As New Dictionary(Of String, TextBox)
    Private ReadOnly _name As New TextBox
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _generate As New Button
    Private ReadOnly _mode As New ComboBox()
    Private ReadOnly _showReference As New CheckBox With {.IsChecked = True, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
    Private ReadOnly _viewport As New Viewport3D
    Private ReadOnly _overlay As New Canvas With {.IsHitTestVisible = False}
    Private ReadOnly _camera As New OrthographicCamera With {.FarPlaneDistance = 10000}
    Private ReadOnly _light As New DirectionalLight(Colors.White, New Vector3D(-1, 1, -2))
    ''' <summary>
    ''' Reference triangles in world coordinates with a premultiplied ARGB color; DrawScene groups
    ''' them by color, one mesh per color.
    ''' </summary>
    Private ReadOnly _reference As New List(Of (Point3D, Point3D, Point3D, Integer))
    Private ReadOnly _referencePoints As New List(Of (Point As Point3D, Color As Integer, Radius As Double))
    Private ReadOnly _referenceRasters As New List(Of (Corners As Point3D(), FilePath As String, Opacity As Double))
    Private ReadOnly _referenceLabels As New List(Of (Position As Point3D, Text As String, Color As Integer?, Opacity As Double))
    ''' <summary>
    ''' World-space union of the other groups' boxes; _automaticCenter is its midpoint and
    ''' _definitionCenter holds the ellipsoid center, which no text box edits.
    ''' </summary>
    Private _placementMin, _placementMax, _automaticCenter, _definitionCenter As Point3D
    Private _hasPlacementBounds As Boolean
    ''' <summary>
    ''' Reference geometry already converted to scene coordinates; FitScene clears it because its
    ''' positions depend on _origin and _scale.
    ''' </summary>
    Private _referenceModel As Model3DGroup
    ''' <summary>
    ''' Screen-space ring polylines and axis handles from the last DrawHandles call, used for hit
    ''' testing in MouseDown; a handle is Nothing when its projection failed.
    ''' </summary>
    Private ReadOnly _rings As New List(Of List(Of Point))
    Private ReadOnly _handles As New List(Of Point?)
    ''' <summary>
    ''' _origin and _scale set the world-to-scene mapping; _yaw, _pitch and _distance drive the
    ''' orbit camera.
    ''' </summary>
    Private _origin As Point3D, _scale As Double = 1, _yaw As Double = -0.8, _pitch As Double = 0.5, _distance As Double = 3
    Private _target As Media3D.Point3D
    ''' <summary>
    ''' Starts True so TextChanged events raised while the constructor fills the form do not run
    ''' ParametersChanged too early.
    ''' </summary>
    Private _updating As Boolean = True
    ''' <summary>
    ''' _last is the previous mouse position during a drag and has no value when no drag is active;
    ''' _start is where the drag began.
    ''' </summary>
    Private _last As Point? : Private _start As Point
    ''' <summary>
    ''' _dragAxis is the picked ring or handle index (0 to 2), or -1 when nothing was picked.
    ''' </summary>
    Private _dragAxis As Integer = -1, _viewDrag As Boolean
    ''' <summary>
    ''' Definition captured at mouse down; each drag step starts from this copy so changes are
    ''' measured from the drag start and do not pile up.
    ''' </summary>
    Private _original As EllipsoidDefinition

    ''' <summary>
    ''' Samples visible point groups into _referencePoints with the same colors and sizes as the
    ''' main point display, capped at about 8000 markers in total.
    ''' </summary>
    Private Sub CapturePointReference()
        Dim points = _project.Puntos
        Dim groups = Enumerable.Range(0, points.Groups.Count).Where(Function(i) IsReference(points.Groups(i)) AndAlso points.Groups(i).Count > 0).ToArray()
        If groups.Length = 0 Then Return
        ' The marker budget is shared evenly between groups by integer division; for example 3
        ' groups give 2666 markers each.
        Dim [step] = Math.Max(1, 8000 \ groups.Length)
        For Each group In groups
            Dim field = PointDisplay.FieldIndex(points.Groups(group))
            Dim groupDef = points.Groups(group)
            ' Keeps every groupStep-th valid point; a 10000-point group with a step of 2666 gets
            ' groupStep = ceil(3.75) = 4, so about 2500 points are drawn.
            Dim groupStep = Math.Max(1, CInt(Math.Ceiling(groupDef.Count / CDbl([step]))))
            Dim processed = 0
            For Each entity In points.GetPointsOfGroup(group)
                Dim p = entity.Position
                ' Inactive points and non-finite positions are skipped before the sampling counter
                ' advances, so they take no share of the budget.
                If Not entity.Active OrElse Not IsFinite(p.X) OrElse Not IsFinite(p.Y) OrElse Not IsFinite(p.Z) Then
                    Continue For
                End If
                ' processed counts only valid points, so the first valid point of each group is
                ' always drawn.
                Dim draw = processed Mod groupStep = 0
                processed += 1
                If Not draw Then Continue For
                ' Uses the point's own color when the group does not force its group color and the
                ' point has a color or the group has a legend; otherwise the group color, and then
                ' the layer default when the group color is zero.
                Dim baseColor = If(Not groupDef.UseGroupColor AndAlso (entity.ColorArgb <> 0 OrElse Not String.IsNullOrEmpty(groupDef.ColorLegendName)), entity.ColorArgb, If(groupDef.ColorArgb <> 0, groupDef.ColorArgb, points.DefaultColor))
                Dim col = System.Drawing.Color.FromArgb(SondeoIntervalColor.ToArgb(baseColor))
                ' Scales alpha to 180/255 of its value so markers are partly see-through; an
                ' opaque 255 becomes 180.
                Dim displayColor = System.Drawing.Color.FromArgb(CInt(col.A * 180 / 255), col.R, col.G, col.B).ToArgb()
                Dim value = PointDisplay.Value(entity, field)
                Dim radius = PointDisplay.Size(groupDef, value)
                ' A non-finite size falls back to 3; others are clamped to 3..24.
                _referencePoints.Add((p, displayColor, If(IsFinite(radius), Clamp(radius, 3, 24), 3)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns each captured point into a small octahedron in scene space, with one mesh and material
    ''' per color.
    ''' </summary>
    Private Sub AddReferencePoints(scene As Model3DGroup)
        ' Twenty-four indices make eight triangles over the six axis tips added below, in the
        ' order +X, -X, +Y, -Y, +Z, -Z, four around the +Z tip and four around -Z.
        Dim cube = {0, 2, 4, 2, 1, 4, 1, 3, 4, 3, 0, 4, 2, 0, 5, 1, 2, 5, 3, 1, 5, 0, 3, 5}
        For Each groupItem In _referencePoints.GroupBy(Function(p) p.Color)
            Dim mesh As New MeshGeometry3D
            For Each item In groupItem
                Dim c = ToScene(item.Point)
                ' The size is in scene units, where the fitted scene spans about 1; a radius of 10
                ' gives tips 0.014 from the center.
                Dim s = item.Radius * 0.0014
                ' Indices are offset by the vertex count so far, because every marker shares the
                ' color's mesh.
                Dim start = mesh.Positions.Count
                For Each p In {New Media3D.Point3D(c.X + s, c.Y, c.Z), New Media3D.Point3D(c.X - s, c.Y, c.Z), New Media3D.Point3D(c.X, c.Y + s, c.Z), New Media3D.Point3D(c.X, c.Y - s, c.Z), New Media3D.Point3D(c.X, c.Y, c.Z + s), New Media3D.Point3D(c.X, c.Y, c.Z - s)}
                    mesh.Positions.Add(p)
                Next
                For Each i In cube
                    mesh.TriangleIndices.Add(start + i)
                Next
            Next
            Dim c2 = System.Drawing.Color.FromArgb(groupItem.Key)
            AddModel(scene, mesh, Media.Color.FromArgb(c2.A, c2.R, c2.G, c2.B))
        Next
    End Sub

    ''' <summary>
    ''' Unions the bounding boxes of every other non-deleted group with a valid box, shifted by the
    ''' group's Z increment, into _placementMin/_placementMax.
    ''' </summary>
    Private Sub CapturePlacementBounds()
        SyncLock _project.SyncGeom
            For Each item In _project.GetAllGroupCollections()
                Dim groups = item.Value.Groups
                For i = 0 To groups.Count - 1
                    ' Skips the triangle group being edited so its current ellipsoid does not
                    ' decide its own placement or the rod widths.
                    If item.Key = TipoEntidad.Triangulo AndAlso i = _index Then Continue For
                    If groups(i).Deleted Then Continue For
                    Dim box = _project.GetGroupBoundingBox(item.Key, i)
                    ' The third tuple item tells whether the box is usable; groups without one add
                    ' nothing.
                    If Not box.Item3 Then Continue For
                    ' Only triangle, line and surface groups carry a Z increment; other group
                    ' types are not shifted.
                    Dim zIncrement = If(TypeOf groups(i) Is TriangleGroup, CType(groups(i), TriangleGroup).ZIncrement, If(TypeOf groups(i) Is LineGroup, CType(groups(i), LineGroup).ZIncrement, If(TypeOf groups(i) Is SurfaceGroup, CType(groups(i), SurfaceGroup).ZIncrement, 0D)))
                    Dim min = New Point3D(box.Item1.X, box.Item1.Y, box.Item1.Z + zIncrement)
                    Dim max = New Point3D(box.Item2.X, box.Item2.Y, box.Item2.Z + zIncrement)
                    ' Boxes with any non-finite coordinate are dropped so one bad group cannot
                    ' make the union NaN or infinite.
                    If Not {min.X, min.Y, min.Z, max.X, max.Y, max.Z}.All(Function(value) IsFinite(value)) Then Continue For
                    If Not _hasPlacementBounds Then
                        _placementMin = min
                        _placementMax = max
                        _hasPlacementBounds = True
                    Else
                        _placementMin = New Point3D(Math.Min(_placementMin.X, min.X), Math.Min(_placementMin.Y, min.Y), Math.Min(_placementMin.Z, min.Z))
                        _placementMax = New Point3D(Math.Max(_placementMax.X, max.X), Math.Max(_placementMax.Y, max.Y), Math.Max(_placementMax.Z, max.Z))
                    End If
                Next
            Next
        End SyncLock
        ' Each bound is halved before adding, so the midpoint of very large coordinates cannot
        ' overflow. With no bounds the automatic center stays at the default (0,0,0).
        If _hasPlacementBounds Then _automaticCenter = New Point3D(_placementMin.X / 2 + _placementMax.X / 2, _placementMin.Y / 2 + _placementMax.Y / 2, _placementMin.Z / 2 + _placementMax.Z / 2)
    End Sub

    ''' <summary>
    ''' A group takes part in the reference only when it is not deleted, is active and is visible.
    ''' </summary>
    Private Function IsReference(group As IEntityGroup) As Boolean
        Return Not group.Deleted AndAlso group.Active AndAlso group.Visible
    End Function

    ''' <summary>
    ''' Stores one reference triangle when all nine coordinates are finite and drops it otherwise.
    ''' The color's alpha is scaled by opacity/255, so an opaque color at the default 60 ends up
    ''' with alpha 60.
    ''' </summary>
    Private Sub AddReference(a As Point3D, b As Point3D, c As Point3D, color As Integer, Optional opacity As Byte = 60)
        If {a.X, a.Y, a.Z, b.X, b.Y, b.Z, c.X, c.Y, c.Z}.All(Function(value) IsFinite(value)) Then
            Dim col = System.Drawing.Color.FromArgb(SondeoIntervalColor.ToArgb(color))
            _reference.Add((a, b, c, System.Drawing.Color.FromArgb(CInt(CDbl(col.A) * CDbl(opacity) / 255.0), col.R, col.G, col.B).ToArgb()))
        End If
    End Sub

    ''' <summary>
    ''' Draws a segment as two crossed thin quads, each built from two triangles, so it stays
    ''' visible from every viewing angle.
    ''' </summary>
    Private Sub AddReferenceRod(a As Point3D, b As Point3D, color As Integer, Optional opacity As Byte = 60, Optional fixedWidth As Double = 0)
        Dim dx = b.X - a.X, dy = b.Y - a.Y, dz = b.Z - a.Z
        Dim segmentLength = Math.Sqrt(dx * dx + dy * dy + dz * dz)
        ' Zero-length or non-finite segments have no direction and are skipped.
        If segmentLength < 0.0000001 OrElse Not IsFinite(segmentLength) Then Return
        ' Without placement bounds the segment's own length stands in for the scene size.
        Dim boundsLength = If(_hasPlacementBounds, Math.Max(_placementMax.X - _placementMin.X, Math.Max(_placementMax.Y - _placementMin.Y, _placementMax.Z - _placementMin.Z)), segmentLength)
        ' Width grows with the segment and the scene but is kept between bounds: with length 100
        ' and scene extent 1000 it is max(0.01, max(0.4, min(0.5, 3))) = 0.5.
        Dim width = If(fixedWidth > 0, fixedWidth, Math.Max(0.01, Math.Max(segmentLength * 0.004, Math.Min(boundsLength * 0.0005, segmentLength * 0.03))))
        ' For segments that are not steep the first offset is horizontal and perpendicular to the
        ' segment; for near-vertical ones (|dz|/length ≥ 0.9) it is along X.
        Dim off = If(Math.Abs(dz) / segmentLength < 0.9,
                             New Point3D(dy / segmentLength * width, -dx / segmentLength * width, 0),
                             New Point3D(width, 0, 0))
        ' Representación de barra hueca: dos placas cruzadas para conservar visibilidad desde cualquier orbita.
        Dim a1 = New Point3D(a.X + off.X, a.Y + off.Y, a.Z + off.Z)
        Dim a2 = New Point3D(a.X - off.X, a.Y - off.Y, a.Z - off.Z)
        Dim b1 = New Point3D(b.X + off.X, b.Y + off.Y, b.Z + off.Z)
        Dim b2 = New Point3D(b.X - off.X, b.Y - off.Y, b.Z - off.Z)
        AddReference(a1, a2, b1, color, opacity)
        AddReference(a2, b2, b1, color, opacity)
        ' The second plate's offset is the unit segment direction crossed with the first offset,
        ' so it is perpendicular to both the segment and the first plate.
        off = New Point3D((dy * off.Z - dz * off.Y) / segmentLength, (dz * off.X - dx * off.Z) / segmentLength, (dx * off.Y - dy * off.X) / segmentLength)
        a1 = New Point3D(a.X + off.X, a.Y + off.Y, a.Z + off.Z)
        a2 = New Point3D(a.X - off.X, a.Y - off.Y, a.Z - off.Z)
        b1 = New Point3D(b.X + off.X, b.Y + off.Y, b.Z + off.Z)
        b2 = New Point3D(b.X - off.X, b.Y - off.Y, b.Z - off.Z)
        AddReference(a1, a2, b1, color, opacity)
        AddReference(a2, b2, b1, color, opacity)
    End Sub

    ''' <summary>
    ''' Takes a decimated snapshot of the visible geometry under the geometry lock, so the preview
    ''' later works only on these copies.
    ''' </summary>
    Private Sub CaptureReference()
        SyncLock _project.SyncGeom
            ' The stride keeps about 24000 triangles at most: 50000 triangles give a stride of 3
            ' and about 16667 samples.
            Dim triangulation = _project.Triangulos, [step] = Math.Max(1, CInt(Math.Ceiling(triangulation.Triangles.Count / 24000.0)))
            For i = 0 To triangulation.Triangles.Count - 1 Step [step]
                Dim tri = triangulation.Triangles(i)
                ' Triangles of the group being edited and of hidden groups are left out.
                If tri.GroupIndex = _index OrElse Not IsReference(triangulation.Groups(tri.GroupIndex)) Then Continue For
                Dim g = triangulation.Groups(tri.GroupIndex)
                Dim point = Function(p As Point3D) New Point3D(p.X, p.Y, p.Z + g.ZIncrement)
                ' Triangle vertices are lifted by the group's Z increment and drawn at opacity 85,
                ' using the triangle's own color when set and the group color otherwise.
                AddReference(point(triangulation.Vertices(tri.V0).Position), point(triangulation.Vertices(tri.V1).Position), point(triangulation.Vertices(tri.V2).Position), If(tri.ColorArgb <> 0, tri.ColorArgb, g.ColorArgb), 85)
            Next

            ' Blocks are capped at about 4000 and drawn as full solids at the default opacity of
            ' 60.
            Dim blocks = _project.Bloques.Blocks, blockStep = Math.Max(1, CInt(Math.Ceiling(blocks.Count / 4000.0)))
            For i = 0 To blocks.Count - 1 Step blockStep
                Dim block = blocks(i)
                If Not block.Active OrElse Not IsReference(_project.Bloques.Groups(block.GroupIndex)) Then Continue For
                ' The 36 indices are twelve triangles, two for each of the six faces of the eight
                ' corners that BlockSolid.Corners returns.
                Dim p = BlockSolid.Corners(block, 1), edges = {0, 2, 3, 0, 3, 1, 4, 5, 7, 4, 7, 6, 0, 1, 5, 0, 5, 4, 2, 6, 7, 2, 7, 3, 0, 4, 6, 0, 6, 2, 1, 3, 7, 1, 7, 5}
                For j = 0 To edges.Length - 1 Step 3
                    AddReference(p(edges(j)), p(edges(j + 1)), p(edges(j + 2)), If(block.ColorArgb <> 0, block.ColorArgb, _project.Bloques.Groups(block.GroupIndex).ColorArgb))
                Next
            Next

            ' Line and surface segments are each capped at about 12000 rods, drawn at opacity 90
            ' with the group Z increment applied to both ends.
            Dim segments = _project.Lineas.Segments, segmentStep = Math.Max(1, CInt(Math.Ceiling(segments.Count / 12000.0)))
            For i = 0 To segments.Count - 1 Step segmentStep
                Dim segment = segments(i), group = _project.Lineas.Groups(segment.GroupIndex)
                If Not IsReference(group) Then Continue For
                AddReferenceRod(New Point3D(segment.StartPoint.X, segment.StartPoint.Y, segment.StartPoint.Z + group.ZIncrement),
                               New Point3D(segment.EndPoint.X, segment.EndPoint.Y, segment.EndPoint.Z + group.ZIncrement), group.ColorArgb, 90)
            Next

            Dim surfaceSegments = _project.Superficies.Segments, surfaceStep = Math.Max(1, CInt(Math.Ceiling(surfaceSegments.Count / 12000.0)))
            For i = 0 To surfaceSegments.Count - 1 Step surfaceStep
                Dim segment = surfaceSegments(i), group = _project.Superficies.Groups(segment.GroupIndex)
                If Not IsReference(group) Then Continue For
                AddReferenceRod(New Point3D(segment.StartPoint.X, segment.StartPoint.Y, segment.StartPoint.Z + group.ZIncrement),
                               New Point3D(segment.EndPoint.X, segment.EndPoint.Y, segment.EndPoint.Z + group.ZIncrement), group.ColorArgb, 90)
            Next

            CapturePointReference()

            For Each capaGroup In _project.Capas.Groups.Where(Function(g) IsReference(g))
                ' Each visible layer group is capped at about 3000 units.
                Dim capaStep = Math.Max(1, CInt(Math.Ceiling(capaGroup.Units.Count / 3000.0)))
                For i = 0 To capaGroup.Units.Count - 1 Step capaStep
                    Dim unit = capaGroup.Units(i)
                    ' Units with any vertex index outside the group's vertex list are skipped
                    ' before the faces are built.
                    If Not unit.Active OrElse {unit.V0, unit.V1, unit.V2}.Any(Function(v) v < 0 OrElse v >= capaGroup.Vertices.Count) Then Continue For
                    For Each face In CapaGeometry.Faces(capaGroup, unit)
                        ' Uses the group color when the group has no legend and the unit's own
                        ' color when it has one.
                        AddReference(face.A, face.B, face.C, If(String.IsNullOrEmpty(capaGroup.ColorLegendName), capaGroup.ColorArgb, unit.ColorArgb))
                    Next
                Next
            Next

            CaptureSondeoReference()
            CaptureOtherReferences()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a tube of the given radius between a and b. half = 0 makes a full 12-sided tube; a
    ''' positive or negative half makes a 6-sided half tube on one side or the other, so two paired
    ''' values can sit side by side.
    ''' </summary>
    Private Sub AddReferenceTube(a As Point3D, b As Point3D, radius As Double, color As Integer, Optional half As Integer = 0)
        If Not IsFinite(radius) OrElse radius <= 0 Then Return
        Dim axis = New Vector3D(b.X - a.X, b.Y - a.Y, b.Z - a.Z)
        If Not IsFinite(axis.Length) OrElse axis.Length < 0.0000001 Then Return
        axis.Normalize()
        ' The cross section uses a frame perpendicular to the axis; the helper vector switches
        ' from Z to Y for near-vertical axes so the cross product does not vanish.
        Dim normal = Vector3D.CrossProduct(axis, If(Math.Abs(axis.Z) < 0.9, New Vector3D(0, 0, 1), New Vector3D(0, 1, 0))) : normal.Normalize()
        Dim binormal = Vector3D.CrossProduct(axis, normal)
        Dim sides = If(half = 0, 12, 6)
        ' half > 0 covers angles -90° to 90° and half < 0 covers 90° to 270°, so the two halves
        ' together make one full circle.
        Dim startAngle = If(half < 0, Math.PI / 2, -Math.PI / 2)
        Dim arcLength = If(half = 0, 2 * Math.PI, Math.PI)
        Dim point =
                Function(p As Point3D, i As Integer)
                    Dim angle = startAngle + arcLength * i / sides
                    Dim offset = radius * (Math.Cos(angle) * normal + Math.Sin(angle) * binormal)
                    Return New Point3D(p.X + offset.X, p.Y + offset.Y, p.Z + offset.Z)
                End Function
        ' Each side adds two wall triangles and one cap triangle at each end, fanned from the axis
        ' end points.
        For i = 0 To sides - 1
            Dim a1 = point(a, i), a2 = point(a, i + 1), b1 = point(b, i), b2 = point(b, i + 1)
            AddReference(a1, a2, b1, color, 255)
            AddReference(a2, b2, b1, color, 255)
            AddReference(a, a2, a1, color, 255)
            AddReference(b, b1, b2, color, 255)
        Next
        ' A half tube is closed on its flat side by a rectangle running from the first to the last
        ' rim point, along the whole length.
        If half <> 0 Then
            AddReference(point(a, 0), point(b, 0), point(a, sides), color, 255)
            AddReference(point(a, sides), point(b, 0), point(b, sides), color, 255)
        End If
    End Sub

    ''' <summary>
    ''' Adds drill-hole geometry for each visible group: axis rods, collar markers, name labels,
    ''' lithology tubes, assay tubes and zone tubes or labels, as the group's flags decide.
    ''' </summary>
    Private Sub CaptureSondeoReference()
        ' Legend lookups are cached by name, ignoring case; a failed load is stored as Nothing so
        ' that file is not read again.
        Dim legendCache As New Dictionary(Of String, LegendDefinition)(StringComparer.OrdinalIgnoreCase)
        Dim loadLegend As Func(Of String, LegendDefinition) =
                Function(name As String) As LegendDefinition
                    If String.IsNullOrWhiteSpace(name) Then Return Nothing
                    If Not legendCache.ContainsKey(name) Then
                        Try
                            legendCache(name) = LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, name)
                        Catch
                            legendCache(name) = Nothing
                        End Try
                    End If
                    Return legendCache(name)
                End Function
        For i = 0 To _project.Sondeos.Groups.Count - 1
            Dim group = _project.Sondeos.Groups(i)
            If Not IsReference(group) Then Continue For
            ' Index 0 is the right-hand assay display and index 1 the left-hand one; missing
            ' settings fall back to defaults, and cloning keeps the group's objects untouched.
            Dim assayDisplays = {If(group.RightAssayDisplay?.Clone(), New SondeoAssayDisplaySettings()), If(group.LeftAssayDisplay?.Clone(), New SondeoAssayDisplaySettings())}
            Dim fields(1) As Integer, legends(1) As LegendDefinition
            For axis = 0 To 1
                ' Without its own field name, a display uses the group's first or second color
                ' field.
                Dim requestedField = If(String.IsNullOrWhiteSpace(assayDisplays(axis).FieldName), If(axis = 0, group.ColorFieldName1, group.ColorFieldName2), assayDisplays(axis).FieldName)
                ' The field index is -1 when the display is disabled or the name is not among the
                ' assay fields, ignoring case.
                fields(axis) = If(assayDisplays(axis).Enabled, group.AssayFields.FindIndex(Function(f) String.Equals(f.Name, requestedField, StringComparison.OrdinalIgnoreCase)), -1)
                legends(axis) = If(group.DrawAssays AndAlso fields(axis) >= 0, loadLegend.Invoke(SondeoAssayLegends.GetLegendName(group, assayDisplays(axis), If(axis = 0, group.ColorFieldName1, group.ColorFieldName2), If(axis = 0, group.ColorLegendName1, group.ColorLegendName2))), Nothing)
            Next
            ' When both sides have a field, each assay interval is drawn as two half tubes, right
            ' and left; otherwise each field draws a full tube.
            Dim canPair = fields.All(Function(f) f >= 0)
            For Each sondeo In _project.Sondeos.GetSondeosOfGroup(i).Where(Function(h) h.Active)
                Dim datum = New SondeoZoneDisplay(sondeo, group)
                If group.DrawAxis Then
                    For j = 1 To sondeo.Puntos3D.Count - 1
                        ' Axis segments are opaque rods whose width follows the collar radius (8%,
                        ' at least 0.01).
                        AddReferenceRod(sondeo.Puntos3D(j - 1), sondeo.Puntos3D(j), group.ColorArgb, 255, Math.Max(0.01, group.CollarRadius * 0.08))
                    Next

                    If sondeo.Puntos3D.Count > 0 Then
                        Dim center = sondeo.Puntos3D(0)
                        ' A missing, non-finite or non-positive collar radius falls back to 1.5.
                        Dim radius = If(IsFinite(group.CollarRadius) AndAlso group.CollarRadius > 0, group.CollarRadius, 1.5)
                        ' The collar is a diamond of four horizontal points around the first hole
                        ' point; the eight triangles below join them to apexes one radius above
                        ' and below.
                        Dim collar = {New Point3D(center.X + radius, center.Y, center.Z), New Point3D(center.X, center.Y + radius, center.Z), New Point3D(center.X - radius, center.Y, center.Z), New Point3D(center.X, center.Y - radius, center.Z)}
                        For j = 0 To 3
                            AddReference(collar(j), collar((j + 1) Mod 4), New Point3D(center.X, center.Y, center.Z + radius), group.ColorArgbInicio, 255)
                            AddReference(collar((j + 1) Mod 4), collar(j), New Point3D(center.X, center.Y, center.Z - radius), group.ColorArgbInicio, 255)
                        Next
                    End If
                End If

                If group.DrawNames AndAlso Not String.IsNullOrWhiteSpace(sondeo.Nombre) Then
                    For Each anchor In group.GetNameAnchors(sondeo)
                        ' Each name anchor becomes a label with the theme foreground and full
                        ' opacity.
                        _referenceLabels.Add((anchor.Item1, sondeo.Nombre, Nothing, 1.0))
                    Next
                End If

                ' Half the lithology width, or 2.5 when that width is not set: a width of 4 gives
                ' tubes of radius 2.
                Dim assayRadiusFactor = If(IsFinite(group.LithologyWidth) AndAlso group.LithologyWidth > 0, group.LithologyWidth / 2, 2.5)
                If group.DrawLithology Then
                    For Each interval In datum.LithologyIntervals()
                        AddReferenceTube(interval.PuntoInicio, interval.PuntoFin, assayRadiusFactor, SondeoZoneDisplay.DisplayColor(SondeoIntervalColor.ToArgb(interval.ColorArgb), interval), 0)
                    Next
                End If

                If group.DrawAssays Then
                    For Each interval In datum.AssayIntervals()
                        For fieldIndex = 0 To 1
                            If fields(fieldIndex) < 0 Then Continue For
                            Dim assay = interval.GetAssayValue(fields(fieldIndex))
                            Dim value As Double
                            ' Assay values are parsed in the invariant culture, then the current one, then
                            ' with invariant thousands separators. Null, DBNull, unparsable or non-finite
                            ' values draw nothing.
                            If assay?.Value Is Nothing OrElse Convert.IsDBNull(assay.Value) OrElse Not (Double.TryParse(Convert.ToString(assay.Value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Double.TryParse(Convert.ToString(assay.Value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse Double.TryParse(Convert.ToString(assay.Value, CultureInfo.InvariantCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, value)) OrElse Not IsFinite(value) Then Continue For
                            ' The tube radius comes from the display settings for this value, and
                            ' half-tube pairing is used only when both fields resolved.
                            Dim width = assayDisplays(fieldIndex).CalculateDisplayWidth(value)
                            Dim assayColor = SondeoAssayColorResolver.ResolveColor(assay.Value, legends(fieldIndex), assay.ColorArgb)
                            AddReferenceTube(interval.PuntoInicio, interval.PuntoFin, width, SondeoZoneDisplay.DisplayColor(assayColor, interval), If(canPair, If(fieldIndex = 0, 1, -1), 0))
                        Next
                    Next
                End If

                ' Zone tubes wrap the lithology tube at 110% of its radius, or use 0.05 when no
                ' lithology is drawn.
                Dim zoneRadius = Math.Max(0.05, If(group.DrawLithology, assayRadiusFactor * 1.1, 0))
                For Each zone In datum.Zones
                    ' Zone paths are drawn as tubes only when assays are not drawn; their labels
                    ' are added in either case.
                    If Not group.DrawAssays Then
                        For j = 1 To zone.Path.Count - 1
                            AddReferenceTube(zone.Path(j - 1), zone.Path(j), zoneRadius, zone.ColorArgb, 0)
                        Next
                    End If
                    If group.DrawZoneNames Then
                        ' Zone labels are moved along X by 1.2 zone radii so they sit beside the
                        ' tube.
                        _referenceLabels.Add((New Point3D(zone.LabelPoint.X + zoneRadius * 1.2, zone.LabelPoint.Y, zone.LabelPoint.Z), zone.Name, zone.ColorArgb, 1.0))
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Puts a screen-space TextBlock on the overlay for each captured label; it must run after the
    ''' overlay is cleared, which DrawHandles does first.
    ''' </summary>
    Private Sub DrawReferenceLabels()
        Dim style = SondeoNameStyle.Current
        For Each label In _referenceLabels
            Dim pos = ModelPreviewNavigation.Project(_camera, _viewport, ToScene(label.Position))
            ' Labels whose position does not project into the view are skipped.
            If Not pos.HasValue Then Continue For
            ' Font size in points is converted to pixels at 96/72; 9 pt becomes 12 px.
            Dim item As New TextBlock With {.Text = label.Text, .FontSize = style.SondeoNameFontSize * 96 / 72, .FontFamily = New FontFamily(style.SondeoNameFontFamily), .FontWeight = If(style.SondeoNameBold, FontWeights.Bold, FontWeights.Normal), .FontStyle = If(style.SondeoNameItalic, FontStyles.Italic, FontStyles.Normal), .Opacity = label.Opacity}
            If label.Color.HasValue Then
                ' A label color keeps only its RGB; opacity comes from the label's own value.
                Dim color = System.Drawing.Color.FromArgb(label.Color.Value)
                item.Foreground = New SolidColorBrush(Media.Color.FromRgb(color.R, color.G, color.B))
            Else
                item.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            End If
            item.SetResourceReference(TextBlock.BackgroundProperty, "AppBackgroundBrush")
            ' Offsets the label 3 px right and down from the projected point.
            Canvas.SetLeft(item, pos.Value.X + 3)
            Canvas.SetTop(item, pos.Value.Y + 3)
            _overlay.Children.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Adds each captured raster as a textured quad over its four world corners in scene
    ''' coordinates.
    ''' </summary>
    Private Sub AddReferenceRasterImages(scene As Model3DGroup)
        For Each raster In _referenceRasters
            If String.IsNullOrWhiteSpace(raster.FilePath) OrElse Not System.IO.File.Exists(raster.FilePath) Then Continue For
            Try
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                ' OnLoad decodes the whole image at EndInit, and the decode width of 1024 keeps
                ' large images small in memory.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.DecodePixelWidth = 1024
                bitmap.UriSource = New Uri(System.IO.Path.GetFullPath(raster.FilePath))
                bitmap.EndInit()
                ' The bitmap is frozen because the reference model holding it is frozen in
                ' DrawScene.
                bitmap.Freeze()
                Dim mesh As New MeshGeometry3D()
                For Each p In raster.Corners
                    mesh.Positions.Add(ToScene(p))
                Next
                mesh.TriangleIndices = New Int32Collection({0, 1, 2, 0, 2, 3})
                ' Corners 0 to 3 map to the image's top-left, top-right, bottom-right and
                ' bottom-left.
                mesh.TextureCoordinates = New PointCollection({New Point(0, 0), New Point(1, 0), New Point(1, 1), New Point(0, 1)})
                Dim brush As New ImageBrush(bitmap) With {.Opacity = raster.Opacity}
                Dim material As New DiffuseMaterial(brush)
                scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is System.IO.FileFormatException OrElse TypeOf ex Is ArgumentException
            End Try
        Next
    End Sub

    Private Sub CaptureOtherReferences()
        For Each group In _project.Notas.Groups.Where(Function(g) IsReference(g))
            For Each note In _project.Notas.GetNotesOfGroup(_project.Notas.Groups.IndexOf(group))
                ' Notes are shown as faint labels at opacity 0.3 with the theme color.
                _referenceLabels.Add((note.Position, note.Text, Nothing, 0.3))
            Next
        Next

        For Each image In _project.Rasters.Images
            Dim group = _project.Rasters.Groups(image.GroupIndex)
            ' Hidden images, hidden groups and fully transparent images or groups are left out.
            If Not image.Visible OrElse Not IsReference(group) OrElse image.Opacity <= 0 OrElse group.Opacity <= 0 Then Continue For
            Dim points = image.GetWorldCorners()
            If points.All(Function(point) IsFinite(point.X) AndAlso IsFinite(point.Y) AndAlso IsFinite(point.Z)) Then
                ' Opacity is the product of image and group opacity scaled by 0.24 and clamped to
                ' 0..0.24: 1 × 0.5 gives 0.12.
                _referenceRasters.Add((points, image.FilePath, Clamp(image.Opacity * group.Opacity * 0.24, 0.0, 0.24)))
                ' The two group-colored triangles over the raster also put its corners in
                ' _reference, which is what FitScene measures; _referenceRasters is not part of
                ' that measurement.
                AddReference(points(0), points(1), points(2), group.ColorArgb)
                AddReference(points(0), points(2), points(3), group.ColorArgb)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pass index -1 to create an ellipsoid; a non-negative index must be a group that
    ''' EllipsoidOperations.Available accepts, otherwise an ArgumentException is thrown before any
    ''' window state is built.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, refresh As Action(Of Integer), Optional index As Integer = -1)
        _project = project
        _refresh = refresh
        _index = index
        If index >= 0 AndAlso Not EllipsoidOperations.Available(project, index) Then Throw New ArgumentException(T("Invalid"))
        Title = T(If(index < 0, "Title", "Edit"))
        Width = 1120 : Height = 760 : MinWidth = 880 : MinHeight = 610
        WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush") : SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        ' The bounds must be captured first: rod widths in CaptureReference and the default size
        ' and center in InitialDefinition depend on them.
        CapturePlacementBounds()
        CaptureReference()
        ' Editing works on a clone, so changes reach the group only through Apply.
        Dim definition = If(index >= 0, project.Triangulos.Groups(index).Ellipsoid.Clone(), InitialDefinition())
        ' The edited center is shown with the group's Z increment added, in the same shifted frame
        ' as the reference geometry.
        If index >= 0 Then definition.Z += project.Triangulos.Groups(index).ZIncrement
        _name.Text = If(index >= 0, project.Triangulos.Groups(index).Name, T("NameDefault"))
        Dim root As New Grid With {.Margin = New Thickness(16)}
        root.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(330)})
        root.ColumnDefinitions.Add(New ColumnDefinition())
        Dim form As New StackPanel With {.Margin = New Thickness(0, 0, 16, 0)}
        form.Children.Add(New TextBlock With {.Text = Title, .FontSize = 21, .Margin = New Thickness(0, 0, 0, 16)})
        form.Children.Add(New TextBlock With {.Text = T("Name")})
        _name.Margin = New Thickness(0, 4, 0, 12) : form.Children.Add(_name)
        form.Children.Add(New TextBlock With {.Text = T(If(index < 0, "Placement", "EditPlacement")), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8), .Opacity = 0.8})
        ' Each row lists a heading key followed by parameter keys; those keys are also the
        ' EllipsoidDefinition property names read and written by reflection.
        For Each group In New String()() {New String() {"Radii", "RadiusA", "RadiusB", "RadiusC"}, New String() {"Orientation", "Azimuth", "Dip", "Roll"}}
            form.Children.Add(New TextBlock With {.Text = T(group(0)), .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 8, 0, 6)})
            For Each parameterName In group.Skip(1)
                Dim line As New Grid With {.Margin = New Thickness(0, 0, 0, 6)}
                line.ColumnDefinitions.Add(New ColumnDefinition())
                line.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(155)})
                line.Children.Add(New TextBlock With {.Text = T(parameterName), .VerticalAlignment = VerticalAlignment.Center})
                Dim box As New TextBox With {.MinWidth = 105, .Padding = New Thickness(5), .Tag = parameterName}
                Grid.SetColumn(box, 1) : line.Children.Add(box) : _inputs.Add(parameterName, box)
                form.Children.Add(line)
                ' Every keystroke validates the form and redraws when the values parse.
                AddHandler box.TextChanged, Sub() ParametersChanged()
            Next
        Next
        form.Children.Add(New TextBlock With {.Text = T("Convention"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 6), .Opacity = 0.8})
        _status.Margin = New Thickness(0, 6, 0, 8) : form.Children.Add(_status)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
        _generate.Content = T(If(index < 0, "Generate", "Apply")) : _generate.Padding = New Thickness(14, 6, 14, 6) : _generate.IsDefault = True : AddHandler _generate.Click, AddressOf Generate
        Dim close As New Button With {.Content = T("Close"), .Margin = New Thickness(8, 0, 0, 0), .Padding = New Thickness(14, 6, 14, 6), .IsCancel = True}
        AddHandler close.Click, Sub() Me.Close()
        buttons.Children.Add(_generate) : buttons.Children.Add(close) : form.Children.Add(buttons)
        ' The status text and buttons are moved out of the scroll area into a panel docked at the
        ' bottom, so they stay visible while the form scrolls.
        form.Children.Remove(buttons) : form.Children.Remove(_status)
        Dim leftPanel As New DockPanel With {.Margin = New Thickness(0, 0, 12, 0)}
        Dim statusBox As New StackPanel With {.Margin = New Thickness(0, 10, 0, 0)}
        statusBox.Children.Add(_status) : statusBox.Children.Add(buttons) : DockPanel.SetDock(statusBox, Dock.Bottom)
        leftPanel.Children.Add(statusBox)
        leftPanel.Children.Add(New ScrollViewer With {.Content = form, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        root.Children.Add(leftPanel)
        Dim right As New DockPanel()
        Dim toolbar As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
        ' Mode index 0 rotates by dragging rings and index 1 resizes by dragging handles;
        ' MouseDown and DragDefinition test these indices.
        For Each item In {"Rotate", "Resize"} : _mode.Items.Add(T(item)) : Next
        _mode.SelectedIndex = 0 : _mode.MinWidth = 140 : toolbar.Children.Add(_mode)
        Dim fit As New Button With {.Content = T("Fit"), .Margin = New Thickness(8, 0, 0, 0), .Padding = New Thickness(10, 4, 10, 4)}
        AddHandler fit.Click, Sub()
                                  FitScene() : DrawScene()
                              End Sub
        toolbar.Children.Add(fit) : DockPanel.SetDock(toolbar, Dock.Top) : right.Children.Add(toolbar)
        _showReference.Content = T("ShowReference") : toolbar.Children.Add(_showReference)
        ' Both events redraw, so the reference model is added to or left out of the scene.
        AddHandler _showReference.Checked, Sub() DrawScene()
        AddHandler _showReference.Unchecked, Sub() DrawScene()
        Dim hint As New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 0)}
        DockPanel.SetDock(hint, Dock.Bottom) : right.Children.Add(hint)
        Dim previewHost As New Grid With {.ClipToBounds = True, .Background = Brushes.Transparent}
        previewHost.SetResourceReference(Panel.BackgroundProperty, "ModelPreviewBackgroundBrush")
        _viewport.Camera = _camera : previewHost.Children.Add(_viewport) : previewHost.Children.Add(_overlay) : right.Children.Add(previewHost) : Grid.SetColumn(right, 1) : root.Children.Add(right)
        Content = root
        AddHandler _mode.SelectionChanged, Sub() DrawHandles()
        AddHandler previewHost.SizeChanged, Sub() DrawHandles()
        AddHandler previewHost.MouseDown,
            Sub(s, e)
                _start = e.GetPosition(_viewport) : _last = _start
                _viewDrag = e.ChangedButton = Input.MouseButton.Right : _dragAxis = -1
                _original = ReadDefinition()
                If _original Is Nothing Then _last = Nothing : Return
                If Not _viewDrag Then
                    If _mode.SelectedIndex = 0 Then
                        ' Squared pixel distance, so the nearest ring segment must lie within 12
                        ' px of the press.
                        Dim bestDistance As Double = 12 * 12
                        For axis = 0 To _rings.Count - 1
                            For segment = 1 To _rings(axis).Count - 1
                                Dim a = _rings(axis)(segment - 1), direction = _rings(axis)(segment) - a
                                If direction.LengthSquared < 0.001 Then Continue For
                                ' Projects the press onto the segment with t clamped to 0..1: for
                                ' a=(0,0), direction (10,0) and a press at (15,3), t=1 gives
                                ' p=(10,0) and a squared distance of 34.
                                Dim p = a + Clamp(Vector.Multiply(_start - a, direction) / direction.LengthSquared, 0, 1) * direction
                                Dim distance = (_start - p).LengthSquared
                                If distance < bestDistance Then bestDistance = distance : _dragAxis = axis
                            Next
                        Next
                    ElseIf _mode.SelectedIndex = 1 Then
                        For axis = 0 To _handles.Count - 1
                            ' Any handle within 16 px is taken, and a later axis wins over an
                            ' earlier one.
                            If _handles(axis).HasValue AndAlso (_handles(axis).Value - _start).Length < 16 Then _dragAxis = axis
                        Next
                    End If
                    If _dragAxis < 0 Then _last = Nothing : Return
                End If
                ' Capturing the mouse keeps move and up events coming while the pointer leaves the
                ' preview.
                previewHost.CaptureMouse() : e.Handled = True
            End Sub
        AddHandler previewHost.MouseMove,
            Sub(s, e)
                If Not _last.HasValue Then Return
                Dim p = e.GetPosition(_viewport)
                If _viewDrag Then
                    ' Orbit turns each pixel of movement into 0.01 of yaw or pitch; handles are
                    ' redrawn because their projections change.
                    ModelPreviewNavigation.Orbit(_yaw, _pitch, p.X - _last.Value.X, p.Y - _last.Value.Y, 0.01) : UpdateCamera() : DrawHandles()
                Else
                    DragDefinition(p)
                End If
                _last = p
            End Sub
        AddHandler previewHost.MouseUp,
            Sub()
                _last = Nothing : previewHost.ReleaseMouseCapture()
            End Sub
        ' Losing capture, for example to another window, ends the drag.
        AddHandler previewHost.LostMouseCapture, Sub() _last = Nothing
        AddHandler previewHost.MouseWheel,
            Sub(s, e)
                ' Zooms about the cursor and can move the camera target and distance.
                ModelPreviewNavigation.Zoom(_camera, _viewport, e.GetPosition(_viewport), e.Delta, _target, _distance) : UpdateCamera() : DrawHandles() : e.Handled = True
            End Sub
        ' SetDefinition fills the fields, then FitScene needs a valid definition to frame the view
        ' and ParametersChanged does the first draw.
        SetDefinition(definition) : _updating = False : FitScene() : ParametersChanged()
    End Sub

    ''' <summary>
    ''' Builds a definition from the stored center and the parsed fields, using the current culture.
    ''' It returns Nothing when any field is not a finite number or when the result is not valid.
    ''' </summary>
    Private Function ReadDefinition() As EllipsoidDefinition
        Dim d As New EllipsoidDefinition With {.X = _definitionCenter.X, .Y = _definitionCenter.Y, .Z = _definitionCenter.Z}
        For Each item In _inputs
            Dim value As Double
            If Not Double.TryParse(item.Value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse Not IsFinite(value) Then Return Nothing
            GetType(EllipsoidDefinition).GetProperty(item.Key).SetValue(d, value)
        Next
        Return If(d.IsValid, d, Nothing)
    End Function

    ''' <summary>
    ''' Writes a definition into the fields and stores its center. _updating stays set meanwhile, so
    ''' the TextChanged events do not redraw once per field.
    ''' </summary>
    Private Sub SetDefinition(d As EllipsoidDefinition)
        _updating = True : _definitionCenter = New Point3D(d.X, d.Y, d.Z)
        For Each item In _inputs
            Dim value = CDbl(GetType(EllipsoidDefinition).GetProperty(item.Key).GetValue(d))
            ' Values are written in the current culture, so ReadDefinition parses them back the
            ' same way.
            item.Value.Text = value.ToString(If({"X", "Y", "Z"}.Contains(item.Key), "R", "G10"), CultureInfo.CurrentCulture)
        Next
        _updating = False
    End Sub

    ''' <summary>
    ''' Enables Apply and shows the reference hint only when the fields form a valid definition; an
    ''' invalid state keeps the last drawn scene.
    ''' </summary>
    Private Sub ParametersChanged()
        If _updating Then Return
        Dim valid = ReadDefinition()
        _generate.IsEnabled = valid IsNot Nothing : _status.Text = If(valid Is Nothing, T("Invalid"), T("Reference"))
        If valid IsNot Nothing Then DrawScene()
    End Sub

    ''' <summary>
    ''' An invalid form does nothing, and an empty name only focuses the name box.
    ''' </summary>
    Private Sub Generate(sender As Object, e As RoutedEventArgs)
        Dim d = ReadDefinition() : If d Is Nothing Then Return
        If String.IsNullOrWhiteSpace(_name.Text) Then _name.Focus() : Return
        Try
            Dim index = EllipsoidOperations.Apply(_project, d, _name.Text.Trim(), _index, Nothing)
            ' The refresh callback receives the index that Apply returns; setting DialogResult
            ' closes a modal dialog.
            _refresh(index) : DialogResult = True
        Catch ex As Exception
            ' Any failure of Apply is shown in the status line and the dialog stays open.
            _status.Text = ex.Message
        End Try
    End Sub

    Private Sub UpdateCamera()
        ModelPreviewNavigation.UpdateCamera(_camera, _target, _yaw, _pitch, _distance, _light)
    End Sub

    ''' <summary>
    ''' Translates by _origin and divides by _scale: with origin (500,500,100) and scale 200, the
    ''' world point (600,500,100) becomes (0.5,0,0).
    ''' </summary>
    Private Function ToScene(p As Point3D) As Media3D.Point3D
        Return New Media3D.Point3D((p.X - _origin.X) / _scale, (p.Y - _origin.Y) / _scale, (p.Z - _origin.Z) / _scale)
    End Function

    Private Function DefinitionCenter(d As EllipsoidDefinition) As Media3D.Point3D
        Return ToScene(New Point3D(d.X, d.Y, d.Z))
    End Function

    ''' <summary>
    ''' Frames the reference and the ellipsoid: the origin becomes the center of their box and the
    ''' scale its largest side, so the scene fits in about one unit.
    ''' </summary>
    Private Sub FitScene()
        Dim d = ReadDefinition() : If d Is Nothing Then Return
        Dim points = _reference.SelectMany(Function(f) New Point3D() {f.Item1, f.Item2, f.Item3}).Concat(_referencePoints.Select(Function(p) p.Point)).Concat(_referenceLabels.Select(Function(label) label.Position)).Concat({New Point3D(d.X, d.Y, d.Z)}).ToArray()
        ' The box is padded by 1.4 times the largest radius around the center, so the whole
        ' ellipsoid is inside even when there is no reference.
        Dim pad = Math.Max(d.RadiusA, Math.Max(d.RadiusB, d.RadiusC)) * 1.4
        ' As an example, with points from X=0 to 1000 and a largest radius of 100 placed at X=500,
        ' the X range stays 0 to 1000.
        Dim min = Math.Min(points.Min(Function(p) p.X), d.X - pad), max = Math.Max(points.Max(Function(p) p.X), d.X + pad)
        Dim yMin = Math.Min(points.Min(Function(p) p.Y), d.Y - pad), yMax = Math.Max(points.Max(Function(p) p.Y), d.Y + pad)
        Dim zMin = Math.Min(points.Min(Function(p) p.Z), d.Z - pad), zMax = Math.Max(points.Max(Function(p) p.Z), d.Z + pad)
        _origin = New Point3D(min / 2 + max / 2, yMin / 2 + yMax / 2, zMin / 2 + zMax / 2)
        ' The scale has a floor of 0.001 so a single-point scene does not divide by zero; the
        ' target resets to the scene origin.
        _scale = Math.Max(0.001, Math.Max(max - min, Math.Max(yMax - yMin, zMax - zMin))) : _target = Nothing
        _distance = 2
        _referenceModel = Nothing 'se retraduce con el nuevo origen
        UpdateCamera()
    End Sub

    Private Function InitialDefinition() As EllipsoidDefinition
        ' The major radius is a quarter of the largest bounds side, at least 1, or 100 with no
        ' bounds; an 800 m side gives radii 200, 100 and 50.
        Dim r = If(_hasPlacementBounds, Math.Max(1, Math.Max(_placementMax.X - _placementMin.X, Math.Max(_placementMax.Y - _placementMin.Y, _placementMax.Z - _placementMin.Z)) / 4), 100)
        Return New EllipsoidDefinition With {.X = _automaticCenter.X, .Y = _automaticCenter.Y, .Z = _automaticCenter.Z, .RadiusA = r, .RadiusB = r / 2, .RadiusC = r / 4}
    End Function

    ''' <summary>
    ''' Rebuilds the scene: lights, the cached reference model when shown, and a translucent
    ''' ellipsoid mesh. Handles are redrawn last so they match the new scene.
    ''' </summary>
    Private Sub DrawScene()
        Dim d = ReadDefinition() : If d Is Nothing Then Return
        Dim scene As New Model3DGroup()
        scene.Children.Add(New AmbientLight(Media.Color.FromRgb(150, 150, 150))) : scene.Children.Add(_light)
        ' The reference mesh is built only after FitScene clears it; one mesh is made per
        ' premultiplied color and the group is frozen for reuse.
        If _referenceModel Is Nothing Then
            _referenceModel = New Model3DGroup()
            For Each group In _reference.GroupBy(Function(f) f.Item4)
                Dim mesh As New MeshGeometry3D
                For Each f In group
                    Dim start = mesh.Positions.Count : mesh.Positions.Add(ToScene(f.Item1)) : mesh.Positions.Add(ToScene(f.Item2)) : mesh.Positions.Add(ToScene(f.Item3))
                    For Each i In {start, start + 1, start + 2} : mesh.TriangleIndices.Add(i) : Next
                Next
                Dim c = System.Drawing.Color.FromArgb(group.Key)
                AddModel(_referenceModel, mesh, Media.Color.FromArgb(c.A, c.R, c.G, c.B))
            Next
            AddReferenceRasterImages(_referenceModel)
            AddReferencePoints(_referenceModel)
            _referenceModel.Freeze()
        End If
        If _showReference.IsChecked Then scene.Children.Add(_referenceModel)
        ' The ellipsoid is drawn with alpha 75 so the reference stays visible through it.
        Dim mesh3d = d.Mesh(0, 0), ellipsoidMesh = New MeshGeometry3D()
        For Each v In mesh3d.Item1 : ellipsoidMesh.Positions.Add(ToScene(v.Position)) : Next
        For Each tri In mesh3d.Item2 : ellipsoidMesh.TriangleIndices.Add(tri.V0) : ellipsoidMesh.TriangleIndices.Add(tri.V1) : ellipsoidMesh.TriangleIndices.Add(tri.V2) : Next
        AddModel(scene, ellipsoidMesh, Media.Color.FromArgb(75, 40, 160, 230))
        _viewport.Children.Clear() : _viewport.Children.Add(New ModelVisual3D With {.Content = scene}) : DrawHandles()
    End Sub

    Private Shared Sub AddModel(scene As Model3DGroup, mesh As MeshGeometry3D, c As Color)
        ' The same material is used on the back faces so triangles show from either side whatever
        ' their winding.
        Dim material As New DiffuseMaterial(New SolidColorBrush(c)) : scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
    End Sub

    ''' <summary>
    ''' Clears the overlay and the hit-test lists, then projects one ring and one handle per axis,
    ''' followed by the reference labels and compass axes.
    ''' </summary>
    Private Sub DrawHandles()
        _overlay.Children.Clear() : _rings.Clear() : _handles.Clear()
        Dim d = ReadDefinition() : If d Is Nothing Then Return
        Dim axes = d.Axes(), radii = {d.RadiusA, d.RadiusB, d.RadiusC}, colors = {Media.Colors.OrangeRed, Media.Colors.LimeGreen, Media.Colors.DodgerBlue}
        For axis = 0 To 2
            Dim ring As New List(Of Point), line As New Polyline With {.Stroke = New SolidColorBrush(colors(axis)), .StrokeThickness = If(_mode.SelectedIndex = 0, 2.5, 1.5)}
            For i = 0 To 96
                ' 97 samples at π/48 steps make a closed ring; ring k lies in the plane of the
                ' other two unit directions, so it circles axis k.
                Dim angle = i * Math.PI / 48, first = (axis + 1) Mod 3, second = (axis + 2) Mod 3, units(2) As Double
                units(first) = Math.Cos(angle) : units(second) = Math.Sin(angle)
                Dim point = ModelPreviewNavigation.Project(_camera, _viewport, ToScene(d.Position(units(0), units(1), units(2))))
                ' Points that do not project are dropped, so a ring can hold fewer than 97 points
                ' or none.
                If point.HasValue Then ring.Add(point.Value) : line.Points.Add(point.Value)
            Next
            _rings.Add(ring) : _overlay.Children.Add(line)
            ' The handle for axis k sits at unit coordinate 1 along k, on the surface at radius k.
            Dim handleUnits(2) As Double : handleUnits(axis) = 1
            Dim handle = ModelPreviewNavigation.Project(_camera, _viewport, ToScene(d.Position(handleUnits(0), handleUnits(1), handleUnits(2))))
            ' An entry is added even when the projection fails, so handle indices keep matching
            ' axis numbers.
            _handles.Add(handle)
            If handle.HasValue Then
                Dim center = ModelPreviewNavigation.Project(_camera, _viewport, DefinitionCenter(d))
                If center.HasValue Then _overlay.Children.Add(New Shapes.Line With {.X1 = center.Value.X, .Y1 = center.Value.Y, .X2 = handle.Value.X, .Y2 = handle.Value.Y, .Stroke = line.Stroke, .StrokeThickness = 1})
                If _mode.SelectedIndex = 1 Then
                    Dim ellipse = New Ellipse With {.Width = 14, .Height = 14, .Fill = line.Stroke, .Stroke = Brushes.White, .StrokeThickness = 1.5}
                    Canvas.SetLeft(ellipse, handle.Value.X - 7) : Canvas.SetTop(ellipse, handle.Value.Y - 7) : _overlay.Children.Add(ellipse)
                End If
                Dim label = New TextBlock With {.Text = {"A", "B", "C"}(axis) & " · " & radii(axis).ToString("G5", CultureInfo.CurrentCulture) & " m", .Padding = New Thickness(3)}
                label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush") : label.SetResourceReference(TextBlock.BackgroundProperty, "AppBackgroundBrush")
                Canvas.SetLeft(label, handle.Value.X + 9) : Canvas.SetTop(label, handle.Value.Y - 9) : _overlay.Children.Add(label)
            End If
        Next
        If _showReference.IsChecked Then DrawReferenceLabels()
        DrawReferenceAxes(d)
    End Sub

    ''' <summary>
    ''' Draws dashed world axes from the ellipsoid center, 1.25 times the largest radius long: N
    ''' along +Y, E along +X and Z along +Z.
    ''' </summary>
    Private Sub DrawReferenceAxes(d As EllipsoidDefinition)
        Dim c = ModelPreviewNavigation.Project(_camera, _viewport, DefinitionCenter(d))
        If Not c.HasValue Then Return
        Dim length = Math.Max(d.RadiusA, Math.Max(d.RadiusB, d.RadiusC)) * 1.25
        Dim ends = {New Point3D(d.X, d.Y + length, d.Z), New Point3D(d.X + length, d.Y, d.Z), New Point3D(d.X, d.Y, d.Z + length)}
        Dim colors = {Media.Colors.LimeGreen, Media.Colors.OrangeRed, Media.Colors.DodgerBlue}
        For i = 0 To 2
            Dim p = ModelPreviewNavigation.Project(_camera, _viewport, ToScene(ends(i)))
            If Not p.HasValue Then Continue For
            Dim color = New SolidColorBrush(colors(i))
            _overlay.Children.Add(New Shapes.Line With {.X1 = c.Value.X, .Y1 = c.Value.Y, .X2 = p.Value.X, .Y2 = p.Value.Y, .Stroke = color, .StrokeThickness = 2, .StrokeDashArray = New DoubleCollection({4.0, 3.0})})
            Dim text = New TextBlock With {.Text = {"N", "E", "Z"}(i), .Tag = "ReferenceAxis", .FontSize = 16, .FontWeight = FontWeights.Bold, .Padding = New Thickness(4, 1, 4, 1)}
            text.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush") : text.SetResourceReference(TextBlock.BackgroundProperty, "AppBackgroundBrush")
            Canvas.SetLeft(text, p.Value.X + 4) : Canvas.SetTop(text, p.Value.Y - 12) : _overlay.Children.Add(text)
        Next
    End Sub

    ''' <summary>
    ''' Changes the snapshot taken at mouse down: resizing scales one radius and rotating turns the
    ''' orientation about the picked axis, then the fields are rewritten.
    ''' </summary>
    Private Sub DragDefinition(mouse As Point)
        Dim d = _original.Clone(), center = DefinitionCenter(d)
        If _mode.SelectedIndex = 1 Then
            Dim projected = ModelPreviewNavigation.Project(_camera, _viewport, center)
            If Not projected.HasValue Then Return
            Dim startDistance = (_start - projected.Value).Length
            ' Presses within 2 px of the projected center are ignored because the ratio below
            ' would be unstable.
            If startDistance < 2 Then Return
            Dim radius = {"RadiusA", "RadiusB", "RadiusC"}(_dragAxis)
            ' Scales the radius by the ratio of pointer distances from the center, clamped to
            ' 0.001..1000: starting at 50 px and moving to 75 px multiplies it by 1.5.
            GetType(EllipsoidDefinition).GetProperty(radius).SetValue(d, CDbl(GetType(EllipsoidDefinition).GetProperty(radius).GetValue(d)) * Clamp((mouse - projected.Value).Length / startDistance, 0.001, 1000))
        Else
            Dim axes = d.Axes(), axis = New Vector3D(axes(_dragAxis).X, axes(_dragAxis).Y, axes(_dragAxis).Z)
            Dim startVector = PlaneVector(_start, center, axis), endVector = PlaneVector(mouse, center, axis)
            ' The signed angle between the two plane vectors is taken about the axis. When either
            ' ray misses the plane, the pointer shift is used instead: (dx − dy) × 0.01 radians.
            Dim angle = If(startVector.HasValue AndAlso endVector.HasValue, Math.Atan2(Vector3D.DotProduct(axis, Vector3D.CrossProduct(startVector.Value, endVector.Value)), Vector3D.DotProduct(startVector.Value, endVector.Value)), (mouse.X - _start.X - mouse.Y + _start.Y) * 0.01)
            ' The Quaternion constructor takes degrees, hence the conversion.
            Dim matrix As New Matrix3D() : matrix.Rotate(New Quaternion(axis, angle * 180 / Math.PI))
            Dim newAxis0 = matrix.Transform(New Vector3D(axes(0).X, axes(0).Y, axes(0).Z)), newAxis1 = matrix.Transform(New Vector3D(axes(1).X, axes(1).Y, axes(1).Z))
            ' Dip is measured downward from the rotated major axis and azimuth from +Y toward +X:
            ' an axis of (1,0,0) gives azimuth 90° and dip 0, and a Z of -0.5 gives dip 30°.
            Dim dip = -Math.Asin(Clamp(newAxis0.Z, -1, 1)), azimuth = Math.Atan2(newAxis0.X, newAxis0.Y)
            ' When the major axis is vertical its azimuth is undefined, so the previous azimuth is
            ' kept.
            If Math.Abs(Math.Cos(dip)) < 0.00000001 Then azimuth = d.Azimuth * Math.PI / 180
            ' ux and uy are the frame across the major axis; roll is the angle of the second axis
            ' within it.
            Dim ux = New Vector3D(Math.Cos(azimuth), -Math.Sin(azimuth), 0), uy = New Vector3D(-Math.Sin(azimuth) * Math.Sin(dip), -Math.Cos(azimuth) * Math.Sin(dip), -Math.Cos(dip))
            ' Adding 360 before Mod maps atan2 results to 0..360: -90° becomes 270°.
            d.Azimuth = (azimuth * 180 / Math.PI + 360) Mod 360 : d.Dip = dip * 180 / Math.PI : d.Roll = Math.Atan2(Vector3D.DotProduct(newAxis1, uy), Vector3D.DotProduct(newAxis1, ux)) * 180 / Math.PI
        End If
        ' An invalid result is dropped and the fields keep their last values.
        If d.IsValid Then SetDefinition(d) : ParametersChanged()
    End Sub

    ''' <summary>
    ''' Intersects the mouse ray with the plane through the center normal to the axis and returns
    ''' the unit vector from the center to the hit point, or Nothing when that is not possible.
    ''' </summary>
    Private Function PlaneVector(mouse As Point, center As Media3D.Point3D, normal As Vector3D) As Nullable(Of Vector3D)
        Dim origin As Media3D.Point3D, direction As Vector3D
        If Not ModelPreviewNavigation.TryRay(_camera, _viewport, mouse, origin, direction) Then Return Nothing
        Dim denominator = Vector3D.DotProduct(direction, normal)
        ' Rays nearly parallel to the plane (|cos| < 0.02) would hit it far away and give unstable
        ' angles.
        If Math.Abs(denominator) < 0.02 Then Return Nothing
        Dim distance = Vector3D.DotProduct(center - origin, normal) / denominator
        ' A hit at or behind the ray origin is rejected.
        If distance <= 0 Then Return Nothing
        Dim vector = origin + direction * distance - center
        If vector.Length < 0.00000001 Then Return Nothing
        vector.Normalize() : Return vector
    End Function

End Class
