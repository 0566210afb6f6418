' Turns the distinct endpoints of an active line group into named vertices, which can then be
' written to a delimited text file or added to the project as numbered notes. Capture builds the
' vertex list that Save and AddNumbers take as input. Each of the three checks that coordinates
' are finite before using them. Save writes to a temporary file in the target folder and only then
' moves it into place. AddNumbers undoes the groups, notes and draw items it added if any step
' throws.
Imports System.Globalization
Imports GarmeRen
Imports System.Text
Public NotInheritable Class LineVertexExportOperations
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        ' A group qualifies only if the project is live, the index is in range, and the group is
        ' not deleted, is active and holds at least one item.
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso index >= 0 AndAlso index < project.Lineas.Groups.Count AndAlso Not project.Lineas.Groups(index).Deleted AndAlso project.Lineas.Groups(index).Active AndAlso project.Lineas.Groups(index).Count > 0
    End Function

    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As Vertex()
        If Not Available(project, index) Then Throw New ArgumentException("Empty")
        Dim vertices As New List(Of Vertex)()
        ' Keys are exact coordinate triples, so an endpoint shared by adjacent segments gives one
        ' vertex, while points that differ by any rounding stay separate.
        Dim keys As New HashSet(Of (Double, Double, Double))()
        For Each segment In LineToolbarOperations.SourceSegments(project, index)
            For Each point In {segment.StartPoint, segment.EndPoint}
                Validate(point)
                ' Names are 1-based in first-seen order: segments A→B and B→C give vertices 1=A,
                ' 2=B, 3=C.
                If keys.Add((point.X, point.Y, point.Z)) Then vertices.Add(New Vertex With {.Name = (vertices.Count + 1).ToString(CultureInfo.InvariantCulture), .Position = point})
            Next
        Next
        ' This still applies when the segment source yields nothing, even though Available saw
        ' items in the group.
        If vertices.Count = 0 Then Throw New ArgumentException("Empty")
        Return vertices.ToArray
    End Function

    Private Shared Sub Validate(point As Point3D)
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then Throw New ArgumentException("InvalidGeometry")
    End Sub

    Public Shared Sub Save(vertices As IReadOnlyList(Of Vertex), path As String, headers As String(), Optional cancellation As Threading.CancellationToken = Nothing)
        Dim extension = IO.Path.GetExtension(path).ToLowerInvariant()
        If extension <> ".csv" AndAlso extension <> ".txt" Then Throw New ArgumentException("InvalidFormat")
        If vertices.Count = 0 Then Throw New ArgumentException("Empty")
        If headers.Length <> 4 Then Throw New ArgumentException("headers")
        ' The extension check is case-insensitive, so ".CSV" also gets the semicolon separator.
        Dim separator = If(extension = ".csv", ";", vbTab)
        ' The temporary file sits in the same folder as the target, so a failed write never
        ' touches the existing target.
        Dim temporaryPath = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)), "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' Passing True to UTF8Encoding writes a byte-order mark at the start of the file.
            Using stream As New IO.StreamWriter(temporaryPath, False, New UTF8Encoding(True))
                stream.WriteLine(String.Join(separator, headers.Select(Function(value) Quote(value))))
                For Each vertex In vertices
                    cancellation.ThrowIfCancellationRequested()
                    Validate(vertex.Position)
                    ' Columns run name, Y, X, Z, with Y first to match the four headers. Only the
                    ' name is quoted. G17 with the invariant culture keeps every digit of the
                    ' double and uses a dot as the decimal mark.
                    stream.WriteLine(String.Join(separator, Quote(vertex.Name), vertex.Position.Y.ToString("G17", CultureInfo.InvariantCulture), vertex.Position.X.ToString("G17", CultureInfo.InvariantCulture), vertex.Position.Z.ToString("G17", CultureInfo.InvariantCulture)))
                Next
            End Using
            cancellation.ThrowIfCancellationRequested()
            ' The move happens only after every line is written and no cancellation was requested.
            FileMove(temporaryPath, path, True)
        Finally
            ' This runs whether the save succeeded or threw, so no leftover temporary file stays
            ' behind.
            If IO.File.Exists(temporaryPath) Then IO.File.Delete(temporaryPath)
        End Try
    End Sub

    Private Shared Function Quote(value As String) As String
        ' Embedded quotes are doubled, so a"b becomes "a""b".
        Return """" & value.Replace("""", """""") & """"
    End Function

    Public Shared Function AddNumbers(project As ProyectoGeom, vertices As IReadOnlyList(Of Vertex), name As String, style As NoteEntity, description As String) As Integer
        If project.IsDisposed OrElse vertices.Count = 0 Then Throw New ArgumentException("Empty")
        For Each vertex In vertices : Validate(vertex.Position) : Next
        Dim manager = project.Notas
        Dim sourceGroups = manager.Groups.Count
        Dim sourceNotes = manager.Notes.Count
        Dim sourceItems = project.DrawItemCount
        Dim group As Integer
        Try
            Dim existingNames = manager.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim groupName = name : Dim suffix = 2
            ' Matching ignores case, so if "Pts" and "PTS (2)" already exist, the new group is
            ' named "Pts (3)".
            Do While existingNames.Contains(groupName) : groupName = name & " (" & suffix & ")" : suffix += 1 : Loop
            group = manager.AddGroup(groupName)
            manager.Groups(group).ColorArgb = style.ColorArgb
            manager.Notes.EnsureCapacity(manager.Notes.Count + vertices.Count)
            For Each vertex In vertices
                ' Each note takes the style's settings, with the vertex name as its text, the
                ' vertex position and no outline.
                Dim item = style : item.Text = vertex.Name : item.Position = vertex.Position : item.Outline = NoteOutline.None : manager.AddNoteToGroup(group, item)
            Next
            project.EnsureDrawItem(TipoEntidad.Nota, group)
        Catch
            ' Trims everything beyond the counts recorded before the Try, which removes partial
            ' additions, and then rethrows.
            manager.Groups.RemoveRange(sourceGroups, manager.Groups.Count - sourceGroups) : manager.Notes.RemoveRange(sourceNotes, manager.Notes.Count - sourceNotes) : project.RemoveDrawItemsFrom(sourceItems) : Throw
        End Try
        ' Bounds, the undo command, the selection and the change notice run only once every
        ' addition has succeeded.
        project.RecalcularLimites3D() : project.RegistrarComandoEjecutado(New AddEntitiesCommand(project, New IEntityGroup() {manager.Groups(group)}, description)) : project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Nota, .GroupIndex = group}}) : project.NotifyProyectoModificado()
        Return group
    End Function

    Public Class Vertex
        Public Property Name As String
        Public Property Position As Point3D
    End Class
End Class
