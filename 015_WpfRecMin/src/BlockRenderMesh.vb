' Turns the blocks of one group into a single colored mesh positioned relative to a given origin.
' The mesh can show all blocks or only the exterior faces named by a visibility object. Build
' first picks the candidate indices, then filters them by group, display state and optional
' activity. It then adds quads for either oriented corners or axis-aligned boxes. Each vertex gets
' the block's color, adjusted for activity and alpha, so the color list stays aligned with the
' positions.
Imports HelixToolkit
Imports HelixToolkit.Geometry
Imports HelixToolkit.Maths
Imports HelixToolkit.SharpDX
Imports GarmeRen

''' <summary>
''' Builds the 3D mesh of a block group with per-vertex colors and transparency.
''' </summary>
Public NotInheritable Class BlockRenderMesh
    Public Const FullSeparatedBlockLimit As Integer = 500000

    Public Shared Function Build(manager As BlockManager, groupIndex As Integer,
                                   origin As System.Numerics.Vector3, shrink As Single,
                                   alpha As Single,
                                   visibility As BlockRenderVisibility,
                                   Optional unitActive As Boolean? = Nothing) As MeshGeometry3D

        Dim group = manager.Groups(groupIndex)
        ' Shrink from 0.7 up to below 1 leaves gaps between blocks, so faces hidden in the
        ' exterior set become visible. For groups under the limit, the visibility data is dropped
        ' and every block is drawn with all faces.
        If shrink >= 0.7F AndAlso shrink < 1.0F AndAlso group.Count < FullSeparatedBlockLimit Then
            visibility = Nothing
        End If
        Dim candidates As IEnumerable(Of Integer)
        If visibility Is Nothing Then
            ' Clamps the group's range to the manager's block list. StartIndex 10, Count 50 and 40
            ' blocks gives 30 candidates, indices 10 to 39.
            Dim first = Math.Max(0, group.StartIndex)
            Dim count = Math.Max(0, Math.Min(group.Count, manager.Blocks.Count - first))
            candidates = Enumerable.Range(first, count)
        Else
            candidates = visibility.ExteriorBlockIndices
        End If

        Dim builder As New MeshBuilder
        Dim colors As New Color4Collection
        For Each index In candidates
            Dim block = manager.Blocks(index)
            ' Exterior indices may include blocks of other groups, so each candidate is checked
            ' for group and display.
            If block.GroupIndex = groupIndex AndAlso group.IsBlockDisplayed(block) Then
                ' With no unitActive value every block is kept; otherwise only blocks whose Active
                ' flag equals it.
                If Not unitActive.HasValue OrElse block.Active = unitActive.Value Then
                    ' Subtracts the origin before converting to Single, so large world coordinates
                    ' keep their precision.
                    Dim center As New System.Numerics.Vector3(
                        CSng(block.Center.X - origin.X),
                        CSng(block.Center.Y - origin.Y),
                        CSng(block.Center.Z - origin.Z))
                    Dim width = block.SizeX * shrink
                    Dim height = block.SizeY * shrink
                    Dim depth = block.SizeZ * shrink
                    ' Remembers where this block's vertices start, so only they receive its color
                    ' below.
                    Dim verticesBefore = builder.Positions.Count
                    ' Oriented blocks always get all six faces from their eight corners; the face
                    ' mask is not applied.
                    If BlockSolid.IsOriented(block) Then
                        Dim corners = BlockSolid.Corners(block, shrink).Select(Function(p) New System.Numerics.Vector3(CSng(p.X - origin.X), CSng(p.Y - origin.Y), CSng(p.Z - origin.Z))).ToArray()
                        Dim faces As Integer()() = {New Integer() {0, 4, 6, 2}, New Integer() {1, 3, 7, 5},
                                                      New Integer() {0, 1, 5, 4}, New Integer() {2, 6, 7, 3},
                                                      New Integer() {0, 2, 3, 1}, New Integer() {4, 5, 7, 6}}
                        For Each face In faces
                            builder.AddQuad(corners(face(0)), corners(face(1)), corners(face(2)), corners(face(3)))
                        Next
                    Else
                        ' The separated-faces flag passed to FacesAt is true only when shrink is
                        ' strictly between 0.7 and 1.
                        Dim faces = If(visibility Is Nothing, BlockFaces.All, visibility.FacesAt(index, shrink < 1.0F AndAlso shrink > 0.7F))
                        ' For a center X of 5, SizeX of 10 and shrink of 0.9, the width is 9, so
                        ' x0 is 0.5 and x1 is 9.5.
                        Dim x0 = center.X - width / 2
                        Dim x1 = center.X + width / 2
                        Dim y0 = center.Y - height / 2
                        Dim y1 = center.Y + height / 2
                        Dim z0 = center.Z - depth / 2
                        Dim z1 = center.Z + depth / 2
                        If (faces And BlockFaces.NegativeX) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x0, y0, z0), New System.Numerics.Vector3(x0, y0, z1), New System.Numerics.Vector3(x0, y1, z1), New System.Numerics.Vector3(x0, y1, z0))
                        If (faces And BlockFaces.PositiveX) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x1, y0, z0), New System.Numerics.Vector3(x1, y1, z0), New System.Numerics.Vector3(x1, y1, z1), New System.Numerics.Vector3(x1, y0, z1))
                        If (faces And BlockFaces.NegativeY) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x0, y0, z0), New System.Numerics.Vector3(x1, y0, z0), New System.Numerics.Vector3(x1, y0, z1), New System.Numerics.Vector3(x0, y0, z1))
                        If (faces And BlockFaces.PositiveY) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x0, y1, z0), New System.Numerics.Vector3(x0, y1, z1), New System.Numerics.Vector3(x1, y1, z1), New System.Numerics.Vector3(x1, y1, z0))
                        If (faces And BlockFaces.NegativeZ) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x0, y0, z0), New System.Numerics.Vector3(x0, y1, z0), New System.Numerics.Vector3(x1, y1, z0), New System.Numerics.Vector3(x1, y0, z0))
                        If (faces And BlockFaces.PositiveZ) <> 0 Then builder.AddQuad(New System.Numerics.Vector3(x0, y0, z1), New System.Numerics.Vector3(x1, y0, z1), New System.Numerics.Vector3(x1, y1, z1), New System.Numerics.Vector3(x0, y1, z1))
                    End If
                    Dim color = System.Drawing.Color.FromArgb(UnitActivityAppearance.Apply(block.ColorArgb, block.Active))
                    ' Alpha scales the stored opacity. An opaque color with alpha 0.5 gives 0.5.
                    Dim vertexColor As New Color4(color.R / 255F, color.G / 255F, color.B / 255F, (color.A / 255F) * alpha)
                    ' Adds one color per new vertex, so Colors matches Positions one to one.
                    For vertex = verticesBefore To builder.Positions.Count - 1
                        colors.Add(vertexColor)
                    Next
                End If
            End If
        Next

        Build = HelixToolkit.SharpDX.Converter.ToMeshGeometry3D(builder)
        Build.Colors = colors
    End Function
End Class
