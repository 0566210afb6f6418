Option Strict On
Option Infer On
Option Explicit On

Imports System.Globalization
Imports GalvaRo.Boreholes
Imports GalvaRo.Blocks
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

Public NotInheritable Class SondeoNodeDatabaseTransfer

    ' Captura un grupo de sondeos importado y lo descompone en el formato editable
    ' que usa la tabla de importación. Es quien decide cómo se exporta el grupo
    ' para su edición posterior.
    Public Class Snapshot
        ''' <summary>
        ''' Index, Revision, Original and OriginalHoles identify what was captured; Validate
        ''' compares them against the live project before Attach writes anything.
        ''' </summary>
        Public Index As Integer
        Public Revision As Long
        Public Original As SondeoGroup
        Public OriginalHoles() As Sondeo
        Public Result As SondeoImportResult
        Public Files As List(Of SondeoImportFile)
    End Class

    ' Indica si un grupo puede exportarse a la tabla. Es quien permite relacionar
    ' el grupo con una base de datos concreta y revisar el selector antes de crearlo.
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        If project Is Nothing OrElse project.IsDisposed OrElse
            index < 0 OrElse index >= project.Sondeos.Groups.Count Then
            Return False
        End If

        Dim group = project.Sondeos.Groups(index)
        Return Not group.Deleted AndAlso
            group.Count > 0 AndAlso
            SondeoSourceAvailability.IsUnavailable(TryCast(group.DataSourceContext, SondeoDataSourceContext))
    End Function

    ' Prepara el formato editable equivalente a un grupo importado. Es quien
    ' reserva identificadores temporales y rellena valores vacíos sin alterar el
    ' grupo importado hasta que exista una base de datos relacionada.
    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As Snapshot
        ' The group, its holes and GeometryRevision are read under one lock so the recorded
        ' revision matches the captured holes.
        SyncLock project.SyncGeom
            If Not Available(project, index) Then Throw New ArgumentException("MissingSource")
            Dim group = project.Sondeos.Groups(index)
            Dim holes = project.Sondeos.GetSondeosOfGroup(index).ToArray()
            ' Edits below act on the decoded export, while group and holes stay referenced
            ' unchanged for Attach.
            Dim exported = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(group, holes))
            For i = 0 To exported.Holes.Count - 1
                Dim hole = exported.Holes(i)
                ' The fallback name must be taken from the real id before it is overwritten with
                ' the serial one.
                If String.IsNullOrWhiteSpace(hole.Nombre) Then hole.Nombre = hole.Id

                ' Copia temporal, no persistente. La tabla solo trabaja con
                ' ids seriales; al asociar origen los ids reales se asignan
                ' al grupo importado.
                hole.Id = i.ToString(CultureInfo.InvariantCulture)

                For Each interval In hole.Lithologias
                    Dim definition = exported.Group.LithologyCatalog.FirstOrDefault(Function(d) d.Id = interval.IdItem)
                    ' Only blank values are filled; intervals whose IdItem has no catalog entry
                    ' stay blank.
                    If String.IsNullOrWhiteSpace(interval.Valor) AndAlso definition IsNot Nothing Then
                        interval.Valor = definition.Name
                    End If
                Next
                For Each interval In hole.Zonas
                    Dim definition = exported.Group.ZoneCatalog.FirstOrDefault(Function(d) d.Id = interval.IdItem)
                    If String.IsNullOrWhiteSpace(interval.Valor) AndAlso definition IsNot Nothing Then
                        interval.Valor = definition.Name
                    End If
                Next
                ' Survey stations are derived only when stations are missing and there are at
                ' least two points to take directions from.
                If hole.Desviaciones.Count = 0 AndAlso hole.Puntos3D.Count > 1 Then
                    hole.Desviaciones = SondeoSurveyFromPoints.Build(hole.Puntos3D)
                End If
                ' The collar always follows the first 3D point when one exists, replacing any
                ' stored X0/Y0/Z0.
                If hole.Puntos3D.Count > 0 Then
                    Dim firstPoint = hole.Puntos3D(0)
                    hole.X0 = firstPoint.X
                    hole.Y0 = firstPoint.Y
                    hole.Z0 = firstPoint.Z
                End If

                ' Una única sección anclada al cabezal se prolonga hasta la
                ' longitud total del sondeo.
                If hole.Desviaciones.Count = 1 AndAlso hole.LongitudTotal > hole.Desviaciones(0).Distancia Then
                    ' Example: LongitudTotal 120 with one station at 0, azimuth 45, inclination
                    ' -60 gains a second station at 120 with azimuth 45, inclination -60.
                    Dim value = hole.Desviaciones(0)
                    hole.Desviaciones.Add(New SondeoDesviacion With {
                        .Distancia = hole.LongitudTotal,
                        .Azimut = value.Azimut,
                        .Inclinacion = value.Inclinacion
                    })
                End If
                ' Without stations only an empty hole passes: zero length and no assays,
                ' lithologies or zones.
                If hole.Desviaciones.Count = 0 Then
                    If hole.LongitudTotal > 0.0# OrElse
                        hole.Assays.Count + hole.Lithologias.Count + hole.Zonas.Count > 0 Then
                        Throw New ArgumentException("UnrepresentableSurvey")
                    End If
                End If
            Next
            ' Collars and surveys always get a table; assay also appears when fields are defined
            ' but no hole has values.
            Dim kinds As New List(Of SondeoImportKind) From {SondeoImportKind.Collar, SondeoImportKind.Survey}
            If exported.Group.AssayFields.Count > 0 OrElse exported.Holes.Any(Function(hole) hole.Assays.Count > 0) Then
                kinds.Add(SondeoImportKind.Assays)
            End If
            If exported.Holes.Any(Function(hole) hole.Lithologias.Count > 0) Then kinds.Add(SondeoImportKind.Lithology)
            If exported.Holes.Any(Function(hole) hole.Zonas.Count > 0) Then kinds.Add(SondeoImportKind.Zones)

            Return New Snapshot With {
                .Index = index,
                .Revision = project.GeometryRevision,
                .Original = group,
                .OriginalHoles = holes,
                .Result = New SondeoImportResult(
                    exported.Group,
                    exported.Holes,
                    New List(Of SondeoImportIssue)(),
                    0, 0, 0),
                .Files = kinds.Select(
                    Function(kind) New SondeoImportFile(
                        kind,
                        New BlockImportTable(),
                        New List(Of SondeoImportColumn)(),
                        2)).ToList()
            }
        End SyncLock
    End Function

    ' Comprueba que el snapshot todavía apunta al grupo original. Es quien bloquea
    ' la escritura cuando el usuario eliminó el grupo o cambió el documento mientras
    ' trabajaba con el selector de base de datos abierto.
    Public Shared Sub Validate(project As ProyectoGeom, snapshot As Snapshot)
        ' Any revision change rejects the snapshot, even edits unrelated to this group; the same
        ' group instance and the same holes in the same order are also required.
        If project Is Nothing OrElse project.IsDisposed OrElse
            project.GeometryRevision <> snapshot.Revision OrElse
            snapshot.Index >= project.Sondeos.Groups.Count OrElse
            Not Object.ReferenceEquals(project.Sondeos.Groups(snapshot.Index), snapshot.Original) OrElse
            snapshot.Original.Deleted OrElse
            Not project.Sondeos.GetSondeosOfGroup(snapshot.Index).SequenceEqual(snapshot.OriginalHoles) Then
            Throw New ArgumentException("SourceChanged")
        End If
    End Sub

    ' Convierte el mismo grupo importado en un grupo respaldado por base de datos.
    ' Es quien transforma los datos editados en un origen persistente sin duplicar
    ' un grupo en el árbol ni cambiar la representación geométrica ya cargada.
    Public Shared Sub Attach(project As ProyectoGeom,
                             snapshot As Snapshot,
                             source As SondeoDataSourceContext,
                             saved As SondeoDatabaseImportResult,
                             Optional notify As Boolean = True)
        ' Validation runs before any mutation, so a stale snapshot leaves the group untouched.
        Validate(project, snapshot)

        ' Los ids temporales de la selección se reemplazan por los ids de
        ' persistencia devueltos al guardar.
        For i = 0 To snapshot.OriginalHoles.Length - 1
            ' OriginalHoles(i) pairs with serial id i from Capture, so the hole order must still
            ' match the capture.
            Dim hole = snapshot.OriginalHoles(i)
            Dim id = saved.HoleIds(i.ToString(CultureInfo.InvariantCulture))
            hole.Id = id.ToString(CultureInfo.InvariantCulture)
        Next

        ' El grupo conserva su identidad en pestaña, dibujo y selección. Solo
        ' queda relacionado retroactivamente con la tabla y las columnas guardadas.
        For i = 0 To snapshot.Original.AssayFields.Count - 1
            Dim elementId As Integer
            ' Fields without a saved element id keep their previous SourceElementId and
            ' SourceColumnName.
            If saved.ElementIds.TryGetValue(i.ToString(CultureInfo.InvariantCulture), elementId) Then
                Dim field = snapshot.Original.AssayFields(i)
                field.SourceElementId = elementId
                field.SourceColumnName = "elemento " & elementId.ToString(CultureInfo.InvariantCulture)
            End If
        Next

        ' The group receives the result of source.Clone(); both flags below are set on the context
        ' now held by the group.
        snapshot.Original.DataSourceContext = source.Clone()
        DirectCast(snapshot.Original.DataSourceContext, SondeoDataSourceContext).RequireConfiguredDeposit = True
        DirectCast(snapshot.Original.DataSourceContext, SondeoDataSourceContext).SourceAvailable = True
        ProyectoGeom.RememberSondeoTableSource(snapshot.Original)

        ' Pass notify False to let the caller raise a single notification after several attaches.
        If notify Then project.NotifyProyectoModificado()
    End Sub
End Class
