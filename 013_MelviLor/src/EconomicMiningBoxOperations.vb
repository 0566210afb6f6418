' Turns an economic mining box result into rendered triangle groups. Boxes are bucketed by level
' height, and each level gets its own uniquely named, distinctly coloured group. Every box is
' emitted into the project's triangle manager as a closed solid of eight vertices and twelve
' triangles. Levels are processed lowest first, and each level's colour comes from its position in
' that order.
Imports System.Drawing
Imports GalvaRo.Blocks
Imports RMFreeCore.Localization
Imports GarmeRen

Public NotInheritable Class EconomicMiningBoxOperations
	''' <summary>
	''' Spaces hues by repeated golden-angle steps so consecutive levels contrast, then maps the hue
	''' to RGB through six 60-degree sectors. Example: index 0 gives hue 0, sector 0 and fraction 0,
	''' so t and low are both 0.315 and the colour is about (230, 80, 80).
	''' </summary>
	Public Shared Function LevelColor(index As Integer) As Integer
		Dim hue As Double = (index * 137.507764 Mod 360) / 60
		Dim region As Integer = CInt(Math.Floor(hue))
		Dim fraction As Double = hue - region
		Dim saturation As Double = 0.9
		Dim low As Double = saturation * 0.35
		Dim q As Double = saturation * (1.0 - fraction * 0.65)
		Dim t As Double = saturation * (1.0 - (1.0 - fraction) * 0.65)
		' Each row is one sector. Within it, one channel ramps between low and saturation with
		' fraction, falling via q or rising via t, so every channel stays at 0.315 or above.
		Dim palette As Double()() = {
               New Double() {saturation, t, low},
               New Double() {q, saturation, low},
               New Double() {low, saturation, t},
               New Double() {low, q, saturation},
               New Double() {t, low, saturation},
               New Double() {saturation, low, q}
           }
		Dim components() As Double = palette(region)
		Return Color.FromArgb(CInt(components(0) * 255), CInt(components(1) * 255), CInt(components(2) * 255)).ToArgb()
	End Function

	Public Shared Function Append(project As ProyectoGeom, source As BlockGroup, result As EconomicMiningBoxResult) As List(Of IEntityGroup)
		Dim created As New List(Of IEntityGroup)()
		Dim manager As TriangleManager = project.Triangulos
		' Names are compared case-insensitively. The set also records names created during this
		' call, so clashes get the suffixes " (2)", " (3)" and so on.
		Dim usedNames As HashSet(Of String) = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
		Dim faces As Integer()()
		' Vertex offsets into the eight corners built below, where 0-3 are the bottom ring at
		' Minimum.Z and 4-7 the top ring at Maximum.Z. Bottom and top are wound oppositely. When
		' Maximum exceeds Minimum on every axis, every triangle therefore faces outward, which
		' matters because back faces are hidden.
		faces = {
               New Integer() {0, 2, 1},
               New Integer() {0, 3, 2},
               New Integer() {4, 5, 6},
               New Integer() {4, 6, 7},
               New Integer() {0, 1, 5},
               New Integer() {0, 5, 4},
               New Integer() {1, 2, 6},
               New Integer() {1, 6, 5},
               New Integer() {2, 3, 7},
               New Integer() {2, 7, 6},
               New Integer() {3, 0, 4},
               New Integer() {3, 4, 7}
           }
		' Boxes without an initial level fall back to their bottom Z. Groups are created in
		' ascending level order, which also fixes their colour sequence.
		For Each level In result.Boxes.GroupBy(Function(box) If(box.InitialLevelZ, box.Minimum.Z)).OrderBy(Function(g) g.Key)
			Dim name As String = LocalizationService.T("EconomicBlocks", "MiningLevelNode", level.Key, source.Name)
			Dim uniqueName As String = name
			Dim index As Integer = 2
			While Not usedNames.Add(uniqueName)
				uniqueName = name & " (" & index & ")"
				index += 1
			End While
			Dim groupIndex As Integer = manager.AddGroup(uniqueName)
			Dim group As TriangleGroup = manager.Groups(groupIndex)
			group.ColorArgb = LevelColor(created.Count)
			group.Suavizado = False
			group.SmoothingMode = TriangleSmoothingMode.None
			group.EdgeSameAsFill = False
			group.EdgeColorArgb = Color.DarkSlateGray.ToArgb()
			group.ShowBackFaces = False
			For Each box In level
				Dim b = box.Minimum
				Dim t = box.Maximum
				' Vertices go into a list shared by all groups. Face indices must therefore be
				' shifted by the count taken before this box's corners are added.
				Dim first As Integer = manager.Vertices.Count
				Dim vertices As Point3D() = {
                       New Point3D(b.X, b.Y, b.Z), New Point3D(t.X, b.Y, b.Z), New Point3D(t.X, t.Y, b.Z), New Point3D(b.X, t.Y, b.Z),
                       New Point3D(b.X, b.Y, t.Z), New Point3D(t.X, b.Y, t.Z), New Point3D(t.X, t.Y, t.Z), New Point3D(b.X, t.Y, t.Z)
                   }
				For Each pt In vertices
					manager.AddVertex(pt, 0, 0.0F)
				Next
				For Each face In faces
					manager.AddTriangleToGroup(groupIndex, first + face(0), first + face(1), first + face(2), group.ColorArgb, -1L, Nothing, 0)
				Next
			Next
			' Shading and draw registration run once per group, after all of its triangles exist.
			project.UpdateTriangleSunShading(groupIndex)
			project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
			created.Add(group)
		Next
		Return created
	End Function
End Class
