' Loads a file into a project by picking one importer from the file's extension and the requested
' type in queabro. DWG files are first converted to DXF and loaded through a recursive call. Every
' other import runs under a lock on proyecto.SyncGeom. After DXF, RMRX or generic loads, group
' colours are copied onto triangles and render colours are recomputed for a fixed sun setting.
' Three private helpers skip values in a legacy numbered file, parse finite doubles in invariant
' culture, and reuse triangle vertex ids through a coordinate-keyed map.
Imports RMFreeCore
Imports GarmeRen
Imports osgeo

Imports System.Globalization

Partial Public Class RecMinImporter

    Public Shared Sub CargarRecMinEnProyecto(proyecto As ProyectoGeom, rutaFichero As String, queabro As String, linasup As Integer,
                                             Optional defaultNonGeoreferencedPixelSize As Double = 1.0,
                                             Optional cadWarnings As IList(Of String) = Nothing)
        ' ********************************************************************************************************
        ' *** Carga el fichero rutaFichero. Puede ser un MFI, un MFD, un DXF, un PTS, un RMRX o un RMRG          ***
        ' *** En queabro se indica el tipo de fichero a cargar                                                   ***
        ' ********************************************************************************************************

        ' añade la extensión por si autodetecta tipo

        Dim extension = System.IO.Path.GetExtension(rutaFichero).ToUpperInvariant

        ' The recursive call loads the converted DXF and passes Nothing for warnings, so the
        ' converter's warnings are copied into cadWarnings afterwards. Exit Sub keeps the DWG path
        ' out of the branches below.
        If extension = ".DWG" Then
            Using convert As New DwgConversion(rutaFichero)
                CargarRecMinEnProyecto(proyecto, convert.DxfPath, "DXF", linasup, defaultNonGeoreferencedPixelSize, Nothing)
                If cadWarnings IsNot Nothing Then
                    For Each w In convert.Warnings
                        cadWarnings.Add(w)
                    Next
                End If
            End Using
            Exit Sub
        End If

        ' The extension overrides queabro, so a .DXF or a raster extension is handled that way
        ' whatever type the caller asked for.
        If extension = ".DXF" Then queabro = "DXF"

        If RasterExtensions.Contains(extension) Then queabro = "RASTER"

        SyncLock proyecto.SyncGeom

            ' A PTS request whose extension is neither .CSV nor one of the GSLIB extensions falls
            ' through to OpenFichRecMin.
            If queabro = "PTS" And extension = ".CSV" Then
                ImportPointsCsvIntoActiveProject(proyecto, rutaFichero, Nothing, Nothing)
            ElseIf queabro = "PTS" AndAlso {".DAT", ".GSLIB", ".GSLIF", ".GSL"}.Contains(extension) Then
                ImportarGslibPoints(proyecto, rutaFichero, Nothing, Nothing, Nothing)
            ElseIf queabro = "RASTER" Then
                RasterImporter.ImportarRaster(proyecto, rutaFichero, defaultNonGeoreferencedPixelSize)
            ElseIf queabro = "DXF" Then
                DxfImporter.ImportarDXFCompleto(proyecto, rutaFichero)
                proyecto.Triangulos.PasarColorDeGrupoaTriangulos()
                ' The same two colour steps follow the DXF, RMRX and generic branches, but not the
                ' point or raster imports.
                proyecto.Triangulos.UpdateRenderColorsFromSun(220.0, 50.0, 0.6, True)
            ElseIf queabro = "RMRX" Then
                CargarRMRXEnProyecto(proyecto, rutaFichero, False, 0.0, 0.0)
                proyecto.Triangulos.PasarColorDeGrupoaTriangulos()
                proyecto.Triangulos.UpdateRenderColorsFromSun(220.0, 50.0, 0.6, True)
            Else
                OpenFichRecMin(proyecto, rutaFichero, queabro, linasup)
                proyecto.Triangulos.PasarColorDeGrupoaTriangulos()
                proyecto.Triangulos.UpdateRenderColorsFromSun(220.0, 50.0, 0.6, True)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Reads and discards numlininf*numcolinf values and then numlindat*numcoldat values from file
    ''' number fil1. Each loop stops at EOF, so a short file ends early without an error. For
    ''' example, 2x3 and 4x5 read 6 values and then 20.
    ''' </summary>
    Private Shared Sub SaltarBloqueGenerico(fil1 As Integer, numlininf As Integer, numcolinf As Integer, numlindat As Integer, numcoldat As Integer)

        'saltar bloque de valores inferiores
        Dim numtotinf As Integer = numlininf * numcolinf
        Dim varinutil As Object = Nothing
        Dim numtottot As Integer = numlindat * numcoldat
        For i As Integer = 1 To numtotinf
            If EOF(fil1) Then Exit For
            Input(fil1, varinutil)
        Next i


        'saltar bloque de valores intermedios
        For i As Integer = 1 To numtottot
            If EOF(fil1) Then Exit For
            Input(fil1, varinutil)
        Next

    End Sub

    ''' <summary>
    ''' Accepts only text that parses in invariant culture as a finite number. "1.5e3" gives 1500.
    ''' "NaN" and empty text return False, and value may already be overwritten when False is
    ''' returned.
    ''' </summary>
    Private Shared Function TryParseDoubleSeguro(txt As String, ByRef value As Double) As Boolean
        If String.IsNullOrWhiteSpace(txt) Then Return False

        If Not Double.TryParse(txt,
                           Globalization.NumberStyles.Float,
                           Globalization.CultureInfo.InvariantCulture,
                           value) Then
            Return False
        End If

        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' map must stay in step with triMgr across calls. A key already present returns its stored id.
    ''' Otherwise a new vertex is added with 0 and 0.0F, and its id is recorded.
    ''' </summary>
    Private Shared Function GetOrCreateTriVertex(triMgr As TriangleManager,
                                             map As Dictionary(Of Point3DKey, Integer),
                                             p As Point3D) As Integer


        Dim key As New Point3DKey(p)
        Dim id As Integer
        If map.TryGetValue(key, id) Then
            Return id
        End If

        id = triMgr.AddVertex(p, 0, 0.0F)
        map.Add(key, id)
        Return id
    End Function


End Class
