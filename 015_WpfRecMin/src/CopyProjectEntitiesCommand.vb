' Copies chosen entity groups from one geometry project into a different one as a single undoable
' edit. The first Execute records how many items each destination list holds, copies each group
' through ProjectEntityTransferService, and wraps the new destination groups in an
' AddEntitiesCommand. Later Execute and Undo calls go to that inner command. If any copy throws,
' the destination lists are cut back to their recorded lengths and the error is passed on.
Imports GarmeRen
Imports MelviLor
Imports MelviLor.ModeloGeometria

Public NotInheritable Class CopyProjectEntitiesCommand
    Implements IEditCommand

    ''' <summary>
    ''' Holds only the lengths of the destination lists, so undoing a failed copy works by cutting
    ''' each list back, which assumes copied items were added at the end.
    ''' </summary>
    Private Structure TransferSnapshot
        Public LineGroups As Integer
        Public LineSegments As Integer
        Public SurfaceGroups As Integer
        Public SurfaceSegments As Integer
        Public PointGroups As Integer
        Public Points As Integer
        Public NoteGroups As Integer
        Public Notes As Integer
        Public TriangleGroups As Integer
        Public Triangles As Integer
        Public Vertices As Integer
        Public BlockGroups As Integer
        Public Blocks As Integer
        Public CapaGroups As Integer
        Public SondeoGroups As Integer
        Public Sondeos As Integer
        Public RasterGroups As Integer
        Public Rasters As Integer
        Public DrawItems As Integer
    End Structure

    Private ReadOnly _origen As ProyectoGeom
    Private ReadOnly _destino As ProyectoGeom
    Private ReadOnly _entidadesOrigen As List(Of EntityKey)
    ''' <summary>
    ''' Keys of the groups created in the destination. Once it is non-empty, Execute acts as a redo
    ''' instead of copying again.
    ''' </summary>
    Private ReadOnly _entidadesDestino As New List(Of EntityKey)
    Private ReadOnly _description As String
    ''' <summary>
    ''' Created only after every copy succeeds, so Undo does nothing until a first Execute has
    ''' finished.
    ''' </summary>
    Private _addedCommand As AddEntitiesCommand

    Public Sub New(origen As ProyectoGeom,
                   destino As ProyectoGeom,
                   entidades As IEnumerable(Of EntityKey),
                   Optional description As String = Nothing)

        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        ' Copying a project into itself is rejected by reference, before any state is stored.
        If ReferenceEquals(origen, destino) Then Throw New ArgumentException("Los proyectos deben ser diferentes.")

        _origen = origen
        _description = description
        _destino = destino
        ' Keys with a negative group index are dropped and duplicates are removed using EntityKey
        ' equality. For example, indexes 3, 3 and -1 of one type leave a single key.
        _entidadesOrigen = entidades.Where(Function(k) k.GroupIndex >= 0).Distinct().ToList()
    End Sub

    ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            ' With no description given, the count shown is the one left after filtering, so the
            ' example above reads "Copiar 1 grupos de entidades".
            Return If(_description, $"Copiar {_entidadesOrigen.Count} grupos de entidades")
        End Get
    End Property

    Private Function CapturarEstado() As TransferSnapshot
        Return New TransferSnapshot With {
            .LineGroups = _destino.Lineas.Groups.Count,
            .LineSegments = _destino.Lineas.Segments.Count,
            .SurfaceGroups = _destino.Superficies.Groups.Count,
            .SurfaceSegments = _destino.Superficies.Segments.Count,
            .NoteGroups = _destino.Notas.Groups.Count,
            .Notes = _destino.Notas.Notes.Count,
            .PointGroups = _destino.Puntos.Groups.Count,
            .Points = _destino.Puntos.Points.Count,
            .TriangleGroups = _destino.Triangulos.Groups.Count,
            .Triangles = _destino.Triangulos.Triangles.Count,
            .Vertices = _destino.Triangulos.Vertices.Count,
            .BlockGroups = _destino.Bloques.Groups.Count,
            .Blocks = _destino.Bloques.Blocks.Count,
            .SondeoGroups = _destino.Sondeos.Groups.Count,
            .Sondeos = _destino.Sondeos.Sondeos.Count,
            .RasterGroups = _destino.Rasters.Groups.Count,
            .Rasters = _destino.Rasters.Images.Count,
            .DrawItems = _destino.DrawItemCount,
            .CapaGroups = _destino.Capas.Groups.Count
        }
    End Function

    ''' <summary>
    ''' Trims a list down to a recorded length. With 12 items and a length of 9, it removes the 3
    ''' items starting at index 9. A length above the current count means the list shrank after it
    ''' was recorded, so it throws instead of trimming.
    ''' </summary>
    Private Shared Sub RecortarLista(Of T)(lista As List(Of T), cantidad As Integer)
        If cantidad < 0 OrElse cantidad > lista.Count Then
            Throw New InvalidOperationException("Estado de transferencia incoherente.")
        End If

        If lista.Count > cantidad Then
            lista.RemoveRange(cantidad, lista.Count - cantidad)
        End If
    End Sub

    ''' <summary>
    ''' Any list that is now shorter than recorded throws, and Execute wraps that in an error saying
    ''' the restore was incomplete.
    ''' </summary>
    Private Sub RestaurarEstado(s As TransferSnapshot)
        RecortarLista(_destino.Capas.Groups, s.CapaGroups)

        RecortarLista(_destino.Lineas.Segments, s.LineSegments)
        RecortarLista(_destino.Lineas.Groups, s.LineGroups)

        RecortarLista(_destino.Superficies.Segments, s.SurfaceSegments)
        RecortarLista(_destino.Superficies.Groups, s.SurfaceGroups)

        RecortarLista(_destino.Notas.Notes, s.Notes)
        RecortarLista(_destino.Notas.Groups, s.NoteGroups)

        RecortarLista(_destino.Puntos.Points, s.Points)
        RecortarLista(_destino.Puntos.Groups, s.PointGroups)

        RecortarLista(_destino.Triangulos.Triangles, s.Triangles)
        RecortarLista(_destino.Triangulos.Vertices, s.Vertices)
        RecortarLista(_destino.Triangulos.Groups, s.TriangleGroups)

        RecortarLista(_destino.Bloques.Blocks, s.Blocks)
        RecortarLista(_destino.Bloques.Groups, s.BlockGroups)

        RecortarLista(_destino.Sondeos.Sondeos, s.Sondeos)
        RecortarLista(_destino.Sondeos.Groups, s.SondeoGroups)

        RecortarLista(_destino.Rasters.Images, s.Rasters)
        RecortarLista(_destino.Rasters.Groups, s.RasterGroups)

        ' The draw-item count is passed to the destination's own method instead of being trimmed
        ' here.
        _destino.RemoveDrawItemsFrom(s.DrawItems)
    End Sub

    Sub Execute() Implements IEditCommand.Execute
        ' If the first run copied nothing, this list is still empty, so a later call runs the copy
        ' again instead of redoing.
        If _entidadesDestino.Count > 0 Then
            _addedCommand.Execute()
            Return
        End If

        ' Recorded before any copy, so a failure partway through can also remove groups copied
        ' earlier in the loop.
        Dim snapshot = CapturarEstado()

        Try
            For Each entidad In _entidadesOrigen
                Dim nuevo As Integer = -1
                Select Case entidad.Tipo
                    Case TipoEntidad.Capa
                        nuevo = ProjectEntityTransferService.CopiarGrupoCapas(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Linea
                        nuevo = ProjectEntityTransferService.CopiarGrupoLineas(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Superficie
                        nuevo = ProjectEntityTransferService.CopiarGrupoSuperficies(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Nota
                        nuevo = ProjectEntityTransferService.CopiarGrupoNotas(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Punto
                        nuevo = ProjectEntityTransferService.CopiarGrupoPuntos(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Triangulo
                        nuevo = ProjectEntityTransferService.CopiarGrupoTriangulos(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Bloque
                        nuevo = ProjectEntityTransferService.CopiarGrupoBloques(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Sondeo
                        nuevo = ProjectEntityTransferService.CopiarGrupoSondeos(_origen, _destino, entidad.GroupIndex)
                    Case TipoEntidad.Imagen
                        nuevo = ProjectEntityTransferService.CopiarGrupoRasters(_origen, _destino, entidad.GroupIndex)
                    Case Else
                        Throw New NotSupportedException($"Tipo de entidad no soportado: {entidad.Tipo}")
                End Select

                ' A negative result from the transfer service means no destination group is
                ' recorded for that entity.
                If nuevo >= 0 Then
                    _entidadesDestino.Add(New EntityKey(entidad.Tipo, nuevo, ""))
                End If
            Next

            ' The new indexes are turned into destination group objects through
            ' ObtenerGrupoDestino, which must run while those indexes are still valid.
            _addedCommand = New AddEntitiesCommand(_destino, _entidadesDestino.Select(AddressOf ObtenerGrupoDestino), _description)
        Catch ex As Exception
            ' Clearing the keys lets a later Execute start a fresh copy instead of redoing.
            Try
                RestaurarEstado(snapshot)
                _entidadesDestino.Clear()
            Catch innerEx As Exception
                ' Raised only when the restore itself fails. The copy error is then lost, and the
                ' restore error becomes the inner exception.
                Throw New InvalidOperationException("Falló la copia y no pudo restaurarse completamente el proyecto destino.", innerEx)
            End Try
            ' Rethrows the original copy error with its stack trace kept, after the destination
            ' has been cut back.
            Throw
        End Try
    End Sub

    Sub Undo() Implements IEditCommand.Undo
        ' Safe to call before Execute, because the null-conditional call skips a command that does
        ' not exist yet.
        _addedCommand?.Undo()
    End Sub

    ''' <summary>
    ''' Maps a recorded destination key to the group at that index in the matching destination
    ''' collection. Types it does not list give Nothing.
    ''' </summary>
    Private Function ObtenerGrupoDestino(entidad As EntityKey) As IEntityGroup
        Dim i = entidad.GroupIndex

        Select Case entidad.Tipo
            Case TipoEntidad.Capa : Return _destino.Capas.Groups(i)
            Case TipoEntidad.Linea : Return _destino.Lineas.Groups(i)
            Case TipoEntidad.Nota : Return _destino.Notas.Groups(i)
            Case TipoEntidad.Superficie : Return _destino.Superficies.Groups(i)
            Case TipoEntidad.Punto : Return _destino.Puntos.Groups(i)
            Case TipoEntidad.Triangulo : Return _destino.Triangulos.Groups(i)
            Case TipoEntidad.Bloque : Return _destino.Bloques.Groups(i)
            Case TipoEntidad.Sondeo : Return _destino.Sondeos.Groups(i)
            Case TipoEntidad.Imagen : Return _destino.Rasters.Groups(i)
            Case Else : Return Nothing
        End Select
    End Function

End Class
