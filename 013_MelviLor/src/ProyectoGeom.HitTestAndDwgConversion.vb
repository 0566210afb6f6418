' Declares nested event delegate signatures and bounding-box structures for ProyectoGeom. It also
' provides a screen-space hit test that picks the visible project entity of one kind nearest the
' mouse, and a converter that turns a DWG file into a temporary DXF. The hit test projects each
' candidate world point through the caller's projection function, skips deleted, hidden or
' non-finite candidates, and keeps the smallest squared pixel distance. The converter reads the
' DWG with ACadSharp, collects unsupported entity types and library notifications in Warnings,
' writes the DXF into a fresh temporary folder, and then strips null bytes from it in place.
' Disposing the converter deletes that folder and the DXF in it, so callers must finish with
' DxfPath before disposing.
Imports System.Drawing
Imports System.IO
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Timers
Imports RMFreeCore.Localization
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Factory
Imports GarmeRen
Imports System.Runtime.InteropServices
Imports System.Buffers.Binary

Partial Public Class ProyectoGeom
    Implements IDisposable

    Public Delegate Sub BlockSliceChangedEventHandler()

    Public Structure BoundingBox2D
        Public MinU As Double
        Public MaxU As Double
        Public MinV As Double
        Public MaxV As Double
        Public TieneDatos As Boolean
    End Structure

    Private Structure Bounds3D
        Public MinX As Double
        Public MaxX As Double
        Public MinY As Double
        Public MaxY As Double
        Public MinZ As Double
        Public MaxZ As Double
        Public TieneDatos As Boolean
    End Structure

    Public Delegate Sub CleanupDiagnosticsChangedEventHandler()
    Public Delegate Sub DocumentStateChangedEventHandler()
    Public Delegate Sub DynamicInformationPointChangedEventHandler()
    Public Delegate Sub LiveMachinesChangedEventHandler()
    Public Delegate Sub OrdenDibujoModificadoEventHandler()
    Public Delegate Sub ProyectoModificadoEventHandler()
    Public Delegate Sub SelectionChangedEventHandler(sender As Object, e As SelectionChangedEventArgs)
    Public Delegate Sub SondeoIntervalMarkChangedEventHandler()
    Public Delegate Sub SondeoZonesChangedEventHandler()
    Public Delegate Sub TriangulacionModificadaEventHandler(groupIndex As Integer)

End Class

