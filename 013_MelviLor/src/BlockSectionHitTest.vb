' There are two ways to pick. In screen space, Find2D and FindNearest both go through
' FindProjected, which measures from the mouse to each block's projected bounding rectangle and
' keeps the closest one within the tolerance, using depth to break ties. With a ray, FindRay clips
' the ray against each block's box with Slab and keeps the nearest hit whose entry face is shown.
' Both use the same group and block filters, and both get their indices from Candidates.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports GarmeRen

''' <summary>Picking of the blocks as the drawing shows them: the group's visibility, opacity, draw size and render visibility decide which blocks can be picked.</summary>
Public NotInheritable Class BlockSectionHitTest

    ''' <summary>Nearest block under the mouse by the screen bounding box of its drawn volume; the depth is the coordinate along the slice axis, in the viewing sense.</summary>
    Public Shared Function Find2D(project As ProyectoGeom, mouse As PointF, projection As Func(Of Point3D, PointF), axis As BlockSliceAxis, fromPositive As Boolean, Optional tolerance As Double = 20) As BlockEntity?
        ' A smaller depth means nearer the viewer. For axis Z viewed from positive, blocks at z=5
        ' and z=2 get depths -5 and -2, so the block at z=5 wins a tie.
        Dim depth As Func(Of Point3D, Double) = Function(p As Point3D) If(fromPositive, -1, 1) * If(axis = BlockSliceAxis.X, p.X, If(axis = BlockSliceAxis.Y, p.Y, p.Z))
        Return FindProjected(project, mouse, projection, depth, tolerance, axis, fromPositive)
    End Function

    ''' <summary>Nearest block under the mouse by the screen bounding box of its drawn volume; the caller gives the depth.</summary>
    Public Shared Function FindNearest(project As ProyectoGeom, mouse As PointF, projection As Func(Of Point3D, PointF), depth As Func(Of Point3D, Double), Optional tolerance As Double = 20) As BlockEntity?
        ' With no axis, every corner is projected and Candidates uses the exterior list, so
        ' fromPositive changes nothing here.
        Return FindProjected(project, mouse, projection, depth, tolerance, Nothing, True)
    End Function

    Private Shared Function FindProjected(project As ProyectoGeom, mouse As PointF, projection As Func(Of Point3D, PointF), depth As Func(Of Point3D, Double), tolerance As Double, axis As BlockSliceAxis?, fromPositive As Boolean) As BlockEntity?
        If project Is Nothing OrElse project.IsDisposed Then Return Nothing
        Dim best As BlockEntity? = Nothing
        ' The best distance starts as the squared tolerance, so only rectangles within tolerance
        ' pixels can win. The default 20 gives 400.
        Dim bestDistance2 As Double = tolerance * tolerance
        Dim bestDepth As Double = Double.PositiveInfinity
        For groupIndex As Integer = 0 To project.Bloques.Groups.Count - 1
            Dim grupo As BlockGroup = project.Bloques.Groups(groupIndex)
            If grupo.Deleted OrElse Not grupo.Visible OrElse grupo.Opacity <= 0 OrElse grupo.Count <= 0 Then Continue For
            ' The draw size is clamped to 1..100 percent, giving a scale from 0.01 to 1. A value
            ' of 150 draws at full size and 0 draws at 0.01.
            Dim scale As Single = CSng(Clamp(grupo.DrawSizePercent, 1.0, 100.0) / 100.0)
            Dim visibility As BlockRenderVisibility = project.GetBlockRenderVisibility(groupIndex)
            For Each blockIndex As Integer In Candidates(project, groupIndex, visibility, axis, fromPositive)
                Dim bloque As BlockEntity = project.Bloques.Blocks(blockIndex)
                ' Candidate lists can hold blocks of other groups, so those are skipped. Inactive
                ' blocks, blocks hidden by the group, and blocks whose colour has a zero alpha
                ' byte are skipped too.
                If bloque.GroupIndex <> groupIndex OrElse Not bloque.Active OrElse Not grupo.IsBlockDisplayed(bloque) OrElse (bloque.ColorArgb And &HFF000000) = 0 Then Continue For
                Dim left As Single = Single.PositiveInfinity
                Dim right As Single = Single.NegativeInfinity
                Dim top As Single = Single.PositiveInfinity
                Dim bottom As Single = Single.NegativeInfinity
                ' With a slice axis and a block that is not oriented, only corners 0 and 7 are
                ' projected. In every other case all eight corners are projected.
                Dim cornerCount As Integer = If(axis IsNot Nothing AndAlso Not BlockSolid.IsOriented(bloque), 2, 8)
                For corner As Integer = 0 To cornerCount - 1
                    Dim punto As PointF = projection(BlockSolid.Corner(bloque, If(cornerCount = 2, corner * 7, corner), scale))
                    ' Corners that project to non-finite coordinates are ignored. If none is
                    ' finite, left stays infinite and the block is skipped.
                    If IsFinite(punto.X) AndAlso IsFinite(punto.Y) Then
                        left = Math.Min(left, punto.X) : right = Math.Max(right, punto.X)
                        top = Math.Min(top, punto.Y) : bottom = Math.Max(bottom, punto.Y)
                    End If
                Next
                If IsFinite(left) Then
                    ' The gap is zero on any side where the mouse lies inside the rectangle. For
                    ' left 100, right 140 and mouse X 150, dx is 10. With the mouse inside
                    ' vertically, distance2 is 100, which is under 400.
                    Dim dx As Single = Math.Max(0, Math.Max(left - mouse.X, mouse.X - right))
                    Dim dy As Single = Math.Max(0, Math.Max(top - mouse.Y, mouse.Y - bottom))
                    Dim distance2 As Double = CDbl(dx) * dx + CDbl(dy) * dy
                    ' An equal distance is not skipped, so a tie can still win on depth. Depth is
                    ' only evaluated for blocks that get this far.
                    If distance2 > bestDistance2 Then Continue For
                    Dim depthActual As Double = depth(bloque.Center)
                    ' When two rectangles both contain the mouse, both give distance2 0, and the
                    ' smaller depth wins.
                    If distance2 < bestDistance2 OrElse (distance2 = bestDistance2 AndAlso depthActual < bestDepth) Then
                        best = bloque : bestDistance2 = distance2 : bestDepth = depthActual
                    End If
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>Nearest visible block that a ray hits; the ray is tested in the block's local frame and only the block's shown faces count.</summary>
    Public Shared Function FindRay(project As ProyectoGeom, origin As Point3D, direction As Point3D) As BlockEntity?
        If project Is Nothing OrElse project.IsDisposed Then Return Nothing
        Dim best As BlockEntity? = Nothing
        Dim bestDistance As Double = Double.PositiveInfinity
        For groupIndex As Integer = 0 To project.Bloques.Groups.Count - 1
            Dim grupo As BlockGroup = project.Bloques.Groups(groupIndex)
            If grupo.Deleted OrElse Not grupo.Visible OrElse grupo.Opacity <= 0 OrElse grupo.Count <= 0 Then Continue For
            Dim scale As Single = CSng(Clamp(grupo.DrawSizePercent, 1.0, 100.0) / 100.0)
            Dim visibility As BlockRenderVisibility = project.GetBlockRenderVisibility(groupIndex)
            For Each blockIndex As Integer In Candidates(project, groupIndex, visibility, Nothing, True)
                Dim bloque As BlockEntity = project.Bloques.Blocks(blockIndex)
                If bloque.GroupIndex <> groupIndex OrElse Not bloque.Active OrElse Not grupo.IsBlockDisplayed(bloque) OrElse (bloque.ColorArgb And &HFF000000) = 0 Then Continue For
                ' Without render visibility every face counts. Otherwise FacesAt is asked for the
                ' shown faces, with a flag that is true only for a scale strictly between 0.7 and
                ' 1.
                Dim faces As BlockFaces = If(visibility Is Nothing, BlockFaces.All, visibility.FacesAt(blockIndex, scale < 1 AndAlso scale > 0.7))
                ' In the local frame the box is axis-aligned and centred at zero, so each Slab
                ' call gets center 0 and the scaled half-size.
                Dim localOrigin As Point3D = BlockSolid.LocalPoint(bloque, origin)
                Dim localDirection As Point3D = BlockSolid.LocalVector(bloque, direction)
                Dim candidate As Double = 0
                ' The interval starts at [0, best distance]. Hits behind the origin cannot set the
                ' entry, and a box that lies entirely beyond the current best leaves the interval
                ' empty. A ray that starts inside a box touches no face, so that box is never
                ' picked.
                Dim hitDistance As Double = bestDistance
                Dim touchedFaces As BlockFaces = BlockFaces.None
                ' AndAlso stops at the first axis that misses. A block wins only if its entry face
                ' is shown and it is strictly nearer than the best so far.
                If Slab(localOrigin.X, localDirection.X, 0, bloque.SizeX * scale / 2, BlockFaces.NegativeX, BlockFaces.PositiveX, candidate, hitDistance, touchedFaces) AndAlso
                   Slab(localOrigin.Y, localDirection.Y, 0, bloque.SizeY * scale / 2, BlockFaces.NegativeY, BlockFaces.PositiveY, candidate, hitDistance, touchedFaces) AndAlso
                   Slab(localOrigin.Z, localDirection.Z, 0, bloque.SizeZ * scale / 2, BlockFaces.NegativeZ, BlockFaces.PositiveZ, candidate, hitDistance, touchedFaces) AndAlso
                   (faces And touchedFaces) <> 0 AndAlso Not (candidate >= bestDistance) Then
                    best = bloque : bestDistance = candidate
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>
    ''' Clips the [entry, leave] interval to one axis and records the face through which the ray
    ''' enters. For origin -5, direction 1 and half 2, the hits are at 3 and 7. An entry of 0
    ''' becomes 3 with NegativeX, and leave drops to 7 at most. An entry within 1e-9 adds its face
    ''' to the faces already recorded, which covers edge and corner hits.
    ''' </summary>
    Private Shared Function Slab(origin As Double, direction As Double, center As Double, half As Double, negative As BlockFaces, positive As BlockFaces, ByRef entry As Double, ByRef leave As Double, ByRef faces As BlockFaces) As Boolean
        If Not IsFinite(origin) OrElse Not IsFinite(direction) OrElse Not IsFinite(center) OrElse Not IsFinite(half) OrElse half <= 0 Then Return False
        ' A ray parallel to the slab leaves the interval and faces unchanged, and hits only if its
        ' origin lies within the slab.
        If Math.Abs(direction) < 0.000000000000001 Then Return origin >= center - half AndAlso origin <= center + half
        Dim first As Double = (center - half - origin) / direction
        Dim second As Double = (center + half - origin) / direction
        Dim near As Double = Math.Min(first, second)
        Dim far As Double = Math.Max(first, second)
        Dim hit As BlockFaces = If(direction > 0, negative, positive)
        If near > entry + 0.000000001 Then
            entry = near
            faces = hit
        ElseIf Math.Abs(near - entry) <= 0.000000001 Then
            faces = faces Or hit
        End If
        leave = Math.Min(leave, far)
        ' The result is false once the interval becomes empty, which rejects the block.
        Return leave >= entry
    End Function

    ''' <summary>
    ''' With render visibility, the precomputed projection for the axis and side is used when an
    ''' axis is given and no block is inactive. Otherwise the exterior indices are used. Without
    ''' render visibility, the group's own index range is walked.
    ''' </summary>
    Private Shared Iterator Function Candidates(project As ProyectoGeom, groupIndex As Integer, visibility As BlockRenderVisibility, axis As BlockSliceAxis?, fromPositive As Boolean) As IEnumerable(Of Integer)
        If visibility IsNot Nothing Then
            For Each blockIndex As Integer In If(axis IsNot Nothing AndAlso Not visibility.HasInactiveBlocks, visibility.GetProjection(axis.GetValueOrDefault(), fromPositive), visibility.ExteriorBlockIndices)
                Yield blockIndex
            Next
            Return
        End If
        Dim group As BlockGroup = project.Bloques.Groups(groupIndex)
        Dim start As Integer = Math.Max(0, group.StartIndex)
        ' The sum is done in Long so it cannot overflow, and it is clamped to the block count.
        ' Start 10 with count 5 over 12 blocks yields 10 and 11.
        Dim finish As Integer = CInt(Math.Min(project.Bloques.Blocks.Count, start + CLng(group.Count)))
        For blockIndex As Integer = start To finish - 1
            Yield blockIndex
        Next
    End Function

End Class
