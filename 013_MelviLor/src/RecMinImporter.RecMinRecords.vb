' Imports a RecMin text file into a ProyectoGeom, and holds helpers for colour conversion and RMRX
' saving. OpenFichRecMin first checks that the file's first field is "RecMin". It then reads
' records one after another. Each record is a six-field header, type-specific attributes, and ndat
' coordinate tuples. Surfaces, lines, points and triangles each become a new named group in the
' project's managers, with reservations capped by CapacidadReservada and colours converted by
' VB6ColorToARGB. Records that are not requested or not recognised are read past, so the cursor
' stays on the next header, and errors close the file number and are shown in a message box.
Imports System.IO
Imports System.Xml

Partial Public Class RecMinImporter

    ''' <summary>
    ''' Uses the classic VB file-number API, so every Input call takes the next field in order. Each
    ''' branch must consume exactly the fields its record holds, or every later header is read out
    ''' of place. linasup is applied to the type tag before queabro is checked, so linasup = -1 with
    ''' queabro = "SUP" imports LIN records as surfaces.
    ''' </summary>
    Private Shared Sub OpenFichRecMin(proyecto As ProyectoGeom, nfich As String, queabro As String, linasup As Integer)

        ' nfich: Fichero RecMin o RecMin2000 que se desea importar
        ' queabro: Tipo de dato que se desea importar. Use "" o "TOT" para importar todos los elementos
        ' linasup: -1 para importar las lineas como superficies, 1 para importar las superficies como lineas, 0 sin conversion

        Dim linea As String = String.Empty
        Dim marca As String = String.Empty
        Dim ent As Integer, sub1 As Integer, ndat As Integer, sub2 As Integer, nel As Integer
        Dim x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double
        Dim x3 As Double, y3 As Double, z3 As Double
        ' Declared as Object so Input accepts whatever field type is present. These hold values
        ' that are read only to advance the cursor, or that are inspected by type later.
        Dim nunk As Object, nunk2 As Object, nunk3 As Object
        Dim descarte As Object
        Dim fich As String
        Dim longitudFichero As Long
        ' Variables de superficies
        Dim cc As Integer, ds As Integer, es As Integer
        ' Variables de lineas
        Dim color_linea_selecc As Integer, grosor_linea_selecc As Integer, tipo_linea_selecc As Integer
        Dim linea_cerrada As Boolean
        Dim modo_relleno As Integer, color_relleno As Integer
        ' Variables de puntos
        Dim colorp As Integer, grosorp As Integer, tipop As Integer
        ' Variables de mallados
        Dim tipo As Integer, colors As Integer, LTypes As Integer

        ' Archivo a importar
        fich = nfich
        ' Missing or zero-length files are reported before any file number is taken, so nothing
        ' needs closing on this path.
        If Not File.Exists(fich) OrElse New FileInfo(fich).Length <= 0 Then
            MessageBox.Show(TranslateImporter("Legacy.FileUnavailable", fich),
                            TranslateImporter("Import.ErrorTitle"))
            Exit Sub
        End If
        ' The length is read once and used by CapacidadReservada to cap pre-reservations. This
        ' keeps a corrupt element count from asking for more room than the file could fill.
        longitudFichero = New FileInfo(fich).Length

        Try

            ' Reconsido si el archivo es realmente un RecMin
            nel = FreeFile()
            ' Only the first field is read, and then the file is closed again. Any other first
            ' field ends the import silently, with no message.
            FileOpen(nel, fich, OpenMode.Input, OpenAccess.Read, OpenShare.Default)
            marca = String.Empty
            Input(nel, marca)
            FileClose(New Integer() {nel})
            If marca <> "RecMin" Then Exit Sub


            ' chequea con el archivo en modo input
            nel = FreeFile()
            ' Reopened from the start, so the loop's first Input reads that same leading marker
            ' again, as the first record's marker field.
            FileOpen(nel, fich, OpenMode.Input, OpenAccess.Read, OpenShare.Default)

            ' Each pass reads a six-field header: marker, type tag, ent, sub1, ndat (the element
            ' count) and sub2. The marker is not checked again after the first record.
            Do While Not EOF(nel)

                Dim nombreTextura As String = String.Empty
                Input(nel, marca)
                Input(nel, linea)
                Input(nel, ent)
                Input(nel, sub1)
                Input(nel, ndat)
                Input(nel, sub2)

                ' Conversion only renames the tag. The record is then parsed with the layout of
                ' the branch it now matches.
                If (linasup = -1) AndAlso (linea = "LIN") Then
                    linea = "SUP"
                ElseIf (linasup = 1) AndAlso (linea = "SUP") Then
                    linea = "LIN"
                End If

                ' Surfaces need ent = 2 and sub1 = 4. A LIN record with ent = 3 that linasup = -1
                ' renames to SUP matches neither this branch nor the LIN one, so it reaches
                ' SaltarBloqueGenerico at the end.
                If (linea = "SUP") AndAlso (ent = 2) AndAlso (sub1 = 4) Then
                    ' Leemos un elemento superficial
                    If queabro <> "" AndAlso queabro <> "SUP" AndAlso queabro <> "TOT" Then
                        ' Dejamos el cursor del archivo badado
                        For n = 1 To (2 * sub1)
                            ' With sub1 = 4 this skips 8 header attributes, the same eight the
                            ' reading branch consumes, then ndat segments of six coordinates each.
                            ' The EOF checks stop quietly on a truncated file instead of throwing.
                            If EOF(nel) Then Exit For
                            Input(nel, nunk)
                        Next
                        For n = 1 To ndat
                            If EOF(nel) Then Exit For
                            Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                            Input(nel, x2) : Input(nel, y2) : Input(nel, z2)
                        Next
                    Else
                        ' Quiere leer una superficie
                        With proyecto.Superficies
                            ' Colour, width and line type, then one value read only to keep the
                            ' position.
                            Input(nel, cc) : Input(nel, ds) : Input(nel, es) : Input(nel, descarte)
                            Dim nombresSuperficie As String = String.Empty
                            Dim visibleSuperficie As Boolean = True
                            Dim capaSuperficie As String = String.Empty
                            Dim nombreCapa As String
                            Dim separadorCapa As Integer
                            Dim indiceCapa As Integer
                            Dim grupoCapa As GarmeRen.SurfaceGroup
                            ' The fourth value after the name is parsed as the visibility flag.
                            ' Unrecognised text leaves the group visible.
                            Input(nel, nombresSuperficie) : Input(nel, nunk) : Input(nel, nunk2) : Input(nel, capaSuperficie)
                            Select Case capaSuperficie.Trim().ToUpper()
                                Case "TRUE", "1", "S", "SI"
                                    visibleSuperficie = True
                                Case "FALSE", "0", "N", "NO"
                                    visibleSuperficie = False
                                Case Else
                                    visibleSuperficie = True
                            End Select
                            ' The same name cleanup is used by every entity type: a .las suffix is
                            ' dropped, a blank name gets a default, and only the text after the
                            ' last backslash is kept. For example, "C:\obra\talud.las" becomes
                            ' "talud", while "obra\" keeps its backslash because nothing follows
                            ' it.
                            If nombresSuperficie.EndsWith(".las", StringComparison.OrdinalIgnoreCase) Then
                                nombresSuperficie = nombresSuperficie.Substring(0, nombresSuperficie.Length - 4)
                            End If
                            If String.IsNullOrWhiteSpace(nombresSuperficie) Then
                                nombresSuperficie = "Superficie"
                            End If
                            nombreCapa = nombresSuperficie
                            separadorCapa = nombreCapa.LastIndexOf("\"c)
                            If separadorCapa >= 0 AndAlso separadorCapa < nombreCapa.Length - 1 Then
                                nombreCapa = nombreCapa.Substring(separadorCapa + 1)
                            End If
                            ' A new group is created for each record, and its draw item is ensured
                            ' before its properties are set. The edited group is then stored back
                            ' at the same index.
                            indiceCapa = .AddGroup(nombreCapa, 0)
                            proyecto.EnsureDrawItem(GarmeRen.TipoEntidad.Superficie, indiceCapa)
                            grupoCapa = .Groups(indiceCapa)
                            grupoCapa.Visible = visibleSuperficie
                            grupoCapa.ColorArgb = VB6ColorToARGB(cc)
                            grupoCapa.LineWidth = ds
                            grupoCapa.LineType = es
                            grupoCapa.RenderFlag = True
                            .Groups(indiceCapa) = grupoCapa
                            ' Each surface segment is assumed to take at least 12 bytes of file.
                            ' For example, ndat = 1,000,000 in a 600,000-byte file reserves only
                            ' 50,000.
                            .EnsureSegmentCapacity(CapacidadReservada(ndat, longitudFichero, 12))
                            ReportProgress(0.0, TranslateImporter("Progress.ReadingSurfaces", nombreCapa, 0, ndat))
                            ' Progress is reported every 10,000 segments as a percentage computed
                            ' in Double. With ndat = 25,000 it reports 40 and 80, then 100 after
                            ' the loop. With ndat = 0 the loop does not run and no division
                            ' happens.
                            For Contador As Integer = 1 To ndat
                                If Contador Mod 10000 = 0 Then
                                    ReportProgress(CDbl(Contador) * 100.0 / CDbl(ndat), TranslateImporter("Progress.ReadingSurfaces", nombreCapa, Contador, ndat))
                                End If
                                ' There is no EOF check here. A truncated file makes Input throw,
                                ' and the Catch below closes the file and shows the error.
                                Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                                Input(nel, x2) : Input(nel, y2) : Input(nel, z2)
                                Dim segment As GarmeRen.SurfaceSegment = Nothing
                                segment.StartPoint = New GarmeRen.Point3D(x1, y1, z1)
                                segment.EndPoint = New GarmeRen.Point3D(x2, y2, z2)
                                segment.GroupIndex = indiceCapa
                                segment.Id = 0
                                segment.SlopeY = 0.0F
                                ' Every segment repeats the group's colour, width and line type.
                                ' Id, slope and view points start empty.
                                segment.ColorArgb = VB6ColorToARGB(cc)
                                segment.LineType = es
                                segment.LineWidth = ds
                                segment.ViewStart = Nothing
                                segment.ViewEnd = Nothing
                                .AddSegmentToGroup(indiceCapa, segment)
                            Next
                            ' Runs once, after all ndat segments are in the group.
                            NormalizeImportedSurfaceGroup(proyecto, indiceCapa)
                            ReportProgress(100.0, TranslateImporter("Progress.ReadingCompleted"))
                        End With
                    End If

                ElseIf (linea = "LIN") AndAlso (sub1 = 4) Then
                    ' Vamos a importar lineas
                    If queabro <> "" AndAlso queabro <> "LIN" AndAlso queabro <> "TOT" Then
                        ' Dejamos el cursor donde está
                        For n = 1 To (ent * sub1)
                            ' Skips ent * sub1 header values: 8 when ent = 2 and 12 when ent = 3.
                            ' This matches the reading branch, which takes four extra values when
                            ' ent = 3.
                            If EOF(nel) Then Exit For
                            Input(nel, nunk3)
                        Next
                        For Contador As Integer = 1 To ndat
                            If EOF(nel) Then Exit For
                            Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                            Input(nel, x2) : Input(nel, y2) : Input(nel, z2)
                        Next
                    Else
                        ' Quiere leer la geometría
                        Input(nel, color_linea_selecc) : Input(nel, grosor_linea_selecc) : Input(nel, tipo_linea_selecc) : Input(nel, linea_cerrada)
                        Dim linea_selecc_name As String = String.Empty
                        Dim linea_selecc_font As String = String.Empty
                        Input(nel, linea_selecc_name) : Input(nel, modo_relleno) : Input(nel, color_relleno) : Input(nel, linea_selecc_font)
                        Dim lineVisible As Boolean = True
                        ' Records with ent = 3 carry a visibility flag plus three values read only
                        ' to keep the position. Otherwise the line group stays visible.
                        If (ent = 3) Then
                            Input(nel, lineVisible)
                            Input(nel, nunk) : Input(nel, nunk) : Input(nel, nunk)
                        End If
                        ' Line names lose either a .las or an .aas suffix, unlike surface names,
                        ' which only lose .las.
                        If linea_selecc_name.EndsWith(".las", StringComparison.OrdinalIgnoreCase) OrElse
                           linea_selecc_name.EndsWith(".aas", StringComparison.OrdinalIgnoreCase) Then
                            linea_selecc_name = linea_selecc_name.Substring(0, linea_selecc_name.Length - 4)
                        End If
                        If String.IsNullOrWhiteSpace(linea_selecc_name) Then
                            linea_selecc_name = "Linea"
                        End If

                        Dim nombreCapa As String = linea_selecc_name
                        Dim separadorCapa As Integer = nombreCapa.LastIndexOf("\"c)
                        If separadorCapa >= 0 AndAlso separadorCapa < nombreCapa.Length - 1 Then
                            nombreCapa = nombreCapa.Substring(separadorCapa + 1)
                        End If

                        With proyecto.Lineas
                            Dim indiceCapa As Integer = .AddGroup(nombreCapa)
                            proyecto.EnsureDrawItem(GarmeRen.TipoEntidad.Linea, indiceCapa)
                            Dim grupoCapa As GarmeRen.LineGroup = .Groups(indiceCapa)
                            grupoCapa.Visible = lineVisible
                            grupoCapa.LineWidth = grosor_linea_selecc
                            grupoCapa.LineType = tipo_linea_selecc
                            grupoCapa.Closed = linea_cerrada
                            grupoCapa.FillMode = modo_relleno
                            grupoCapa.BitmapName = linea_selecc_font
                            grupoCapa.ColorArgb = VB6ColorToARGB(color_linea_selecc)
                            grupoCapa.FillColorArgb = VB6ColorToARGB(color_relleno)
                            .Groups(indiceCapa) = grupoCapa
                            ' Twelve bytes per segment are assumed, as for surfaces.
                            .EnsureSegmentCapacity(CapacidadReservada(ndat, longitudFichero, 12))
                            ReportProgress(0.0, TranslateImporter("Progress.ReadingLines", nombreCapa, 0, ndat))
                            For Cont_Linea As Integer = 1 To ndat
                                Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                                Input(nel, x2) : Input(nel, y2) : Input(nel, z2)
                                ' Progress is checked after the six coordinates are read, with the
                                ' same 10,000-step rule as surfaces.
                                If Cont_Linea Mod 10000 = 0 Then
                                    ReportProgress(CDbl(Cont_Linea) * 100.0 / CDbl(ndat), TranslateImporter("Progress.ReadingLines", nombreCapa, Cont_Linea, ndat))
                                End If
                                Dim segmentoLinea As GarmeRen.LineSegment = Nothing
                                segmentoLinea.StartPoint = New GarmeRen.Point3D(x1, y1, z1)
                                segmentoLinea.EndPoint = New GarmeRen.Point3D(x2, y2, z2)
                                segmentoLinea.ColorArgb = VB6ColorToARGB(color_linea_selecc)
                                segmentoLinea.LineWidth = grosor_linea_selecc
                                segmentoLinea.LineType = tipo_linea_selecc
                                segmentoLinea.HasText = False
                                segmentoLinea.HasNetText = False
                                segmentoLinea.Text = String.Empty
                                segmentoLinea.Text2 = String.Empty
                                segmentoLinea.ViewStart = Nothing
                                segmentoLinea.ViewEnd = Nothing
                                .AddSegmentToGroup(indiceCapa, segmentoLinea)
                            Next
                            ReportProgress(100.0, TranslateImporter("Progress.ReadingCompleted"))
                            ' The closed flag is passed here as well as stored on the group.
                            NormalizeImportedLineGroup(proyecto, indiceCapa, linea_cerrada)
                        End With
                    End If

                ElseIf (linea = "PTS") AndAlso (sub1 = 4) Then
                    ' Vamos a importar puntos
                    If queabro <> "" AndAlso queabro <> "PTS" AndAlso queabro <> "TOT" Then
                        ' Dejamos el cursor donde está
                        For ti = 1 To 8
                            ' Points skip the same 8 header attributes, 4 more when ent = 3, then
                            ' ndat triples of coordinates. This branch accepts any ent.
                            If EOF(nel) Then Exit For
                            Input(nel, descarte)
                        Next
                        If ent = 3 Then
                            For ti = 1 To 4
                                If EOF(nel) Then Exit For
                                Input(nel, descarte)
                            Next
                        End If
                        For n = 1 To ndat
                            If EOF(nel) Then Exit For
                            Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                        Next
                    Else
                        ' Quiere leer la geometría
                        With proyecto.Puntos
                            Input(nel, colorp) : Input(nel, grosorp) : Input(nel, tipop) : Input(nel, descarte)
                            Dim nombrep As String = String.Empty
                            Dim vpuntoEntrada As Boolean = True
                            Input(nel, nombrep) : Input(nel, nunk) : Input(nel, nunk2) : Input(nel, nunk3)
                            ' A size of zero or below becomes 1 before it is stored on the group
                            ' and on each point.
                            If grosorp <= 0 Then grosorp = 1
                            If ent = 3 Then
                                Input(nel, vpuntoEntrada)
                                Input(nel, nunk) : Input(nel, nunk) : Input(nel, nunk)
                            End If
                            If String.IsNullOrWhiteSpace(nombrep) Then nombrep = "Puntos"
                            Dim nombreCapa As String = nombrep
                            Dim separadorCapa As Integer = nombreCapa.LastIndexOf("\"c)
                            If separadorCapa >= 0 AndAlso separadorCapa < nombreCapa.Length - 1 Then
                                nombreCapa = nombreCapa.Substring(separadorCapa + 1)
                            End If
                            Dim indiceCapa As Integer = .AddGroup(nombreCapa)
                            proyecto.EnsureDrawItem(GarmeRen.TipoEntidad.Punto, indiceCapa)
                            Dim grupoCapa As GarmeRen.PointGroup = .Groups(indiceCapa)
                            grupoCapa.Visible = vpuntoEntrada
                            grupoCapa.ColorArgb = VB6ColorToARGB(colorp)
                            grupoCapa.PointSize = grosorp
                            grupoCapa.PointType = tipop
                            grupoCapa.HasData = False
                            grupoCapa.HasText = False
                            grupoCapa.HasNetText = False
                            .Groups(indiceCapa) = grupoCapa
                            ' Points assume 6 bytes each when the reservation is capped.
                            .EnsurePointCapacity(CapacidadReservada(ndat, longitudFichero, 6))
                            ReportProgress(0.0, TranslateImporter("Progress.ReadingPoints", nombreCapa, 0, ndat))
                            For cont_puntos As Integer = 1 To ndat
                                Input(nel, x1) : Input(nel, y1) : Input(nel, z1)
                                If cont_puntos Mod 10000 = 0 Then
                                    ReportProgress(CDbl(cont_puntos) * 100.0 / CDbl(ndat), TranslateImporter("Progress.ReadingPoints", nombreCapa, cont_puntos, ndat))
                                End If
                                Dim punto As GarmeRen.PointEntity = Nothing
                                punto.Position = New GarmeRen.Point3D(x1, y1, z1)
                                punto.ColorArgb = VB6ColorToARGB(colorp)
                                punto.PointSize = grosorp
                                punto.HasText = False
                                punto.HasNetText = False
                                punto.Text = String.Empty
                                punto.Text2 = String.Empty
                                punto.HasData = False
                                punto.DataValue = 0.0F
                                punto.ViewPosition = Nothing
                                .AddPointToGroup(indiceCapa, punto)
                            Next
                            ReportProgress(100.0, TranslateImporter("Progress.ReadingCompleted"))
                        End With
                    End If

                ElseIf linea = "T3" AndAlso ent = 2 AndAlso sub1 = 4 Then
                    ' Vamos a importar triángulos
                    If queabro <> "" AndAlso queabro <> "T3" AndAlso queabro <> "TOT" Then
                        ' Leemos y olvidamos
                        For n = 1 To 8
                            ' Triangle records are skipped as 8 header values, then 12 values per
                            ' triangle: nine coordinates and three attribute values.
                            If EOF(nel) Then Exit For
                            Input(nel, descarte)
                        Next
                        For n = 1 To ndat
                            If EOF(nel) Then Exit For
                            Input(nel, x1) : Input(nel, y1) : Input(nel, z1) : Input(nel, x2)
                            Input(nel, y2) : Input(nel, z2) : Input(nel, x3) : Input(nel, y3)
                            Input(nel, z3) : Input(nel, descarte) : Input(nel, descarte) : Input(nel, descarte)
                        Next
                    Else
                        ' Quiere leer objetos de mallado
                        Dim triangulos As GarmeRen.TriangleManager = proyecto.Triangulos
                        With triangulos
                            Input(nel, tipo) : Input(nel, colors) : Input(nel, LTypes) : Input(nel, descarte)
                            ' Mesh type 4 is stored as 2. Other values pass through unchanged.
                            If tipo = 4 Then tipo = 2
                            Dim nombreTri As String = String.Empty
                            Dim visibleTri As Boolean = True
                            Input(nel, nombreTri) : Input(nel, nunk) : Input(nel, nunk2) : Input(nel, nunk3)
                            ' Visibility comes from the fourth value after the name. It is
                            ' accepted as a Boolean or a whole number, where non-zero means
                            ' visible. Any other type leaves the mesh visible.
                            If TypeOf nunk3 Is Boolean Then
                                visibleTri = CBool(nunk3)
                            ElseIf TypeOf nunk3 Is Integer OrElse TypeOf nunk3 Is Short OrElse TypeOf nunk3 Is Long Then
                                visibleTri = (CLng(nunk3) <> 0)
                            End If
                            If String.IsNullOrWhiteSpace(nombreTri) Then nombreTri = "Mallado"
                            Dim nombreCapa As String = nombreTri
                            Dim separadorCapa As Integer = nombreCapa.LastIndexOf("\"c)
                            If separadorCapa >= 0 AndAlso separadorCapa < nombreCapa.Length - 1 Then
                                nombreCapa = nombreCapa.Substring(separadorCapa + 1)
                            End If
                            Dim indiceCapa As Integer = .AddGroup(nombreCapa)
                            ' The vertex map is new for each group, so vertices reused through
                            ' GetOrCreateTriVertex are matched only within this group.
                            Dim vertexMap As New Dictionary(Of Point3DKey, Integer)()
                            proyecto.EnsureDrawItem(GarmeRen.TipoEntidad.Triangulo, indiceCapa)
                            Dim grupoCapa As GarmeRen.TriangleGroup = .Groups(indiceCapa)
                            grupoCapa.Visible = visibleTri
                            grupoCapa.MeshType = tipo
                            grupoCapa.ColorArgb = VB6ColorToARGB(colors)
                            .Groups(indiceCapa) = grupoCapa
                            .EnsureTriangleCapacity(CapacidadReservada(ndat, longitudFichero, 24))
                            ' The vertex count is ndat * 3 worked out in Long, so a large ndat
                            ' cannot overflow Integer before the cap is applied. For example, ndat
                            ' = 1,000,000 asks for 3,000,000 vertices, capped at file length / 6.
                            .EnsureVertexCapacity(CapacidadReservada(CLng(ndat) * 3, longitudFichero, 6))
                            ReportProgress(0.0, TranslateImporter("Progress.ReadingTriangulations", nombreCapa, 0, ndat))
                            For cont_tri As Integer = 1 To ndat
                                Input(nel, x1) : Input(nel, y1) : Input(nel, z1) : Input(nel, x2)
                                Input(nel, y2) : Input(nel, z2) : Input(nel, x3) : Input(nel, y3)
                                ' Each triangle ends with three attribute values: outline colour,
                                ' render colour, and either a texture id or a texture name.
                                Input(nel, z3) : Input(nel, nunk) : Input(nel, nunk2) : Input(nel, nunk3)
                                If cont_tri Mod 10000 = 0 Then
                                    ReportProgress(CDbl(cont_tri) * 100.0 / CDbl(ndat), TranslateImporter("Progress.ReadingTriangulations", nombreCapa, cont_tri, ndat))
                                End If
                                Dim vertice1 As New GarmeRen.Point3D(x1, y1, z1)
                                Dim vertice2 As New GarmeRen.Point3D(x2, y2, z2)
                                Dim vertice3 As New GarmeRen.Point3D(x3, y3, z3)
                                ' The corners are passed as 1, 3, 2, which reverses the order they
                                ' appear in the file.
                                Dim v1 As Integer = GetOrCreateTriVertex(triangulos, vertexMap, vertice1)
                                Dim v2 As Integer = GetOrCreateTriVertex(triangulos, vertexMap, vertice3)
                                Dim v3 As Integer = GetOrCreateTriVertex(triangulos, vertexMap, vertice2)
                                Dim outlineArgb As Integer = 0
                                Dim renderArgb As Integer = 0
                                ' The outline colour is used only when its field is a whole
                                ' number; otherwise it stays 0. The render colour falls back to
                                ' the outline colour when its own field is not a whole number.
                                If TypeOf nunk Is Integer OrElse TypeOf nunk Is Long OrElse TypeOf nunk Is Short Then
                                    outlineArgb = VB6ColorToARGB(CInt(nunk))
                                End If
                                If TypeOf nunk2 Is Integer OrElse TypeOf nunk2 Is Long OrElse TypeOf nunk2 Is Short Then
                                    renderArgb = VB6ColorToARGB(CInt(nunk2))
                                Else
                                    renderArgb = outlineArgb
                                End If
                                ' -1 and Nothing mean no texture. The name is cleared for each
                                ' triangle so a previous triangle's name is never carried over.
                                Dim textureId As Long = -1
                                nombreTextura = Nothing
                                If TypeOf nunk3 Is Integer OrElse TypeOf nunk3 Is Long OrElse TypeOf nunk3 Is Short Then
                                    textureId = CLng(nunk3)
                                ElseIf TypeOf nunk3 Is String Then
                                    nombreTextura = CStr(nunk3)
                                End If
                                ' The triangle is added first. Its render colour and smoothing
                                ' group 1 are then set on the stored copy, which is written back
                                ' at its index.
                                Dim triangleIndex As Integer = .AddTriangleToGroup(indiceCapa, v1, v2, v3, outlineArgb, textureId, nombreTextura, 0)
                                Dim tri As GarmeRen.Triangle = .Triangles(triangleIndex)
                                tri.RenderColorArgb = renderArgb
                                tri.SmoothingGroup = 1
                                .Triangles(triangleIndex) = tri
                            Next
                            ReportProgress(100.0, TranslateImporter("Progress.ReadingCompleted"))
                        End With
                    End If

                ElseIf linea = "TX0" Then
                    ' TX0, SON and BLK records, and every tag or header that fails the checks
                    ' above, are handed to SaltarBloqueGenerico with their header values.
                    SaltarBloqueGenerico(nel, ent, sub1, ndat, sub2)
                ElseIf linea = "SON" Then
                    SaltarBloqueGenerico(nel, ent, sub1, ndat, sub2)
                ElseIf linea = "BLK" Then
                    SaltarBloqueGenerico(nel, ent, sub1, ndat, sub2)
                Else
                    SaltarBloqueGenerico(nel, ent, sub1, ndat, sub2)
                End If
            Loop

            FileClose(New Integer() {nel})

        Catch ex As Exception
            ' The file number may already be closed, so a failure to close is ignored and only the
            ' original error is shown.
            Try
                FileClose(New Integer() {nel})
            Catch
            End Try
            MessageBox.Show(TranslateImporter("Legacy.ReadError", ex.HResult, ex.Source, ex.Message),
                            TranslateImporter("Import.ErrorTitle"))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the smaller of the requested count and what the file could hold at bytesPorElemento
    ''' bytes each, never above Integer.MaxValue. Zero or negative counts give 0. For example,
    ''' 10,000 elements in a 60,000-byte file at 24 bytes each gives min(10,000, 2,500) = 2,500.
    ''' </summary>
    Private Shared Function CapacidadReservada(elementos As Long, longitudFichero As Long, bytesPorElemento As Integer) As Integer
        ' La reserva previa no supera lo que el fichero puede contener realmente
        If elementos <= 0 Then Return 0
        Return CInt(Math.Min(Math.Min(elementos, longitudFichero \ bytesPorElemento), CLng(Integer.MaxValue)))
    End Function

    ''' <summary>
    ''' VB6 colours keep red in the low byte, green in the next and blue in the third, and this
    ''' rebuilds them as an opaque ARGB integer. For example, &amp;HFF gives r = 255, g = 0, b = 0
    ''' and alpha 255.
    ''' </summary>
    Private Shared Function VB6ColorToARGB(colVB6 As Integer) As Integer
        Dim r As Integer = colVB6 And &HFF
        Dim g As Integer = (colVB6 \ &H100) And &HFF
        Dim b As Integer = (colVB6 \ &H10000) And &HFF
        Return Color.FromArgb(255, r, g, b).ToArgb()
    End Function

    Public Shared Sub GuardarProyectoEnRMRX(proj As ProyectoGeom, filePath As String)
        ' Everything except deleted items is written, with Nothing as the third argument.
        ' XDocument.Save replaces any existing file at filePath.
        Dim Document As XDocument = GenerarRMRXDocumento(proj, RMRXExportMode.AllExceptDeleted, Nothing)
        Document.Save(filePath)
    End Sub

    ''' <summary>
    ''' The fourth value is A / 255, so A = 255 writes 1 and A = 0 writes 0; the invariant
    ''' culture keeps the decimal point independent of the system locale.
    ''' </summary>
    Private Shared Function ArgbToRgba(argb As Integer) As String
        Dim c As Color = Color.FromArgb(argb)
        Dim alpha As Double = CDbl(c.A) / 255.0
        ' R, G and B are written as whole numbers from 0 to 255, and only the alpha is fractional.
        Return String.Format("rgba({0}, {1}, {2}, {3})", c.R, c.G, c.B, alpha.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Groups an XmlWriter, a cancellation token and a callback that returns a Boolean into one
    ''' object that can be passed as a unit.
    ''' </summary>
    Private Class RecoveryWriterContext
        Public Writer As XmlWriter
        Public Cancellation As System.Threading.CancellationToken
        Public Unchanged As Func(Of Boolean)
    End Class

    Private Partial Class SavedTriangleTexture
        Private _Layer As GarmeRen.TriangleTextureLayer
        Private _Raster As GarmeRen.RasterImageEntity
    End Class

End Class
