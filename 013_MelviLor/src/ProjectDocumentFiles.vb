' Decides whether a project may be closed and writes its line, point, surface and triangle
' geometry to a .tot scene file. CanClose involves the caller through its delegates only when
' there are unsaved changes and HasDocumentContent finds something worth keeping. WriteScene
' produces its output through WriteAtomically: records go into a hidden temporary file beside the
' destination, which is moved over the destination only at the end. SceneLosesData lets callers
' warn beforehand about group kinds and point attributes that the scene records never carry. Small
' private formatters render booleans, strings, colours and coordinates for the records.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports RMFreeCore
Imports GarmeRen

Public NotInheritable Class ProjectDocumentFiles
    Public Shared Function CanClose(project As ProyectoGeom,
                                    ask As Func(Of DocumentCloseDecision),
                                    save As Func(Of Boolean)) As Boolean
        ' A missing or disposed project, or one with nothing unsaved, closes without asking.
        If project Is Nothing OrElse project.IsDisposed OrElse Not project.HasUnsavedChanges Then Return True
        ' Unsaved changes in a project with no live groups and no orphaned items are not worth a
        ' prompt.
        If Not HasDocumentContent(project) Then Return True

        Select Case ask()
            Case DocumentCloseDecision.Discard
                Return True
            Case DocumentCloseDecision.Cancel
                Return False
            Case Else
                ' Any other decision means save first; because of AndAlso, HasUnsavedChanges is
                ' read only after save returns True, and closing goes ahead only if that flag has
                ' cleared.
                Return save() AndAlso Not project.HasUnsavedChanges
        End Select
    End Function

    Private Shared Function HasDocumentContent(project As ProyectoGeom) As Boolean
        ' The whole check runs under the project's geometry lock so the collections cannot change
        ' between the group test and the orphan scans.
        SyncLock project.SyncGeom
            If project.GetAllGroupCollections().Values.Any(
                Function(collection) collection.Groups.Any(Function(group) Not group.Deleted)) Then Return True

            ' An item is orphaned when its GroupIndex falls outside 0 to count - 1; with 3 groups,
            ' indices -1 and 3 both count, which means content exists even when every group is
            ' deleted.
            Dim hasOrphans As Func(Of IEnumerable(Of Integer), Integer, Boolean) =
                Function(indices, count) indices.Any(Function(index) index < 0 OrElse Not index < count)

            Return hasOrphans(project.Lineas.Segments.Select(Function(item) item.GroupIndex), project.Lineas.Groups.Count) OrElse
                   hasOrphans(project.Superficies.Segments.Select(Function(item) item.GroupIndex), project.Superficies.Groups.Count) OrElse
                   hasOrphans(project.Puntos.Points.Select(Function(item) item.GroupIndex), project.Puntos.Groups.Count) OrElse
                   hasOrphans(project.Notas.Notes.Select(Function(item) item.GroupIndex), project.Notas.Groups.Count) OrElse
                   hasOrphans(project.Triangulos.Triangles.Select(Function(item) item.GroupIndex), project.Triangulos.Groups.Count) OrElse
                   hasOrphans(project.Bloques.Blocks.Select(Function(item) item.GroupIndex), project.Bloques.Groups.Count) OrElse
                   hasOrphans(project.Sondeos.Sondeos.Select(Function(item) item.GroupIndex), project.Sondeos.Groups.Count) OrElse
                   hasOrphans(project.Rasters.Images.Select(Function(item) item.GroupIndex), project.Rasters.Groups.Count)
        End SyncLock
    End Function

    Public Shared Sub WriteAtomically(path As String,
                                      write As Action(Of String),
                                      Optional cancellation As CancellationToken = Nothing)
        Dim destination = System.IO.Path.GetFullPath(path)
        ' The temporary name is the destination's file name with a leading dot, a dashless GUID
        ' and .tmp, in the same folder, so concurrent writes never share a temporary file.
        Dim temporary = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(destination),
                                        "." & System.IO.Path.GetFileName(destination) & "." &
                                        Guid.NewGuid().ToString("N") & ".tmp")
        Try
            cancellation.ThrowIfCancellationRequested()
            write(temporary)
            cancellation.ThrowIfCancellationRequested()
            ' The destination is replaced only after write returns and no cancellation has been
            ' requested; until then an existing file at that path is left as it was.
            FileMove(temporary, destination, True)
        Finally
            ' When write throws or cancellation interrupts before the move, a leftover temporary
            ' file is removed here.
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    Public Shared Function SceneLosesData(project As ProyectoGeom) As Boolean
        ' These group kinds, and point groups that carry data, text, net text or fields, are
        ' absent from WriteScene's output, which emits only line, point, surface and triangle
        ' groups and only point positions.
        Return {TipoEntidad.Nota, TipoEntidad.Bloque, TipoEntidad.Sondeo, TipoEntidad.Imagen, TipoEntidad.Capa}.
                    Any(Function(kind) project.GetGroups(kind).Any(Function(group) Not group.Deleted)) OrElse
               project.Puntos.Groups.Any(Function(group) Not group.Deleted AndAlso
                                                          (group.HasData OrElse group.HasText OrElse group.HasNetText OrElse group.Fields.Count > 0))
    End Function

    Public Shared Sub WriteScene(project As ProyectoGeom,
                                 path As String,
                                 Optional cancellation As CancellationToken = Nothing)
        ' The extension check ignores case, so .TOT is accepted; any other extension throws before
        ' any file is touched.
        If Not String.Equals(System.IO.Path.GetExtension(path), ".tot", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("InvalidDocumentFormat")
        End If

        WriteAtomically(path,
                        Sub(temporary)
                            ' CreateNew makes opening fail if the temporary path already exists
                            ' instead of overwriting it.
                            Using stream As New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                                ' UTF-8 without a BOM; the final True leaves the stream open after
                                ' the writer is disposed, so the surface and triangle parts can be
                                ' appended to it afterwards.
                                Using writer As New StreamWriter(stream, New UTF8Encoding(False), 65536, True)
                                    writer.NewLine = vbCrLf

                                    For index = 0 To project.Lineas.Groups.Count - 1
                                        cancellation.ThrowIfCancellationRequested()
                                        Dim layer = project.Lineas.Groups(index)
                                        If layer.Deleted Then Continue For

                                        Dim segments = project.Lineas.GetSegmentsOfGroup(index).ToArray()
                                        ' Each line group becomes a header with its segment count,
                                        ' three property lines and a visibility line, then one row
                                        ' of six coordinates per segment; a live group with no
                                        ' segments still gets a header with a count of 0.
                                        writer.WriteLine("""RecMin"",""LIN"",3,4," & segments.Length & ",6")
                                        writer.WriteLine(String.Join(",",
                                                                     VbColor(layer.ColorArgb).ToString(),
                                                                     layer.LineWidth.ToString(CultureInfo.InvariantCulture),
                                                                     layer.LineType.ToString(),
                                                                     Bool(layer.Closed)))
                                        writer.WriteLine(Quoted(layer.Name) & "," & layer.FillMode & "," &
                                                         VbColor(layer.FillColorArgb) & "," & Quoted(layer.BitmapName))
                                        writer.WriteLine(Bool(layer.Visible) & ",0,0,0")

                                        For Each segment In segments
                                            cancellation.ThrowIfCancellationRequested()
                                            writer.WriteLine(Coordinates(segment.StartPoint) & "," & Coordinates(segment.EndPoint))
                                        Next
                                    Next

                                    For index = 0 To project.Puntos.Groups.Count - 1
                                        cancellation.ThrowIfCancellationRequested()
                                        Dim layer = project.Puntos.Groups(index)
                                        If layer.Deleted Then Continue For

                                        Dim points = project.Puntos.GetPointsOfGroup(index).ToArray()
                                        writer.WriteLine("""RecMin"",""PTS"",3,4," & points.Length & ",3")
                                        ' A point size below 1 is written as 1.
                                        writer.WriteLine(VbColor(layer.ColorArgb) & "," & Math.Max(1, layer.PointSize) & "," &
                                                         layer.PointType & ",0")
                                        writer.WriteLine(Quoted(layer.Name) & ",0,0,0")
                                        writer.WriteLine(Bool(layer.Visible) & ",0,0,0")

                                        For Each point In points
                                            cancellation.ThrowIfCancellationRequested()
                                            writer.WriteLine(Coordinates(point.Position))
                                        Next
                                    Next
                                End Using

                                ' Surface and triangle records are produced by their own writers
                                ' into this side file and then copied raw onto the end of the same
                                ' stream, after the text writer has been disposed.
                                Dim temporaryPart = temporary & ".part"
                                Try
                                    Dim surfaceGroups = Enumerable.Range(0, project.Superficies.Groups.Count).
                                        Where(Function(i) Not project.Superficies.Groups(i).Deleted).ToArray()
                                    If surfaceGroups.Length > 0 Then
                                        SurfaceRecMinWriter.Write(project.Superficies, surfaceGroups,
                                                                  temporaryPart, cancellation, Nothing)
                                        Using part = File.OpenRead(temporaryPart)
                                            part.CopyTo(stream)
                                        End Using
                                    End If
                                    Dim triangleGroups = Enumerable.Range(0, project.Triangulos.Groups.Count).
                                        Where(Function(i) Not project.Triangulos.Groups(i).Deleted).ToArray()
                                    If triangleGroups.Length > 0 Then
                                        T3RecMinWriter.Write(project.Triangulos, triangleGroups,
                                                             temporaryPart, cancellation, Nothing)
                                        Using part = File.OpenRead(temporaryPart)
                                            part.CopyTo(stream)
                                        End Using
                                    End If
                                Finally
                                    ' The side file is removed whether or not copying succeeded.
                                    If File.Exists(temporaryPart) Then File.Delete(temporaryPart)
                                End Try

                                ' A zero-length stream means no group produced any output; a
                                ' single empty LIN record named after project.Nombre, or Scene
                                ' when that is Nothing, is written so the file is never empty.
                                If stream.Length = 0 Then
                                    Dim empty = """RecMin"",""LIN"",3,4,0,6" & vbCrLf &
                                                "0,1,0,#FALSE#" & vbCrLf &
                                                Quoted(If(project.Nombre, "Scene")) & ",0,0," & Quoted("") & vbCrLf &
                                                "#TRUE#,0,0,0" & vbCrLf
                                    ' GetBytes adds no byte order mark, matching the writer's
                                    ' encoding above.
                                    Dim bytes = Encoding.UTF8.GetBytes(empty)
                                    stream.Write(bytes, 0, bytes.Length)
                                End If
                            End Using
                        End Sub, cancellation)
    End Sub

    Private Shared Function Bool(value As Boolean) As String
        Return If(value, "#TRUE#", "#FALSE#")
    End Function

    Private Shared Function Quoted(value As String) As String
        ' Embedded quotes are doubled and Nothing becomes an empty string: a"b is written as
        ' "a""b", with surrounding quotes.
        Return """" & If(value, "").Replace("""", """""") & """"
    End Function

    Private Shared Function VbColor(argb As Integer) As Integer
        ' Swaps the red and blue bytes and drops alpha: &HFF112233 becomes &H332211.
        Return ((argb >> 16) And 255) Or (argb And 65280) Or ((argb And 255) << 16)
    End Function

    Private Shared Function Coordinates(point As Point3D) As String
        Dim values = {point.X, point.Y, point.Z}
        ' One coordinate for which IsFinite is false rejects the whole point with an
        ' ArgumentException, which aborts the scene write.
        If values.Any(Function(value) Not IsFinite(value)) Then Throw New ArgumentException("InvalidGeometry")
        ' The R format with the invariant culture writes values that read back to the same Double,
        ' always with a dot as the decimal separator.
        Return String.Join(",", values.Select(Function(value) value.ToString("R", CultureInfo.InvariantCulture)))
    End Function
End Class
