' Copies one group of a chosen entity kind (surfaces, layers, blocks, drillholes, points, notes,
' triangles, rasters or lines) from one ProyectoGeom into a different one and returns the index of
' the copy in the destination. The public functions share one sequence. They check both projects
' and the source index, and return -1 for a missing or deleted source group before the destination
' is changed. They then capture the source group's entities in a list, create the destination
' group and set its values from the source, append the entities under the new group index, and
' call EnsureDrawItem with the matching TipoEntidad. Private helpers build new instances of nested
' data, such as block data-source contexts and drillhole intervals, so those objects are not
' passed across by reference. The triangle copy also brings in the raster images its texture
' layers point to and renumbers vertices into the destination's vertex table.
Imports System.Linq
Imports System.Text.Json
Imports System.IO
Imports RMFreeCore.Models
Imports GarmeRen
Imports MelviLor

''' <summary>
''' Service that copies whole vectorial groups between two independent <see cref="ProyectoGeom"/>
''' instances. A new group plus a copy of every entity that belongs to the group is inserted in
''' the destination project, and the destination draw item is ensured so it is rendered by
''' <see cref="MelviLor.CDrawNavegador"/>.
''' </summary>
Public NotInheritable Class ProjectEntityTransferService

    ''' <summary>
    ''' The private constructor means the type cannot be instantiated. Every function here is Shared
    ''' and receives both projects as arguments, so no state carries over between calls.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Copia un grupo de superficie (y todos sus segmentos) de <paramref name="origen"/> a <paramref name="destino"/>.
    ''' El grupo y cada <see cref="SurfaceSegment"/> se copian; el grupo se inserta al final
    ''' de la colección de superficies destino y se ejecuta <see cref="ProyectoGeom.EnsureDrawItem(TipoEntidad, Integer)"/>
    ''' para que <see cref="MelviLor.CDrawNavegador"/> lo vuelva a dibujar.
    ''' </summary>
    ''' <param name="origen">Proyecto origen. No se modifica.</param>
    ''' <param name="destino">Proyecto destino.</param>
    ''' <param name="indiceOrigen">Índice real (<see cref="SurfaceGroup.GroupIndex"/>) de <paramref name="origen"/> en <c>Superficies.Groups</c>.</param>
    ''' <returns>Índice real de la copia en <c>Superficies.Groups</c> del destino, o -1 si el grupo origen está eliminado.</returns>
    Public Shared Function CopiarGrupoSuperficies(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        ' All of these checks throw before anything is read from either project. Passing the same
        ' instance as origin and destination is rejected rather than duplicating a group inside
        ' one project.
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("El origen y el destino deben ser distintos.")
        ' Valid indices run from 0 to Groups.Count - 1. With 4 groups, index 4 throws and index 3
        ' is accepted. The index is a position in Superficies.Groups, so deleted slots still
        ' count.
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Superficies.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Superficies.Groups(indiceOrigen)
        ' A Nothing slot or a soft-deleted group returns -1 while the destination is still
        ' untouched. A caller can therefore treat -1 as "nothing happened".
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' ToList captures the segment list before any group is added to the destination and before
        ' the loop below rewrites each segment's GroupIndex.
        Dim segmentos = origen.Superficies.GetSegmentsOfGroup(indiceOrigen).ToList()

        ' AddGroup returns the destination index of the appended group. Name and tag are passed
        ' here and assigned again below along with the other settings, so the copy ends up with
        ' the source's values whatever AddGroup starts it with.
        Dim nuevoIndice As Integer = destino.Superficies.AddGroup(grupoOrigen.Name, grupoOrigen.TagNum)
        Dim grupoCopia = destino.Superficies.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.TagNum = grupoOrigen.TagNum
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        ' Deleted is set to False explicitly rather than copied. The source group has already
        ' passed the Deleted check above.
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.LineType = grupoOrigen.LineType
        grupoCopia.LineWidth = grupoOrigen.LineWidth
        grupoCopia.Is2D = grupoOrigen.Is2D
        grupoCopia.Cota2D = grupoOrigen.Cota2D
        grupoCopia.ZIncrement = grupoOrigen.ZIncrement
        grupoCopia.IsSection = grupoOrigen.IsSection
        grupoCopia.RenderFlag = grupoOrigen.RenderFlag

        ' Capacity is requested for exactly the number of segments the loop will append one by
        ' one.
        destino.Superficies.EnsureSegmentCapacity(segmentos.Count)
        For Each segmento As SurfaceSegment In segmentos
            ' Each segment is given the new destination group index before it is added, so it
            ' refers to its group in the destination's numbering. For example, a segment of source
            ' group 2 copied into a destination that already has 5 groups gets GroupIndex 5.
            segmento.GroupIndex = nuevoIndice
            destino.Superficies.AddSegmentToGroup(nuevoIndice, segmento)
        Next

        ' The group is registered for drawing only after all segments are in place. The returned
        ' index is the same value written into every segment's GroupIndex.
        destino.EnsureDrawItem(TipoEntidad.Superficie, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de capas de <paramref name="origen"/> a <paramref name="destino"/>.
    ''' Se clona profundamente el <see cref="CapaGroup"/> y su DataSourceContext (si es un
    ''' <see cref="CapaDataSourceContext"/>), el grupo se inserta al final de la colección de
    ''' capas destino y se ejecuta <see cref="ProyectoGeom.EnsureDrawItem(TipoEntidad, Integer)"/>
    ''' para que <see cref="MelviLor.CDrawNavegador"/> lo vuelva a dibujar.
    ''' </summary>
    ''' <param name="origen">Proyecto origen. No se modifica.</param>
    ''' <param name="destino">Proyecto destino.</param>
    ''' <param name="indiceOrigen">Índice real de <paramref name="origen"/> en <c>Capas.Groups</c>.</param>
    ''' <returns>Índice real de la copia en <c>Capas.Groups</c> del destino, o -1 si el grupo origen está eliminado.</returns>
    Public Shared Function CopiarGrupoCapas(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        ' A Nothing project on either side throws before any group is read.
        If origen Is Nothing OrElse destino Is Nothing Then Throw New ArgumentNullException()
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Source and destination must be different.")

        Dim grupoOrigen = origen.Capas.Groups(indiceOrigen)
        ' A deleted source layer group returns -1 before anything is written to the destination.
        If grupoOrigen.Deleted Then Return -1

        ' The source group is written with EntityNodeSnapshotCodec together with an empty
        ' CapaEntity array and immediately read back. Only the Group of the result is kept. That
        ' group, rather than grupoOrigen, is what gets appended below.
        Dim grupoCopia = EntityNodeSnapshotCodec.Read(Of CapaGroup, CapaEntity)(EntityNodeSnapshotCodec.Write(Of CapaGroup, CapaEntity)(grupoOrigen,
           Array.Empty(Of CapaEntity)())).Group
        ' The data-source context is replaced only when it is a CapaDataSourceContext. Any other
        ' context type, or Nothing, leaves whatever the codec round trip produced.
        Dim contextoOrigen = TryCast(grupoOrigen.DataSourceContext, CapaDataSourceContext)
        If contextoOrigen IsNot Nothing Then
            ' The System.Text.Json round trip builds a new CapaDataSourceContext from the source's
            ' values. Only members the serializer handles by default are carried over: public
            ' properties that can be read and, on deserialization, set.
            grupoCopia.DataSourceContext = JsonSerializer.Deserialize(Of CapaDataSourceContext)(JsonSerializer.Serialize(contextoOrigen))
        End If

        ' Count is read before Add, so it equals the index the appended group will occupy. With 3
        ' existing groups, the copy lands at index 3, and 3 is both registered for drawing and
        ' returned.
        Dim nuevoIndice As Integer = destino.Capas.Groups.Count
        destino.Capas.Groups.Add(grupoCopia)
        ' Layer groups get no entities here. Only the group object is appended before it is
        ' registered for drawing.
        destino.EnsureDrawItem(TipoEntidad.Capa, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de bloques de <paramref name="origen"/> a <paramref name="destino"/>.
    ''' El grupo (incluido su <see cref="BlockDataSourceContext"/>) y cada
    ''' <see cref="BlockEntity"/> se copian.
    ''' </summary>
    ''' <param name="origen">Proyecto origen. No se modifica.</param>
    ''' <param name="destino">Proyecto destino.</param>
    ''' <param name="indiceOrigen">Índice real de <paramref name="origen"/> en <c>Bloques.Groups</c>.</param>
    ''' <returns>Índice real de la copia en <c>Bloques.Groups</c> del destino, o -1 si el grupo origen está eliminado.</returns>
    Public Shared Function CopiarGrupoBloques(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        ' The same 0 to Count - 1 rule applies, here to Bloques.Groups.
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Bloques.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Bloques.Groups(indiceOrigen)
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The block entities are captured in a list before the destination group exists and before
        ' the loop changes their GroupIndex.
        Dim entidadesOrigen = origen.Bloques.GetBlocksOfGroup(indiceOrigen).ToList()

        ' The origin point is built from the three scalar origin fields and passed with the name
        ' and block type. These values are assigned again below together with every other group
        ' setting.
        Dim nuevoIndice As Integer = destino.Bloques.AddGroup(
            grupoOrigen.Name,
            New Point3D(grupoOrigen.OriginX, grupoOrigen.OriginY, grupoOrigen.OriginZ),
            grupoOrigen.BlockType)

        Dim grupoCopia = destino.Bloques.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.Opacity = grupoOrigen.Opacity
        grupoCopia.DrawSizePercent = grupoOrigen.DrawSizePercent
        grupoCopia.Description = grupoOrigen.Description
        grupoCopia.ImportInformation = grupoOrigen.ImportInformation
        grupoCopia.OriginX = grupoOrigen.OriginX
        grupoCopia.OriginY = grupoOrigen.OriginY
        grupoCopia.OriginZ = grupoOrigen.OriginZ
        grupoCopia.BlockType = grupoOrigen.BlockType
        grupoCopia.ColorFieldName = grupoOrigen.ColorFieldName
        grupoCopia.ColorLegendName = grupoOrigen.ColorLegendName
        grupoCopia.ColorFieldHasStatistics = grupoOrigen.ColorFieldHasStatistics
        grupoCopia.ColorFieldMinimum = grupoOrigen.ColorFieldMinimum
        grupoCopia.ColorFieldMaximum = grupoOrigen.ColorFieldMaximum
        ' A missing Fields list becomes an empty list. Each definition is passed through
        ' BlockFieldDef.Clone into a new list that belongs to the copy.
        grupoCopia.Fields = If(grupoOrigen.Fields, New List(Of BlockFieldDef)()).Select(
            Function(f) f.Clone()).ToList()
        ' A context that is not a BlockDataSourceContext, or that has no DatabaseInfo, becomes
        ' Nothing on the copy, following CopiarOrigenDatosBloques.
        grupoCopia.DataSourceContext = CopiarOrigenDatosBloques(TryCast(grupoOrigen.DataSourceContext, BlockDataSourceContext))

        ' Capacity is requested for exactly the number of block entities appended in the loop.
        destino.Bloques.EnsureBlockCapacity(entidadesOrigen.Count)
        For Each entidadOrigen As BlockEntity In entidadesOrigen
            ' The entity starts from the source entity. Before it is added, its GroupIndex is set
            ' to the destination group index and its Values array is replaced.
            Dim entidadCopia As BlockEntity = entidadOrigen
            entidadCopia.GroupIndex = nuevoIndice
            If entidadOrigen.Values IsNot Nothing Then
                ' Array.Clone makes a shallow copy: a new Object() array that holds the same
                ' element references. The array instance stored on the entity is therefore a
                ' different one from the array it held at the start of this iteration.
                entidadCopia.Values = DirectCast(entidadOrigen.Values.Clone(), Object())
            End If
            destino.Bloques.AddBlockToGroup(nuevoIndice, entidadCopia)
        Next

        ' The group is registered under TipoEntidad.Bloque only after all of its entities have
        ' been added.
        destino.EnsureDrawItem(TipoEntidad.Bloque, nuevoIndice)
        Return nuevoIndice
    End Function

    Private Shared Function CopiarOrigenDatosBloques(contexto As BlockDataSourceContext) As BlockDataSourceContext
        ' Nothing is returned both for a missing context and for a context without DatabaseInfo.
        ' In the second case BlockInformation and WhereClause are dropped as well.
        If contexto Is Nothing OrElse contexto.DatabaseInfo Is Nothing Then Return Nothing

        Dim infoDb = contexto.DatabaseInfo
        Dim conexionOrigen = infoDb.Conexion
        Dim conexionCopia As ConnectionInfo = Nothing
        ' A missing connection stays Nothing in the copy. Otherwise a new ConnectionInfo is filled
        ' field by field, Password included.
        If conexionOrigen IsNot Nothing Then
            conexionCopia = New ConnectionInfo With {
                .Nombre = conexionOrigen.Nombre,
                .Host = conexionOrigen.Host,
                .Port = conexionOrigen.Port,
                .User = conexionOrigen.User,
                .Password = conexionOrigen.Password,
                .Database = conexionOrigen.Database,
                .Tipo = conexionOrigen.Tipo
            }
        End If

        ' The result is always a new context with a new DbBlkInfo. BlockInformation goes through a
        ' System.Text.Json round trip (Nothing stays Nothing), while WhereClause and the DbBlkInfo
        ' fields are assigned directly.
        Return New BlockDataSourceContext With {
            .BlockInformation = If(contexto.BlockInformation Is Nothing,
                Nothing,
                JsonSerializer.Deserialize(Of BlockInfo)(JsonSerializer.Serialize(contexto.BlockInformation))),
            .WhereClause = contexto.WhereClause,
            .DatabaseInfo = New DbBlkInfo With {
                .NombreProject = infoDb.NombreProject,
                .NombreDbBlks = infoDb.NombreDbBlks,
                .NombreTablaBlks = infoDb.NombreTablaBlks,
                .TipoDb = infoDb.TipoDb,
                .Directorio = infoDb.Directorio,
                .GeodataDb = infoDb.GeodataDb,
                .Conexion = conexionCopia,
                .Editable = infoDb.Editable,
                .Borrada = infoDb.Borrada
            }
        }
    End Function

    ' ------------------------------------------------------------------------------
    '  CopiarGrupoSondeos
    ' ------------------------------------------------------------------------------

    Private Shared Function CopiarIntervalo(s As SondeoIntervalo) As SondeoIntervalo
        ' A new SondeoIntervalo is built from the eight listed values, so the lithology and zone
        ' lists of a copied drillhole hold new interval objects.
        Return New SondeoIntervalo With {
            .Desde = s.Desde, .Hasta = s.Hasta, .IdItem = s.IdItem,
            .Valor = s.Valor, .Descripcion = s.Descripcion,
            .ColorArgb = s.ColorArgb, .PuntoInicio = s.PuntoInicio, .PuntoFin = s.PuntoFin
        }
    End Function

    Private Shared Function CopiarIntervaloMulti(s As SondeoIntervaloMulti) As SondeoIntervaloMulti
        ' Range and end points are assigned first. The assay values are then rebuilt separately
        ' below.
        Dim c As New SondeoIntervaloMulti With {
            .Desde = s.Desde, .Hasta = s.Hasta,
            .PuntoInicio = s.PuntoInicio, .PuntoFin = s.PuntoFin
        }
        ' A missing Valores list becomes an empty list. Each SondeoAssayValue is recreated from
        ' FieldIndex, Value and ColorArgb, so the copy never has Valores set to Nothing.
        c.Valores = If(s.Valores, New List(Of SondeoAssayValue)()).Select(
            Function(v) New SondeoAssayValue() With {
                .FieldIndex = v.FieldIndex,
                .Value = v.Value,
                .ColorArgb = v.ColorArgb
            }).ToList()
        Return c
    End Function

    ''' <summary>
    ''' Copia un grupo de sondeos de <paramref name="origen"/> a <paramref name="destino"/>.
    ''' </summary>
    ''' <param name="origen">Proyecto origen. No se modifica.</param>
    ''' <param name="destino">Proyecto destino.</param>
    ''' <param name="indiceOrigen">Índice real de <paramref name="origen"/> en <c>Sondeos.Groups</c>.</param>
    ''' <returns>Índice real de la copia en <c>Sondeos.Groups</c> del destino, o -1 si el grupo origen está eliminado.</returns>
    Public Shared Function CopiarGrupoSondeos(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        ' Valid indices run from 0 to Sondeos.Groups.Count - 1. Anything outside that range throws
        ' before a group is read.
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Sondeos.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Sondeos.Groups(indiceOrigen)
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The drillholes of the source group are captured in a list before anything is added to
        ' the destination.
        Dim sondeosOrigen = origen.Sondeos.GetSondeosOfGroup(indiceOrigen).ToList()
        ' AddGroup receives only the name. Every other group setting, including the name again, is
        ' assigned from the source below.
        Dim nuevoIdxGrupo = destino.Sondeos.AddGroup(grupoOrigen.Name)
        Dim grupoCopia = destino.Sondeos.Groups(nuevoIdxGrupo)

        ' Copia de configuración a nivel de grupo
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.ColorArgbInicio = grupoOrigen.ColorArgbInicio
        grupoCopia.CollarRadius = grupoOrigen.CollarRadius

        ' Description and import information are assigned by reference or value as they are. The
        ' lithology catalog that follows is rebuilt entry by entry from Id, Name, Description and
        ' ColorArgb, and a missing source catalog gives an empty list.
        grupoCopia.Description = grupoOrigen.Description
        grupoCopia.ImportInformation = grupoOrigen.ImportInformation

        ' Catálogo de litologías con sus colores personalizados
        grupoCopia.LithologyCatalog = If(grupoOrigen.LithologyCatalog, New List(Of SondeoLithologyDefinition)()) _
            .Select(Function(l) New SondeoLithologyDefinition() With {
                .Id = l.Id, .Name = l.Name, .Description = l.Description, .ColorArgb = l.ColorArgb
            }).ToList()

        ' Visualización de ejes, nombres, litología y leyes
        grupoCopia.DrawAxis = grupoOrigen.DrawAxis
        grupoCopia.DrawNames = grupoOrigen.DrawNames
        grupoCopia.NamesAtStart = grupoOrigen.NamesAtStart
        grupoCopia.NamesAtBothEnds = grupoOrigen.NamesAtBothEnds
        grupoCopia.DrawLithology = grupoOrigen.DrawLithology
        grupoCopia.DrawAssays = grupoOrigen.DrawAssays

        ' Selección de zonas
        grupoCopia.ZoneSelection = grupoOrigen.ZoneSelection
        ' SelectedZones gets a new list holding the same strings, or an empty list when the source
        ' has none. The zone catalog that follows is rebuilt from Id and Name, with the same
        ' Nothing-to-empty rule.
        grupoCopia.SelectedZones = If(grupoOrigen.SelectedZones, New List(Of String)()).ToList()
        grupoCopia.ZoneCatalog = If(grupoOrigen.ZoneCatalog, New List(Of SondeoZoneDefinition)()) _
            .Select(Function(z) New SondeoZoneDefinition() With {.Id = z.Id, .Name = z.Name}) _
            .ToList()

        ' Visualización de zona
        grupoCopia.DrawZoneNames = grupoOrigen.DrawZoneNames
        grupoCopia.LithologyWidth = grupoOrigen.LithologyWidth

        ' Asignación de colores a intervalos
        grupoCopia.ColorFieldName1 = grupoOrigen.ColorFieldName1
        grupoCopia.ColorLegendName1 = grupoOrigen.ColorLegendName1
        grupoCopia.ColorFieldName2 = grupoOrigen.ColorFieldName2
        grupoCopia.ColorLegendName2 = grupoOrigen.ColorLegendName2

        ' Contexto de origen de datos
        grupoCopia.DataSourceContext = TryCast(grupoOrigen.DataSourceContext, SondeoDataSourceContext)?.Clone()

        ' Configuraciones de visualización de leyes y campos de ley
        grupoCopia.RightAssayDisplay = If(grupoOrigen.RightAssayDisplay?.Clone(), New SondeoAssayDisplaySettings())
        ' The right and left assay display settings are cloned when present and replaced by a new
        ' default SondeoAssayDisplaySettings when missing, so neither is ever Nothing on the copy.
        ' The data-source context just above instead stays Nothing when the source has none or has
        ' another context type.
        grupoCopia.LeftAssayDisplay = If(grupoOrigen.LeftAssayDisplay?.Clone(), New SondeoAssayDisplaySettings())
        ' Assay field definitions are rebuilt property by property into a new list. A missing
        ' source list yields an empty one.
        grupoCopia.AssayFields = If(grupoOrigen.AssayFields, New List(Of SondeoGroup.SondeoAssayFieldDef)()) _
            .Select(Function(f) New SondeoGroup.SondeoAssayFieldDef() With {
                .Name = f.Name, .Unit = f.Unit, .Description = f.Description,
                .Order = f.Order, .IsNumeric = f.IsNumeric,
                .UseInCalculations = f.UseInCalculations, .IsVisible = f.IsVisible,
                .NumDecimals = f.NumDecimals, .SelectionId = f.SelectionId,
                .DefaultLegendName = f.DefaultLegendName,
                .SourceElementId = f.SourceElementId,
                .SourceColumnName = f.SourceColumnName
            }).ToList()

        ' Each drillhole is rebuilt as a new Sondeo. Id is assigned unchanged, so the same
        ' identifiers exist in both projects after the copy.
        For Each sOrigen As Sondeo In sondeosOrigen
            Dim copiaSondeo As New Sondeo With {
                .Active = sOrigen.Active,
                .Id = sOrigen.Id,
                .Nombre = sOrigen.Nombre,
                .IsPlanned = sOrigen.IsPlanned,
                .IsGC = sOrigen.IsGC,
                .X0 = sOrigen.X0, .Y0 = sOrigen.Y0, .Z0 = sOrigen.Z0,
                .LongitudTotal = sOrigen.LongitudTotal
            }
            ' Survey stations are recreated from Distancia, Azimut and Inclinacion. As with every
            ' list on the copied drillhole, a missing source list becomes an empty list rather
            ' than Nothing.
            copiaSondeo.Desviaciones = If(sOrigen.Desviaciones, New List(Of SondeoDesviacion)()) _
                .Select(Function(d) New SondeoDesviacion() With {
                    .Distancia = d.Distancia, .Azimut = d.Azimut, .Inclinacion = d.Inclinacion
                }).ToList()
            ' Puntos3D receives a new list with the same elements, or an empty list.
            copiaSondeo.Puntos3D = (If(sOrigen.Puntos3D, New List(Of Point3D)())).ToList()
            ' Lithology and zone intervals pass through CopiarIntervalo, and assays through
            ' CopiarIntervaloMulti, so each list holds new interval objects.
            copiaSondeo.Lithologias = If(sOrigen.Lithologias, New List(Of SondeoIntervalo)()).Select(Function(i) CopiarIntervalo(i)).ToList()
            copiaSondeo.Zonas = If(sOrigen.Zonas, New List(Of SondeoIntervalo)()).Select(Function(i) CopiarIntervalo(i)).ToList()
            copiaSondeo.Assays = If(sOrigen.Assays, New List(Of SondeoIntervaloMulti)()).Select(Function(i) CopiarIntervaloMulti(i)).ToList()
            ' No GroupIndex is set on the drillhole here. The target group is given only as the
            ' first argument of AddSondeoToGroup.
            destino.Sondeos.AddSondeoToGroup(nuevoIdxGrupo, copiaSondeo)
        Next

        ' Drillhole groups are registered for drawing under TipoEntidad.Sondeo.
        destino.EnsureDrawItem(TipoEntidad.Sondeo, nuevoIdxGrupo)
        Return nuevoIdxGrupo
    End Function

    ''' <summary>
    ''' Copia un grupo de puntos de <paramref name="origen"/> a <paramref name="destino"/>.
    ''' Se clona el grupo y cada <see cref="PointEntity"/>, se inserta en la colección destino
    ''' y se ejecuta <see cref="ProyectoGeom.EnsureDrawItem(TipoEntidad, Integer)"/> para que
    ''' <see cref="MelviLor.CDrawNavegador"/> lo rehaga.
    ''' </summary>
    ''' <param name="origen">Proyecto origen. No se modifica.</param>
    ''' <param name="destino">Proyecto destino.</param>
    ''' <param name="indiceOrigen">Índice real de <paramref name="origen"/> en <c>Puntos.Groups</c>.</param>
    ''' <returns>Índice real de la copia en <c>Puntos.Groups</c> del destino, o -1 si el grupo origen está eliminado.</returns>
    Public Shared Function CopiarGrupoPuntos(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        ' Valid indices run from 0 to Puntos.Groups.Count - 1.
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Puntos.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Puntos.Groups(indiceOrigen)
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The point entities are captured in a list before the destination group is created.
        Dim puntosOrigen = origen.Puntos.GetPointsOfGroup(indiceOrigen).ToList()
        ' AddGroup receives only the name. All display, data, color and label settings are copied
        ' below.
        Dim nuevoIndice As Integer = destino.Puntos.AddGroup(grupoOrigen.Name)

        Dim grupoCopia = destino.Puntos.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.PointType = grupoOrigen.PointType
        grupoCopia.PointSize = grupoOrigen.PointSize
        grupoCopia.HasText = grupoOrigen.HasText
        grupoCopia.HasNetText = grupoOrigen.HasNetText
        grupoCopia.HasData = grupoOrigen.HasData
        grupoCopia.DataMax = grupoOrigen.DataMax
        grupoCopia.DataMin = grupoOrigen.DataMin
        grupoCopia.DataRadius = grupoOrigen.DataRadius
        grupoCopia.Header = grupoOrigen.Header
        ' Field definitions are rebuilt from Index and Name into a new list that belongs to the
        ' copy.
        grupoCopia.Fields = grupoOrigen.Fields _
            .Select(Function(f) New PointFieldDef() With {.Index = f.Index, .Name = f.Name}).ToList()
        grupoCopia.ColorFieldName = grupoOrigen.ColorFieldName
        grupoCopia.ColorLegendName = grupoOrigen.ColorLegendName
        grupoCopia.ColorFieldHasStatistics = grupoOrigen.ColorFieldHasStatistics
        grupoCopia.ColorFieldMinimum = grupoOrigen.ColorFieldMinimum
        grupoCopia.ColorFieldMaximum = grupoOrigen.ColorFieldMaximum
        grupoCopia.ScaleSizeByValue = grupoOrigen.ScaleSizeByValue
        grupoCopia.MinimumPointSize = grupoOrigen.MinimumPointSize
        grupoCopia.MaximumPointSize = grupoOrigen.MaximumPointSize
        grupoCopia.RenderAsSpheres = grupoOrigen.RenderAsSpheres
        grupoCopia.LabelMode = grupoOrigen.LabelMode
        grupoCopia.LabelFontSize = grupoOrigen.LabelFontSize
        grupoCopia.LabelEvery = grupoOrigen.LabelEvery
        grupoCopia.LabelDecimals = grupoOrigen.LabelDecimals
        ' MarkedForDelete is cleared rather than copied, in the same way as Deleted above.
        grupoCopia.MarkedForDelete = False
        grupoCopia.IsSection = grupoOrigen.IsSection
        grupoCopia.UseGroupColor = grupoOrigen.UseGroupColor

        ' Capacity is requested for exactly the number of points appended in the loop.
        destino.Puntos.EnsurePointCapacity(puntosOrigen.Count)
        For Each puntoOrigen As PointEntity In puntosOrigen
            ' The array of nullable doubles is swapped for a shallow clone before the entity is
            ' added. Because Double? is a value type, every slot of the clone is independent of
            ' the original array.
            If puntoOrigen.Values IsNot Nothing Then
                puntoOrigen.Values = CType(puntoOrigen.Values.Clone(), Nullable(Of Double)())
            End If
            ' The point is given the destination group index so it matches the group it is added
            ' to.
            puntoOrigen.GroupIndex = nuevoIndice
            destino.Puntos.AddPointToGroup(nuevoIndice, puntoOrigen)
        Next

        ' The group is registered under TipoEntidad.Punto after all points are in.
        destino.EnsureDrawItem(TipoEntidad.Punto, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de anotaciones (<see cref="NoteEntity"/>) de <paramref name="origen"/>
    ''' a <paramref name="destino"/>.
    ''' </summary>
    Public Shared Function CopiarGrupoNotas(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Notas.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Notas.Groups(indiceOrigen)
        ' A missing or deleted note group returns -1 before the destination is changed.
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The notes are captured in a list before the destination group is created.
        Dim notasOrigen = origen.Notas.GetNotesOfGroup(indiceOrigen).ToList()
        Dim nuevoIndice As Integer = destino.Notas.AddGroup(grupoOrigen.Name)

        Dim grupoCopia = destino.Notas.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        ' Note groups carry over only the name, the Active and Visible flags, the color and
        ' UseGroupColor. Deleted is forced to False.
        grupoCopia.UseGroupColor = grupoOrigen.UseGroupColor

        For Each notaOrigen As NoteEntity In notasOrigen
            ' Each note is given the destination group index before it is added.
            notaOrigen.GroupIndex = nuevoIndice
            destino.Notas.AddNoteToGroup(nuevoIndice, notaOrigen)
        Next

        destino.EnsureDrawItem(TipoEntidad.Nota, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de triángulos (<see cref="TriangleGroup"/>) de <paramref name="origen"/>
    ''' a <paramref name="destino"/>. También copia, si existe, la imagen de textura referenciada
    ''' en <see cref="RasterImageEntity"/>.
    ''' </summary>
    Public Shared Function CopiarGrupoTriangulos(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Triangulos.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Triangulos.Groups(indiceOrigen)
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' Normalizar las capas de textura del grupo origen antes de copiarlas.
        grupoOrigen.EnsureTextureLayers()

        ' The triangles are listed after EnsureTextureLayers has run on the source group. The
        ' texture layers copied below are also read after that call.
        Dim trisOrigen = origen.Triangulos.GetTrianglesOfGroup(indiceOrigen).ToList()
        ' AddGroup receives only the name. The appearance settings are then assigned inside the
        ' With block.
        Dim nuevoIndice As Integer = destino.Triangulos.AddGroup(grupoOrigen.Name)
        Dim grupoCopia = destino.Triangulos.Groups(nuevoIndice)
        With grupoCopia
            .Name = grupoOrigen.Name
            .Active = grupoOrigen.Active
            .Visible = grupoOrigen.Visible
            .Deleted = False
            .ColorArgb = grupoOrigen.ColorArgb
            .Suavizado = grupoOrigen.Suavizado
            .ZIncrement = grupoOrigen.ZIncrement
            ' aspecto / apariencia
            .ShowBackFaces = grupoOrigen.ShowBackFaces
            .SmoothingMode = grupoOrigen.SmoothingMode
            .SmoothingAngleDeg = grupoOrigen.SmoothingAngleDeg
            ' Ellipsoid is cloned when present and stays Nothing otherwise.
            .Ellipsoid = grupoOrigen.Ellipsoid?.Clone()
            .FillEnabled = grupoOrigen.FillEnabled
            .EdgeSameAsFill = grupoOrigen.EdgeSameAsFill
            .EdgeWidth = grupoOrigen.EdgeWidth
            .EdgeColorArgb = grupoOrigen.EdgeColorArgb
            .UsesTexture = grupoOrigen.UsesTexture
            .MeshType = grupoOrigen.MeshType
            ' LayerGroupIndex and TextureRasterPath are assigned exactly as they are in the
            ' source, without any translation into the destination's numbering or paths.
            .LayerGroupIndex = grupoOrigen.LayerGroupIndex
            .IsSection = grupoOrigen.IsSection
            .TextureRasterPath = grupoOrigen.TextureRasterPath
            .TextureOpacity = grupoOrigen.TextureOpacity
            .Opacity = grupoOrigen.Opacity
            .TextureLayers = If(grupoOrigen.TextureLayers, New List(Of TriangleTextureLayer)()) _
                .Where(Function(t) t IsNot Nothing).Select(Function(t) t.Clone()).ToList()
        End With

        ' TextureLayers was built above from the source's non-Nothing layers, or as an empty list
        ' when the source had none. That is why this loop needs no null check.
        For Each ly As TriangleTextureLayer In grupoCopia.TextureLayers
            ' A layer's raster is brought over only when no destination image has the same
            ' FilePath, compared case-insensitively. For example, a layer pointing at
            ' "Tex\Ortho.TIF" counts as present if the destination already holds "tex\ortho.tif".
            If Not destino.Rasters.Images.Any(Function(r) String.Equals(r.FilePath, ly.RasterPath, StringComparison.OrdinalIgnoreCase)) Then
                Dim imgOrig = origen.Rasters.Images.FirstOrDefault(
                    Function(r) String.Equals(r.FilePath, ly.RasterPath, StringComparison.OrdinalIgnoreCase))
                ' When the source project has no image at that path either, nothing is added and
                ' the layer keeps its path unchanged.
                If imgOrig IsNot Nothing Then
                    Dim imgCopia = imgOrig.Clone()
                    imgCopia.Visible = False
                    ' The image goes into a new raster group named after its file name without
                    ' extension, for example "Ortho" for "Tex\Ortho.tif". Both the image and its
                    ' group are made invisible, so this step adds no visible raster to the
                    ' destination.
                    Dim idxImg = destino.Rasters.AddGroup(Path.GetFileNameWithoutExtension(imgOrig.FilePath))
                    destino.Rasters.Groups(idxImg).Visible = False
                    destino.Rasters.AddImageToGroup(idxImg, imgCopia)
                End If
            End If
        Next

        ' ===== Anexar vértices y triángulos al grupo destino =====
        Dim verticesMap As New Dictionary(Of Integer, Integer)()

        ' Room is requested for the worst case of three new vertices per triangle. Because shared
        ' corners are added only once, fewer vertices may actually be used.
        destino.Triangulos.EnsureTriangleCapacity(trisOrigen.Count)
        destino.Triangulos.EnsureVertexCapacity(trisOrigen.Count * 3)

        For Each triOrigen As Triangle In trisOrigen
            ' These are indices into origen.Triangulos.Vertices. They must be translated before
            ' they mean anything in the destination.
            Dim origenVertices As Integer() = New Integer() {triOrigen.V0, triOrigen.V1, triOrigen.V2}
            Dim destinoVertices As Integer() = New Integer(2) {}

            For iVertice As Integer = 0 To 2
                Dim indiceVerticeOrigen As Integer = origenVertices(iVertice)
                Dim indiceVerticeDestino As Integer

                ' verticesMap, local to this call, maps source vertex indices to destination
                ' vertex indices, so a vertex shared by several triangles is added only once.
                ' Copying triangles (0,1,2) and (2,1,3) adds four vertices, and the second
                ' triangle reuses the destination indices already recorded for 1 and 2.
                If Not verticesMap.TryGetValue(indiceVerticeOrigen, indiceVerticeDestino) Then
                    Dim verticeOrigen As TriVertex = origen.Triangulos.Vertices(indiceVerticeOrigen)
                    ' The vertex is appended using its position, color and data value. The index
                    ' AddVertex returns is what gets stored in the map.
                    indiceVerticeDestino = destino.Triangulos.AddVertex(verticeOrigen.Position, verticeOrigen.ColorArgb, verticeOrigen.DataValue)
                    verticesMap.Add(indiceVerticeOrigen, indiceVerticeDestino)
                End If

                destinoVertices(iVertice) = indiceVerticeDestino
            Next

            ' The triangle is appended to the new group with the translated corner indices and the
            ' source's color, layer link, mark and smoothing group. The returned index addresses
            ' it in destino.Triangulos.Triangles.
            Dim nuevoIndiceTriangulo As Integer = destino.Triangulos.AddTriangleToGroup(
            nuevoIndice,
            destinoVertices(0),
            destinoVertices(1),
            destinoVertices(2),
            triOrigen.ColorArgb,
            triOrigen.LayerLink,
            triOrigen.Marca,
            triOrigen.SmoothingGroup)

            ' Copiar el RenderColorArgb (color interpolado con textura) al triángulo recién creado.
            Dim triDestino As Triangle = destino.Triangulos.Triangles(nuevoIndiceTriangulo)
            triDestino.RenderColorArgb = triOrigen.RenderColorArgb
            ' The element is read, changed and stored back through the indexer. If Triangle is a
            ' value type, the read yields a copy, and without this write the RenderColorArgb
            ' change would be lost.
            destino.Triangulos.Triangles(nuevoIndiceTriangulo) = triDestino
        Next

        ' Bounds for the new group are recalculated once, after all of its triangles have been
        ' added.
        destino.Triangulos.RecalculateGroupBounds(nuevoIndice)

        ' The copy's mesh and colors are invalidated after its triangles and bounds are set, and
        ' before it is registered for drawing.
        grupoCopia.InvalidateMesh()
        grupoCopia.InvalidateColors()

        destino.EnsureDrawItem(TipoEntidad.Triangulo, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de imágenes raster (<see cref="RasterImageGroup"/>) de
    ''' <paramref name="origen"/> a <paramref name="destino"/>. La imagen se copia por referencia:
    ''' <see cref="RasterImageEntity.FilePath"/> debe seguir siendo accesible en el sistema donde
    ''' se carga el proyecto destino.
    ''' </summary>
    Public Shared Function CopiarGrupoRasters(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("Los proyectos deben ser diferentes.")
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Rasters.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Rasters.Groups(indiceOrigen)
        ' A missing or deleted raster group returns -1 before the destination is changed.
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The source images are captured in a list before the destination group is created.
        Dim imagenesOrigen = origen.Rasters.GetRastersOfGroup(indiceOrigen).ToList()
        Dim nuevoIndice As Integer = destino.Rasters.AddGroup(grupoOrigen.Name)

        Dim grupoCopia = destino.Rasters.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.DrawOnTop = grupoOrigen.DrawOnTop
        grupoCopia.Opacity = grupoOrigen.Opacity

        For Each imagenOrigen As RasterImageEntity In imagenesOrigen
            ' Each image is recreated from FilePath, the pixel dimensions, GT0 to GT5, the
            ' georeferencing flag, Opacity and Visible. Unlike the texture images added by the
            ' triangle copy, it keeps the source image's visibility.
            Dim imagenCopia As New RasterImageEntity With {
                .FilePath = imagenOrigen.FilePath,
                .PixelWidth = imagenOrigen.PixelWidth,
                .PixelHeight = imagenOrigen.PixelHeight,
                .GT0 = imagenOrigen.GT0,
                .GT1 = imagenOrigen.GT1,
                .GT2 = imagenOrigen.GT2,
                .GT3 = imagenOrigen.GT3,
                .GT4 = imagenOrigen.GT4,
                .GT5 = imagenOrigen.GT5,
                .IsGeoreferenced = imagenOrigen.IsGeoreferenced,
                .Opacity = imagenOrigen.Opacity,
                .Visible = imagenOrigen.Visible
            }
            destino.Rasters.AddImageToGroup(nuevoIndice, imagenCopia)
        Next

        ' The raster group is registered under TipoEntidad.Imagen after all images have been
        ' added.
        destino.EnsureDrawItem(TipoEntidad.Imagen, nuevoIndice)
        Return nuevoIndice
    End Function

    ''' <summary>
    ''' Copia un grupo de líneas (<see cref="LineGroup"/>) de <paramref name="origen"/> a
    ''' <paramref name="destino"/>. Cada <see cref="LineSegment"/> se inserta en el grupo destino.
    ''' </summary>
    Public Shared Function CopiarGrupoLineas(origen As ProyectoGeom, destino As ProyectoGeom, indiceOrigen As Integer) As Integer
        If origen Is Nothing Then Throw New ArgumentNullException(NameOf(origen))
        If destino Is Nothing Then Throw New ArgumentNullException(NameOf(destino))
        If Object.ReferenceEquals(origen, destino) Then Throw New InvalidOperationException("El origen y el destino deben ser distintos.")
        If indiceOrigen < 0 OrElse indiceOrigen >= origen.Lineas.Groups.Count Then Throw New ArgumentOutOfRangeException(NameOf(indiceOrigen))

        Dim grupoOrigen = origen.Lineas.Groups(indiceOrigen)
        ' A missing or deleted line group returns -1 before the destination is changed.
        If grupoOrigen Is Nothing OrElse grupoOrigen.Deleted Then Return -1

        ' The segments are captured in a list before the destination group exists and before the
        ' loop changes their GroupIndex.
        Dim segmentosOrigen = origen.Lineas.GetSegmentsOfGroup(indiceOrigen).ToList()
        Dim nuevoIndice As Integer = destino.Lineas.AddGroup(grupoOrigen.Name)

        Dim grupoCopia = destino.Lineas.Groups(nuevoIndice)
        grupoCopia.Name = grupoOrigen.Name
        grupoCopia.Active = grupoOrigen.Active
        grupoCopia.Visible = grupoOrigen.Visible
        grupoCopia.Deleted = False
        ' Both Deleted and MarkedForDelete are cleared on the copy instead of being copied.
        grupoCopia.MarkedForDelete = False
        grupoCopia.ColorArgb = grupoOrigen.ColorArgb
        grupoCopia.LineType = grupoOrigen.LineType
        grupoCopia.LineWidth = grupoOrigen.LineWidth
        grupoCopia.Closed = grupoOrigen.Closed
        grupoCopia.ZIncrement = grupoOrigen.ZIncrement
        grupoCopia.FillMode = grupoOrigen.FillMode
        grupoCopia.FillColorArgb = grupoOrigen.FillColorArgb
        grupoCopia.FillOpacityPercent = grupoOrigen.FillOpacityPercent
        grupoCopia.IsSection = grupoOrigen.IsSection
        grupoCopia.BitmapName = grupoOrigen.BitmapName
        grupoCopia.HasText = grupoOrigen.HasText
        grupoCopia.HasNetText = grupoOrigen.HasNetText

        For Each segmentoOrigen As LineSegment In segmentosOrigen
            ' Each segment is given the destination group index before it is added, matching the
            ' group it is added to.
            segmentoOrigen.GroupIndex = nuevoIndice
            destino.Lineas.AddSegmentToGroup(nuevoIndice, segmentoOrigen)
        Next

        ' The line group is registered under TipoEntidad.Linea once all segments are in place, and
        ' its index is returned.
        destino.EnsureDrawItem(TipoEntidad.Linea, nuevoIndice)
        Return nuevoIndice
    End Function

End Class