''' <summary>
''' Punto resuelto desde la geometría del proyecto.
''' Expone su posición como coordenada mundial, junto con el grupo y el índice origen que
''' permiten localizar la entidad original dentro del proyecto.
''' </summary>
Public NotInheritable Class DynamicInformationHitTest
    Public Class Result
        Public Property Group As GarmeRen.IEntityGroup
        Public Property Position As GarmeRen.Point3D
        Public Property Block As GarmeRen.BlockEntity?
        Public Property Capa As GarmeRen.CapaEntity
        Public Property Point As GarmeRen.PointEntity?
        Public Property PointNumber As Integer
        Public Property Kind As GarmeRen.TipoEntidad
        Public Property SourceIndex As Integer = -1
        Public Property VertexIndex As Integer = -1
    End Class

    ''' <summary>
    ''' Busca el punto de la geometría del tipo indicado más cercano en pantalla a la posición del ratón.
    ''' Las capas se resuelven por el centroide de cada unidad activa.
    ''' </summary>
    Public Shared Function FindNearest(proyecto As ProyectoGeom,
                                       kind As TipoEntidad,
                                       mouse As PointF,
                                       project As Func(Of Point3D, PointF)) As Result
        ' A missing project or projection returns Nothing, and so does a kind with no visible
        ' candidates, so callers must handle a null result.
        If proyecto Is Nothing OrElse project Is Nothing Then Return Nothing
        Dim best As Result = Nothing
        ' Starting at positive infinity lets the first finite candidate win. Distances stay
        ' squared because that keeps their order without a square root.
        Dim bestDistance As Double = Double.PositiveInfinity
        ' Used by the line, surface and triangle cases. It rechecks the group's state for every
        ' point, and it replaces the best candidate only on a strictly smaller distance, so on a
        ' tie the earlier candidate is kept.
        Dim consider As Action(Of IEntityGroup, Point3D, Integer, Integer) = Sub(group, point, source, vertex)
                                                                                 If group Is Nothing OrElse group.Deleted OrElse Not group.Visible Then Exit Sub
                                                                                 Dim p = project(point)
                                                                                 If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Exit Sub
                                                                                 Dim dx = CDbl(p.X) - mouse.X, dy = CDbl(p.Y) - mouse.Y
                                                                                 Dim distance = dx * dx + dy * dy
                                                                                 If distance < bestDistance Then
                                                                                     bestDistance = distance
                                                                                     ' Results from this path carry SourceIndex and
                                                                                     ' VertexIndex but leave Capa, Point and Block unset.
                                                                                     best = New Result With {.Group = group, .Position = point, .Kind = kind, .SourceIndex = source, .VertexIndex = vertex}
                                                                                 End If
                                                                             End Sub

        ' The kind chooses which collection is scanned; any kind without a case here leaves best
        ' as Nothing.
        Select Case kind
            Case TipoEntidad.Capa
                For Each group In proyecto.Capas.Groups
                    If group.Deleted OrElse Not group.Visible Then Continue For
                    For Each unit In group.Units
                        If Not unit.Active Then Continue For
                        ' Each active unit indexes three vertices of its own group, and the unit
                        ' is tested at their average. For example, centres (0,0,0), (3,0,0) and
                        ' (0,3,0) give a centroid of (1,1,0), which is both projected and reported
                        ' as Position.
                        Dim p0 = group.Vertices(unit.V0).Center, p1 = group.Vertices(unit.V1).Center, p2 = group.Vertices(unit.V2).Center
                        Dim centroid As New Point3D((p0.X + p1.X + p2.X) / 3.0, (p0.Y + p1.Y + p2.Y) / 3.0, (p0.Z + p1.Z + p2.Z) / 3.0)
                        Dim p = project(centroid)
                        If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Continue For
                        Dim d = (CDbl(p.X) - mouse.X) ^ 2 + (CDbl(p.Y) - mouse.Y) ^ 2
                        If d < bestDistance Then
                            bestDistance = d
                            best = New Result With {.Group = group, .Position = centroid, .Capa = unit, .Kind = kind}
                        End If
                    Next
                Next
            Case TipoEntidad.Punto
                For i = 0 To proyecto.Puntos.Points.Count - 1
                    Dim sample = proyecto.Puntos.Points(i)
                    Dim group = TryCast(proyecto.GetGroup(kind, sample.GroupIndex), PointGroup)
                    If group Is Nothing OrElse group.Deleted OrElse Not group.Visible Then Continue For
                    Dim p = project(sample.Position)
                    If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Continue For
                    Dim d = (CDbl(p.X) - mouse.X) ^ 2 + (CDbl(p.Y) - mouse.Y) ^ 2
                    If d < bestDistance Then
                        bestDistance = d
                        ' PointNumber is the sample's own Number when that is positive. Otherwise
                        ' it is the one-based position within its group: i = 12 in a group with
                        ' StartIndex 10 gives 3.
                        best = New Result With {.Group = group, .Position = sample.Position, .Point = sample, .Kind = kind, .SourceIndex = i, .PointNumber = If(sample.Number > 0, sample.Number, i - group.StartIndex + 1)}
                    End If
                Next
            Case TipoEntidad.Linea
                For i = 0 To proyecto.Lineas.Segments.Count - 1
                    Dim s = proyecto.Lineas.Segments(i)
                    Dim g = proyecto.GetGroup(kind, s.GroupIndex)
                    ' Both endpoints of each segment compete. SourceIndex is the segment index and
                    ' VertexIndex stays -1, so only Position tells which end was nearest.
                    consider(g, s.StartPoint, i, -1)
                    consider(g, s.EndPoint, i, -1)
                Next
            Case TipoEntidad.Superficie
                For i = 0 To proyecto.Superficies.Segments.Count - 1
                    Dim s = proyecto.Superficies.Segments(i)
                    Dim g = proyecto.GetGroup(kind, s.GroupIndex)
                    consider(g, s.StartPoint, i, -1)
                    consider(g, s.EndPoint, i, -1)
                Next
            Case TipoEntidad.Triangulo
                ' Los triángulos resuelven su vértice más cercano en pantalla; cada vértice se testa
                ' una sola vez por grupo para que un vértice compartido no duplique el candidato.
                Dim seen As New HashSet(Of ValueTuple(Of Integer, Integer))
                For Each triangle In proyecto.Triangulos.Triangles
                    Dim group = proyecto.GetGroup(kind, triangle.GroupIndex)
                    If group Is Nothing OrElse group.Deleted OrElse Not group.Visible Then Continue For
                    For Each vertex In {triangle.V0, triangle.V1, triangle.V2}
                        ' Vertex indices outside the shared vertex list are skipped instead of
                        ' throwing.
                        If vertex < 0 OrElse vertex >= proyecto.Triangulos.Vertices.Count Then Continue For
                        If seen.Add(New ValueTuple(Of Integer, Integer)(triangle.GroupIndex, vertex)) Then
                            ' SourceIndex stays -1 here, and VertexIndex indexes the shared
                            ' Triangulos.Vertices list.
                            consider(group, proyecto.Triangulos.Vertices(vertex).Position, -1, vertex)
                        End If
                    Next
                Next
            Case TipoEntidad.Bloque
                For Each block In proyecto.Bloques.Blocks
                    Dim group = TryCast(proyecto.GetGroup(kind, block.GroupIndex), BlockGroup)
                    ' A block competes only if its group is live and visible, the block is active,
                    ' and the group reports it as displayed; it is then tested at its centre.
                    If group Is Nothing OrElse group.Deleted OrElse Not group.Visible OrElse Not block.Active OrElse Not group.IsBlockDisplayed(block) Then Continue For
                    Dim p = project(block.Center)
                    If Not IsFinite(p.X) OrElse Not IsFinite(p.Y) Then Continue For
                    Dim d = (CDbl(p.X) - mouse.X) ^ 2 + (CDbl(p.Y) - mouse.Y) ^ 2
                    If d < bestDistance Then
                        bestDistance = d
                        best = New Result With {.Group = group, .Position = block.Center, .Block = block, .Kind = kind}
                    End If
                Next
        End Select

        Return best
    End Function
End Class

Public NotInheritable Class DwgConversion
    Implements IDisposable

    ''' <summary>
    ''' A per-instance temporary folder owned by this object and removed by Dispose.
    ''' </summary>
    Private ReadOnly _directory As String

    Public ReadOnly Property DxfPath As String

    ''' <summary>
    ''' Count of null bytes removed from the written DXF; assigned once, at the end of a successful
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property NormalizedNullCharacters As Long

    ''' <summary>
    ''' Receives deduplicated notification messages from both reading and writing. When any exist,
    ''' the unsupported-type summary is inserted at index 0.
    ''' </summary>
    Public ReadOnly Property Warnings As New List(Of String)

    ''' <summary>Convierte un fichero DWG a un fichero temporal DXF usando ACadSharp.</summary>
    Public Sub New(source As String)
        ' The GUID in the folder name keeps concurrent conversions from sharing or deleting each
        ' other's files.
        _directory = Path.Combine(Path.GetTempPath(), "RecMin-DWG-" & Guid.NewGuid().ToString("N"))
        DxfPath = Path.Combine(_directory, "drawing.dxf")
        Directory.CreateDirectory(_directory)
        Try
            Dim notify As New ACadSharp.IO.NotificationEventHandler(AddressOf OnNotification)
            ' Failsafe=False declara que este importador sólo admite lecturas completas; así
            ' cualquier fallo estructural se trata como error de importación.
            Dim configuration As New ACadSharp.IO.DwgReaderConfiguration With {
                .Failsafe = False,
                .KeepUnknownEntities = True
            }
            ' If reading or anything later in this block throws, the catch deletes the temporary
            ' folder before rethrowing.
            Dim document = ACadSharp.IO.DwgReader.Read(source, configuration, notify)
            ' A case-insensitive sorted set keeps the reported type names alphabetical and free of
            ' duplicates.
            Dim unsupportedTypes As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim supportedTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "LINE", "POINT", "3DFACE", "POLYLINE", "LWPOLYLINE", "ARC", "CIRCLE", "ELLIPSE",
                "SPLINE", "SOLID", "TRACE", "TEXT", "MTEXT", "INSERT", "ATTRIB", "ATTDEF",
                "HATCH", "DIMENSION", "SEQEND", "VERTEX"
            }
            For Each block In document.BlockRecords
                ' External references are reported by block name with an "XREF: " prefix,
                ' alongside plain entity type names.
                If Not String.IsNullOrWhiteSpace(block.BlockEntity.XRefPath) Then
                    unsupportedTypes.Add("XREF: " & block.Name)
                End If
                For Each entity In block.Entities
                    If Not supportedTypes.Contains(entity.ObjectName) Then unsupportedTypes.Add(entity.ObjectName)
                    Dim spline = TryCast(entity, ACadSharp.Entities.Spline)
                    ' Thanks to short-circuiting, UpdateFromFitPoints runs only for splines with
                    ' no control points or an invalid knot count. If rebuilding such a spline
                    ' fails, the whole conversion aborts with the localized InvalidSpline error.
                    If spline IsNot Nothing AndAlso
                       (spline.ControlPoints.Count = 0 OrElse Not spline.HasValidKnotCount) AndAlso
                       Not spline.UpdateFromFitPoints(255UI) Then
                        Throw New InvalidDataException(LocalizationService.T("DwgImport", "InvalidSpline"))
                    End If
                Next
            Next
            If unsupportedTypes.Count > 0 Then
                ' The summary goes first, ahead of any notifications already collected while
                ' reading.
                Warnings.Insert(0, LocalizationService.T("DwgImport", "Unsupported", String.Join(", ", unsupportedTypes)))
            End If
            ' For header versions numbered 27 or higher, the code page is replaced before writing.
            If CInt(document.Header.Version) >= 27 Then document.Header.CodePage = "ANSI_65001"
            ACadSharp.IO.DxfWriter.Write(DxfPath, document, False, New ACadSharp.IO.DxfWriterConfiguration With {
                .DecimalPrecision = Nothing
            }, notify)
            ' This runs after the writer has finished, because NormalizeDxfText opens the file
            ' with FileShare.None and needs exclusive access.
            _NormalizedNullCharacters = NormalizeDxfText(DxfPath)
        Catch
            ' This removes the partial output folder; the bare Throw then rethrows the original
            ' exception with its stack trace.
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Elimina del DXF generado los bytes nulos, que no son válidos en su texto, y devuelve
    ''' cuántos se han quitado. El fichero se procesa por bloques para no cargarlo entero en memoria.
    ''' </summary>
    Private Shared Function NormalizeDxfText(path As String) As Long
        ' Un bloque sólo se reescribe si ha cambiado o si hay que desplazarlo tras una eliminación anterior.
        Using stream As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.SequentialScan)
            ' The 64 KiB chunk matches the FileStream buffer size.
            Dim buffer(65535) As Byte
            Dim length = stream.Length
            ' The file is compacted in place with two cursors. readPosition advances by the bytes
            ' read and writePosition by the bytes kept, so writePosition never passes readPosition
            ' and no unread byte is overwritten.
            Dim readPosition As Long = 0
            Dim writePosition As Long = 0
            Do While readPosition < length
                stream.Position = readPosition
                Dim count = stream.Read(buffer, 0, CInt(Math.Min(buffer.Length, length - readPosition)))
                ' A zero-length read before the recorded length means the file ended early, and
                ' the method aborts.
                If count = 0 Then Throw New EndOfStreamException()
                ' Bytes before the first null are already in place, so compaction starts there.
                Dim zeroIndex = Array.IndexOf(buffer, CByte(0), 0, count)
                Dim target = count
                If zeroIndex >= 0 Then
                    ' Se descartan los bytes nulos y los demás se compactan hacia la izquierda.
                    target = zeroIndex
                    ' Example: the chunk A,0,B,0,C (count 5) has zeroIndex 1 and finishes with
                    ' target 3, leaving A,B,C at the front of the buffer.
                    For sourceIndex = zeroIndex To count - 1
                        If buffer(sourceIndex) <> 0 Then
                            buffer(target) = buffer(sourceIndex)
                            target += 1
                        End If
                    Next
                End If
                ' A file with no null bytes is only read, never written. Once a null byte has been
                ' dropped, every later chunk is written back, shifted left to writePosition.
                If target <> count OrElse writePosition <> readPosition Then
                    stream.Position = writePosition
                    stream.Write(buffer, 0, target)
                End If
                readPosition += count
                writePosition += target
            Loop
            ' This cuts off the leftover tail. For example, removing 3 null bytes from a 1000-byte
            ' file truncates it to 997 bytes and returns 3.
            If writePosition <> length Then stream.SetLength(writePosition)
            Return length - writePosition
        End Using
    End Function

    ''' <summary>
    ''' Shared by the read and write calls. It ignores None notifications, formats each one as type
    ''' and message, skips exact duplicates, and stops adding once the list holds 20 entries.
    ''' </summary>
    Private Sub OnNotification(sender As Object, info As ACadSharp.IO.NotificationEventArgs)
        If info.NotificationType = ACadSharp.IO.NotificationType.None Then Return
        Dim message = $"{info.NotificationType}: {info.Message}"
        If Warnings.Count < 20 AndAlso Not Warnings.Contains(message) Then Warnings.Add(message)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Deletes the folder recursively. IO and access errors are swallowed, so Dispose can
            ' run from the constructor's catch and be repeated without throwing. If deletion
            ' fails, the folder is left on disk.
            If Directory.Exists(_directory) Then Directory.Delete(_directory, True)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

End Class
