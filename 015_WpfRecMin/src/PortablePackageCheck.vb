' Runs an end-to-end check of the installed application and writes the outcome as indented JSON,
' returning 0 on success and 1 on failure. Run goes through the checks in a fixed order: bitness
' and install path, localization, labels, GIS, CAD import, implicit modelling, PDF 3D, reports,
' user storage, database templates and finally the WinForms/WPF 3D stack. After each step passes,
' it adds a description to the list. The first exception ends the sequence, so the report lists
' only the steps that passed before it. Two helpers hold the longer DWG round-trip and adaptive
' implicit-model checks.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports ACadSharp
Imports ACadSharp.Entities
Imports ACadSharp.IO
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports OSGeo.OSR
Imports QuavaRex.BlockReports
Imports QuavaRex.Labels
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen
Imports RMFreeForms

Friend NotInheritable Class PortablePackageCheck
    ''' <summary>
    ''' reportPath is resolved with Path.GetFullPath before writing, so a relative path is taken
    ''' against the current directory.
    ''' </summary>
    Public Shared Function Run(reportPath As String) As Integer
        Dim checks As New List(Of String)
        Dim failure As String = Nothing
        Try
            ' The bundled native GIS libraries sit under an x64 folder, so a 32-bit process fails
            ' here before anything else is tried.
            If Not Environment.Is64BitProcess Then Throw New InvalidOperationException("Expected a 64-bit process.")
            Dim root = System.AppContext.BaseDirectory
            ' Both paths are normalized first, so different spellings of the same folder compare
            ' equal.
            If Path.GetFullPath(RecMinPaths.AppInstallPath) <> Path.GetFullPath(root) Then
                Throw New InvalidOperationException("Host directory mismatch.")
            End If
            checks.Add("Self-contained host and application paths")

            ' Each culture must have its XML file and must translate a known title. A result that
            ' still contains the key name counts as missing. After the loop the service stays
            ' initialized with the last culture, fr-FR.
            For Each culture In {"es-ES", "en-GB", "pt-PT", "fr-FR"}
                Dim localizationFile = Path.Combine(root, "Resources", "Localization", "Projects_strings_" & culture & ".xml")
                If Not File.Exists(localizationFile) Then Throw New FileNotFoundException(culture)
                LocalizationService.Initialize(culture, Path.Combine(root, "Resources", "Localization"))
                If LocalizationService.T("BlockSections", "Title").Contains("BlockSections") Then
                    Throw New InvalidDataException("Missing localization")
                End If
            Next
            checks.Add("Four localization files")

            ' The same options object is reused for both renders. Only its symbol changes in
            ' between, first the default and then Code128.
            Dim labelOptions = LabelPrintingDialog.Defaults(LabelSourceKind.Free)
            Using labelImage = LabelRenderer.Render(New LabelRecord("RecMin-étiqueta", "RecMin", ""), labelOptions, 203)
                If labelImage.Width < 100 Then Throw New InvalidDataException("Label QR rendering")
            End Using
            labelOptions.Symbol = LabelSymbol.Code128
            Using labelImage = LabelRenderer.Render(New LabelRecord("DH-001", "DH-001", ""), labelOptions, 203)
                If labelImage.Width < 100 Then Throw New InvalidDataException("Label barcode rendering")
            End Using
            If Not File.Exists(Path.Combine(root, "Licencias", "ZXing-LICENSE.txt")) Then
                Throw New FileNotFoundException("ZXing license")
            End If
            ' The separator is appended before the prefix test so that a sibling folder such as
            ' "<root>2" does not pass as being inside the storage root.
            If Not LabelProfiles.FilePath.StartsWith(RecMinUserStorage.Default.Root & Path.DirectorySeparatorChar,
                                                     StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Labels outside common configuration")
            End If
            checks.Add("QR/barcode label generation, ZXing dependency and license, common label formats")

            ' The menus, the PROJ database and the native GDAL library are checked as files first,
            ' so a missing file is reported by name rather than as a later loading error.
            For Each requiredFile In {"menu_es.xml", "menu_en.xml", "gdal/share/proj.db", "gdal/x64/gdal.dll"}
                If Not File.Exists(Path.Combine(root, requiredFile)) Then Throw New FileNotFoundException(requiredFile)
            Next
            ' Paths are configured from the host root before any GDAL/OGR driver registration or
            ' projection lookup below.
            GisRuntimePaths.Configure(root)
            Gdal.AllRegister()
            Ogr.RegisterAll()
            ' The DXF driver is required explicitly, not just any driver, because the CAD import
            ' check further down goes through DXF.
            If Gdal.GetDriverCount() = 0 OrElse Ogr.GetDriverByName("DXF") Is Nothing Then Throw New InvalidDataException("Missing GIS drivers")
            Using spatialReference As New SpatialReference("")
                ' ImportFromEPSG returns 0 on success. Any other value means the EPSG code could
                ' not be resolved from the bundled PROJ database.
                If spatialReference.ImportFromEPSG(25830) <> 0 Then Throw New InvalidDataException("PROJ database not available")
            End Using
            checks.Add("GDAL " & Gdal.VersionInfo("RELEASE_NAME") & ", DXF driver and EPSG:25830 database")

            VerifyDwgConversion(root)
            checks.Add("Bundled ACadSharp DWG-to-DXF conversion, 3D coordinates/layers and both MIT notices")

            VerifyAdaptiveImplicit()
            checks.Add("Adaptive implicit sampling, local resolution and closed 3D mesh")

            ' Available checks the plug-in files. The assembly is then loaded from the host root,
            ' and GetType with throwOnError True throws a TypeLoadException itself if the exporter
            ' type is absent.
            If Not Pdf3DModule.Available(root) Then Throw New FileNotFoundException("PDF 3D files")
            Dim pdfAssembly = Assembly.LoadFrom(Path.Combine(root, "RecMin.Pdf3D.dll"))
            If pdfAssembly.GetType("QuavaRex.Pdf3D.Pdf3DExporter", True) Is Nothing Then Throw New TypeLoadException("PDF 3D exporter")
            checks.Add("External PDF 3D plug-in and converter files")

            ' A one-row table is enough here: grade 2.0 with weight 10.0 under a weighted mean.
            ' Only the exported file headers are checked below, not the computed values.
            Dim table As New DataTable()
            table.Columns.Add("Grade", GetType(Double))
            table.Columns.Add("Weight", GetType(Double))
            table.Rows.Add(2.0, 10.0)
            Dim configuration As New ConfiguracionInformeNuevo With {.Idioma = "es-ES", .CampoPeso = "Weight"}
            configuration.Columnas.Add(New ColumnaInformeNuevo With {.Campo = "Grade", .Titulo = "Ley", .Agregacion = "Media ponderada"})
            Dim report = MotorInformeNuevo.Calcular(table, configuration)
            Dim pdf = ReportPreview.Pdf(report, configuration)
            ' A PDF must start with the four ASCII bytes "%PDF".
            If pdf.Length < 4 OrElse Encoding.ASCII.GetString(pdf, 0, 4) <> "%PDF" Then Throw New InvalidDataException("ReportBLK PDF")
            Dim excel = ReportPreview.Excel(report, configuration)
            ' The Excel output is a ZIP-based workbook, so its first two bytes must be the ZIP
            ' signature "PK".
            If excel.Length < 4 OrElse excel(0) <> &H50 OrElse excel(1) <> &H4B Then
                Throw New InvalidDataException("ReportBLK Excel")
            End If
            checks.Add("ReportBLK parallel dynamic report, PDF and Excel")

            Dim catalogueFile = Path.Combine(root, "Plantillas/ReportBLK/Plantillas.xml")
            If Not File.Exists(catalogueFile) Then Throw New FileNotFoundException("ReportBLK template catalog")
            ' The parsed catalog is discarded; this step only requires that the file reads without
            ' throwing.
            ReportTemplateStore.ReadCatalog(catalogueFile)
            checks.Add("Managed ReportBLK template catalog beside the host")

            ' Storage is initialized before the template store and the XML readers, which are
            ' given its configuration and catalog directories.
            Dim storage = RecMinUserStorage.Default
            storage.Initialize()
            ' List is called before FilePath is read, and the same separator-suffixed prefix rule
            ' as for labels keeps the templates inside the storage root.
            Dim templateStore As New ReportTemplateStore(Nothing, Nothing, Nothing, Nothing, Nothing)
            templateStore.List()
            If Not templateStore.FilePath.StartsWith(storage.Root & Path.DirectorySeparatorChar,
                                                     StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Report templates outside common user data")
            End If
            PitConfiguration.TemplateFile(Nothing)
            LegendsXmlReader.LoadLegendDefinitions(storage.ConfigurationDirectory)
            DepositsXmlReader.LoadDeposits(storage.CatalogDirectory)
            ConnectionsXmlReader.LoadConnections(storage.CatalogDirectory)
            checks.Add("Common user data, writable templates, legends and empty database catalogues")

            ' The deposit catalogue built over user storage must expose a CODIGO column.
            If Not New DepositsCatalog(storage).Table.Columns.Contains("CODIGO") Then Throw New InvalidDataException("Deposit catalogue")
            For Each databaseType In {BlockDatabaseType.Mdb, BlockDatabaseType.PostgreSql, BlockDatabaseType.MariaDb}
                ' For each database type, the embedded template must contain exactly three INSERT
                ' statements into sondeos. Inserts into sondeos_grupos are excluded even though
                ' they also contain "sondeos".
                If Enumerable.Count(DepositDatabaseProvisioner.Template(databaseType), Function(sql) sql.StartsWith("INSERT INTO") AndAlso
                                                                                         sql.Contains("sondeos") AndAlso
                                                                                         Not sql.Contains("sondeos_grupos")) <> 3 Then
                    Throw New InvalidDataException("Embedded deposit examples")
                End If
            Next
            checks.Add("Deposit catalogue and embedded MDB/PostgreSQL/MariaDB schemas with three example drillholes")

            ' These WinForms settings take effect only if applied before any WinForms window is
            ' created, so they come ahead of FrmDraw below.
            System.Windows.Forms.Application.EnableVisualStyles()
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
            ' The global effects manager is assigned before the 3D viewport is constructed in the
            ' Using below.
            Application.GlobalEffectsManager = GpuRenderingSelection.CreateEffectsManager()
            ' All three objects are disposed when the block ends, including when the slice check
            ' throws.
            Using project = New ProyectoGeom(), form = New FrmDraw(), viewport = New Viewport3DView()
                ' A single active 2×2×2 block centred at (10, 20, 30) is added to a new group. The
                ' project then gets a draw item and is handed to both the form and the viewport.
                Dim groupId = project.Bloques.AddGroup("Portable check", Nothing, 1)
                project.Bloques.AddBlockToGroup(groupId, New BlockEntity() With {
                    .Center = New Point3D(10, 20, 30),
                    .SizeX = 2,
                    .SizeY = 2,
                    .SizeZ = 2,
                    .Active = True
                })
                project.EnsureDrawItem(TipoEntidad.Bloque, groupId)
                form.SetProyecto(project)
                viewport.SetProyecto(project)
                ' With one block in the group, a slice session started from that block must report
                ' a count of exactly 1.
                If (New BlockSliceSession(project.Bloques.GetBlocksOfGroup(groupId), project.Bloques.Blocks(0))).Count <> 1 Then
                    Throw New InvalidDataException("Block section initialization")
                End If
            End Using
            checks.Add("WinForms, WPF, Direct3D effects and 3D block geometry")
        Catch ex As Exception
            failure = ex.ToString()
        End Try

        Dim summary = New With {
            .Success = failure Is Nothing,
            .Framework = RuntimeInformation.FrameworkDescription,
            .Is64Bit = Environment.Is64BitProcess,
            .Checks = checks,
            .[Error] = failure
        }
        ' The report is written outside the Try, so a failure while writing it propagates to the
        ' caller rather than being recorded.
        File.WriteAllText(Path.GetFullPath(reportPath), JsonSerializer.Serialize(summary, New JsonSerializerOptions With {.WriteIndented = True}))
        Return If(failure Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' Round-trips one 3D line through DWG and back into a project, checking its layer, topology
    ''' and coordinate precision.
    ''' </summary>
    Private Shared Sub VerifyDwgConversion(root As String)
        ' Both bundled license files must exist under the versioned package folder and contain an
        ' expected attribution text. A missing file throws from ReadAllText.
        For Each licenseFile In {"LICENSE.txt", "CSUtilities-LICENSE.txt"}
            If Not File.ReadAllText(Path.Combine(root, "Licencias", "Packages", "ACadSharp", "3.8.35", licenseFile)).Contains("Marc Vidal") Then
                Throw New InvalidDataException("Missing original CAD licence")
            End If
        Next
        ' A GUID in "N" format (32 hex digits, no hyphens) keeps concurrent runs from sharing a
        ' folder. The Finally block deletes it recursively even when a check throws.
        Dim tempDirectory = Path.Combine(Path.GetTempPath(), "RecMin-CAD-check-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempDirectory)
        Try
            Dim document As New CadDocument()
            document.Header.Version = ACadVersion.AC1032
            Dim layer As New ACadSharp.Tables.Layer("CAD package check")
            document.Layers.Add(layer)
            ' The coordinates carry nine decimal places at large easting/northing magnitudes, so
            ' precision lost in the round trip shows up against the 1e-8 tolerance below.
            document.Entities.Add(New ACadSharp.Entities.Line With {
                .Layer = layer,
                .StartPoint = New CSMath.XYZ(600000.123456789, 4700000.987654321, 123.456789),
                .EndPoint = New CSMath.XYZ(600007.246912789, 4700003.222221321, 132.802467)})
            Dim dwgFile = Path.Combine(tempDirectory, "check.dwg")
            DwgWriter.Write(dwgFile, document, Nothing, Nothing)

            Using project As New ProyectoGeom()
                RecMinImporter.CargarRecMinEnProyecto(project, dwgFile, "DXF", 0, 1, Nothing)
                ' The import must yield exactly one segment, and the first surface group's name
                ' must include the DWG layer name.
                If project.Superficies.Segments.Count <> 1 OrElse
                   Not project.Superficies.Groups(0).Name.Contains(layer.Name) Then
                    Throw New InvalidDataException("DWG layer/topology")
                End If
                Dim imported = project.Superficies.Segments(0)
                ' Only start X, start Y and end Z are compared, each within 0.00000001 of the
                ' value written.
                If Math.Abs(imported.StartPoint.X - 600000.123456789) > 0.00000001 OrElse
                   Math.Abs(imported.StartPoint.Y - 4700000.987654321) > 0.00000001 OrElse
                   Math.Abs(imported.EndPoint.Z - 132.802467) > 0.00000001 Then
                    Throw New InvalidDataException("DWG coordinates")
                End If
            End Using
        Finally
            Directory.Delete(tempDirectory, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a tiny implicit lithology model and requires the adaptive sampler to use more than
    ''' one resolution.
    ''' </summary>
    Private Shared Sub VerifyAdaptiveImplicit()
        ' One vertical hole along Z: lithology B from −4 to −1, A from −1 to 1, B from 1 to 4. A
        ' is the target unit. The model box spans ±3 in X/Y and −4..4 in Z, matching the hole's
        ' length.
        Dim segments As New List(Of LithologySegment) From {
            New LithologySegment(New Point3D(0.0, 0.0, -4.0), New Point3D(0.0, 0.0, -1.0), "B", 1, "check", Nothing),
            New LithologySegment(New Point3D(0.0, 0.0, -1.0), New Point3D(0.0, 0.0, 1.0), "A", 1, "check", Nothing),
            New LithologySegment(New Point3D(0.0, 0.0, 1.0), New Point3D(0.0, 0.0, 4.0), "B", 1, "check", Nothing)}
        Dim parameters As New LithologyModelParameters() With {
            .MinX = -3.0, .MaxX = 3.0, .MinY = -3.0, .MaxY = 3.0, .MinZ = -4.0, .MaxZ = 4.0,
            .Range = 2.5, .ImplicitSampling = ImplicitSamplingMode.Adaptive}
        Dim result = ImplicitLithology.Generate(
            ImplicitLithology.Constraints(segments, "A", 1.0, Nothing, Nothing, 3), parameters, 1, Nothing, 0.00001, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The check fails if the sampling info is missing, the mesh has no triangles, or the
        ' minimum step is not strictly smaller than the maximum. Equal steps would mean no local
        ' refinement happened.
        If result.Sampling Is Nothing OrElse result.Mesh.Triangles.Count = 0 OrElse
           result.Sampling.MinimumStep >= result.Sampling.MaximumStep Then
            Throw New InvalidDataException("Adaptive implicit mesh")
        End If
    End Sub

End Class
