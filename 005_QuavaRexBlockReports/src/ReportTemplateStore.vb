' Keeps named report layout templates in a writable XML catalog, layered over a seed catalog read
' from beside the host. List, Save, Delete and Rename all work on the merged view from Combined.
' In that view, local entries override seed entries, and DeletedNames hides seed entries the user
' removed. Every change runs through Mutate: it holds a per-file named mutex, rereads the catalog
' with ReadCatalog, applies the edit and writes it back through a temporary file. The first List
' call on an instance may copy a legacy catalog into an empty local one, keeping only layout
' settings.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Threading

Public NotInheritable Class ReportTemplateStore
    ''' <summary>
    ''' Path relative to the host folder for the default seed; its file name also names the legacy
    ''' and user-data catalogs.
    ''' </summary>
    Public Const RelativeCatalog As String = "Plantillas/ReportBLK/Plantillas.xml"
    ''' <summary>
    ''' Seed catalog merged below the local one, and the legacy catalog used only by the one-time
    ''' migration in List.
    ''' </summary>
    Private ReadOnly _seed, _legacy As String
    ''' <summary>
    ''' Set after List's first migration check so later calls skip it; it stays False if that check
    ''' throws.
    ''' </summary>
    Private _migrationChecked As Boolean
    ''' <summary>
    ''' Set to a message key when the legacy catalog can't be read or fails validation; the
    ''' migration is then skipped, not retried by this instance.
    ''' </summary>
    Public Property MigrationWarning As String
    Public ReadOnly Property FilePath As String

    ''' <summary>
    ''' Blank arguments take the defaults: the catalog in the user data, the seed catalog beside the
    ''' host, and the catalog of the legacy report folder. A catalog asked for inside the host's
    ''' folder, or one that can't be written, goes to the user data instead.
    ''' </summary>
    Public Sub New(fileName As String, seedFile As String, legacyFile As String, hostDirectory As String, storage As RMFreeCore.Common.RecMinUserStorage)
        storage = If(storage, RMFreeCore.Common.RecMinUserStorage.Default)
        hostDirectory = If(hostDirectory, AppDomain.CurrentDomain.BaseDirectory)
        _seed = If(seedFile, Path.Combine(hostDirectory, RelativeCatalog))
        ' With no reports source the legacy path is empty, and the File.Exists check in List then
        ' never starts a migration.
        _legacy = If(legacyFile, If(storage.Sources.Reports Is Nothing, "", Path.Combine(storage.Sources.Reports, Path.GetFileName(RelativeCatalog))))
        ' The user-data fallback is taken for a blank name, for a file whose folder lies under the
        ' host folder, or when the write probe fails; the probe creates the target folder as a
        ' side effect.
        FilePath = If(String.IsNullOrWhiteSpace(fileName) OrElse Under(Path.GetDirectoryName(Path.GetFullPath(fileName)), hostDirectory) OrElse Not CanWriteCatalog(fileName), Path.Combine(storage.ReportDirectory, Path.GetFileName(RelativeCatalog)), Path.GetFullPath(fileName))
    End Sub
    Private Shared Function Under(directory As String, root As String) As Boolean
        ' A separator is appended to both full paths before the case-insensitive prefix test, so
        ' C:\App\Data counts as under C:\App but C:\AppData does not; a blank root contains
        ' nothing.
        Return Not String.IsNullOrWhiteSpace(root) AndAlso (Path.GetFullPath(directory).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar).StartsWith(Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Probes writability by opening an existing catalog for read/write and creating a uniquely
    ''' named scratch file that deletes itself on close. Only IO and access errors give False; other
    ''' exceptions reach the constructor.
    ''' </summary>
    Private Shared Function CanWriteCatalog(fileName As String) As Boolean
        Try
            Dim folder = Path.GetDirectoryName(fileName)
            Directory.CreateDirectory(folder)
            If File.Exists(fileName) Then
                Using stream As New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                End Using
            End If
            Using stream As New FileStream(Path.Combine(folder, ".write-" & Guid.NewGuid().ToString("N")), FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
            End Using
            Return True
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    Public Shared Function ValidName(value As String) As String
        ' Trimming and composed Unicode form come before the checks, so a name typed with
        ' combining accents compares equal to its precomposed spelling.
        Dim name = If(value, "").Trim().Normalize(NormalizationForm.FormC)
        If name.Length = 0 OrElse name.Length > 160 OrElse name.Any(AddressOf Char.IsControl) Then Throw New ArgumentException("TemplateNameInvalid")
        Return name
    End Function

    Public Shared Function ReadCatalog(fileName As String) As ReportTemplateCatalog
        ' A missing catalog reads as empty rather than failing, which List treats as a candidate
        ' for migration.
        If Not File.Exists(fileName) Then Return New ReportTemplateCatalog()
        Try
            ' DTDs are refused and no resolver is set, so the catalog can't pull in external
            ' entities.
            Dim settings As New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Dim imported As Boolean
            Using reader = XmlReader.Create(fileName, settings)
                reader.MoveToContent()
                ' A ReportTemplates root is the store's own format; any other root goes to the
                ' older template reader and is flagged as imported.
                If reader.LocalName = "ReportTemplates" Then
                    ReadCatalog = DirectCast(New XmlSerializer(GetType(ReportTemplateCatalog)).Deserialize(reader), ReportTemplateCatalog)
                Else
                    imported = True
                    ReadCatalog = New ReportTemplateCatalog() With {.Templates = PlantillasInformeNuevo.Abrir(fileName)}
                    For Each item In ReadCatalog.Templates
                        ' Imported layouts that show volume but have neither a positive block
                        ' volume nor a volume field default the block volume to 1.
                        If item.Configuracion.MostrarVolumen AndAlso item.Configuracion.VolumenBloque <= 0D AndAlso item.Configuracion.CampoVolumenBloque = "" Then item.Configuracion.VolumenBloque = 1D
                    Next
                End If
            End Using
            ' A catalog whose lists came back null is rejected instead of being used half-built.
            If ReadCatalog.Templates Is Nothing OrElse ReadCatalog.DeletedNames Is Nothing Then Throw New InvalidDataException()
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item In ReadCatalog.Templates
                item.Nombre = ValidName(item.Nombre)
                ' Duplicates are tolerated only in imported catalogs, where later copies get a
                ' suffix: a second Ventas becomes Ventas (2). The base is cut to stay within 160
                ' characters, e.g. 156 characters plus " (2)".
                If imported Then
                    Dim baseName = item.Nombre, suffix = 1
                    Do While seen.Contains(item.Nombre)
                        suffix += 1
                        Dim marker = " (" & suffix.ToString(CultureInfo.InvariantCulture) & ")"
                        item.Nombre = baseName.Substring(0, Math.Min(baseName.Length, 160 - marker.Length)) & marker
                    Loop
                End If
                ' In the store's own format a case-insensitive duplicate invalidates the whole
                ' catalog.
                If Not seen.Add(item.Nombre) Then Throw New InvalidDataException()
                MotorInformeNuevo.Validar(item.Configuracion, Nothing)
            Next
            ReadCatalog.DeletedNames = ReadCatalog.DeletedNames.Select(AddressOf ValidName).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Catch ex As XmlException
            Throw New InvalidDataException("TemplateCatalogInvalid", ex)
        Catch ex As InvalidOperationException
            Throw New InvalidDataException("TemplateCatalogInvalid", ex)
        Catch ex As ArgumentException
            Throw New InvalidDataException("TemplateCatalogInvalid", ex)
        Catch ex As InvalidDataException
            Throw New InvalidDataException("TemplateCatalogInvalid", ex)
        Catch ex As IOException
            Throw New IOException("TemplateCatalogUnavailable", ex)
        Catch ex As UnauthorizedAccessException
            Throw New IOException("TemplateCatalogUnavailable", ex)
        End Try
    End Function

    ''' <summary>
    ''' Seed entries go in first, unless the seed is the local file, then local deleted names remove
    ''' matching seed entries and local templates replace any same name. The sorted result holds
    ''' fresh objects with copied configurations, so callers can't alter catalog instances.
    ''' </summary>
    Private Function Combined(local As ReportTemplateCatalog) As List(Of PlantillaImportadaNueva)
        Dim dict As New Dictionary(Of String, PlantillaImportadaNueva)(StringComparer.OrdinalIgnoreCase)
        If Not String.Equals(_seed, FilePath, StringComparison.OrdinalIgnoreCase) Then
            ' A missing seed contributes nothing, but an invalid one throws, stopping every
            ' listing and mutation.
            For Each item In ReadCatalog(_seed).Templates : dict(item.Nombre) = item : Next
        End If
        For Each deleted In local.DeletedNames : dict.Remove(deleted) : Next
        For Each item In local.Templates : dict(item.Nombre) = item : Next
        Return dict.Values.OrderBy(Function(item) item.Nombre, StringComparer.CurrentCultureIgnoreCase).Select(Function(item) New PlantillaImportadaNueva() With {.Nombre = item.Nombre, .Configuracion = PlantillasInformeNuevo.Copiar(item.Configuracion)}).ToList()
    End Function

    Public Function List() As List(Of PlantillaImportadaNueva)
        If Not _migrationChecked Then
            Dim local = ReadCatalog(FilePath)
            ' Migration needs no local templates, no deleted names, an empty merged view and an
            ' existing legacy file.
            If local.Templates.Count = 0 AndAlso local.DeletedNames.Count = 0 AndAlso Combined(local).Count = 0 AndAlso File.Exists(_legacy) Then
                Dim migrated As List(Of PlantillaImportadaNueva) = Nothing
                Try : migrated = ReadCatalog(_legacy).Templates.Select(Function(item) New PlantillaImportadaNueva() With {.Nombre = item.Nombre, .Configuracion = LayoutOnly(item.Configuracion)}).ToList()
                Catch ex As IOException
                    MigrationWarning = "TemplateLegacyUnavailable"
                Catch ex As InvalidDataException
                    MigrationWarning = "TemplateLegacyUnavailable"
                Catch ex As ArgumentException
                    MigrationWarning = "TemplateLegacyUnavailable"
                End Try
                ' The emptiness test is repeated inside Mutate under the lock, so if another
                ' process filled the catalog meanwhile the legacy copy is not added.
                If migrated IsNot Nothing AndAlso migrated.Count > 0 Then Mutate(Sub(item) If item.Templates.Count = 0 AndAlso item.DeletedNames.Count = 0 AndAlso Combined(item).Count = 0 Then item.Templates.AddRange(migrated))
            End If
            _migrationChecked = True
        End If
        ' Each call rereads the file, so changes by other processes show up.
        Return Combined(ReadCatalog(FilePath))
    End Function

    ''' <summary>
    ''' Works on a copy, clearing the connection, source, filters and volume field, fixing block
    ''' volume at 1 and turning weight display on, so stored templates carry layout only. The result
    ''' is validated before use.
    ''' </summary>
    Private Shared Function LayoutOnly(config As ConfiguracionInformeNuevo) As ConfiguracionInformeNuevo
        Dim value = PlantillasInformeNuevo.Copiar(config)
        value.Conexion = New ConexionInformeNuevo() : value.Origen = "MDBFREE" : value.Tabla = "" : value.Esquema = "" : value.PredicadoSQL = "" : value.Filtros.Clear() : value.CampoVolumenBloque = "" : value.VolumenBloque = 1D : value.MostrarPeso = True
        MotorInformeNuevo.Validar(value, Nothing)
        Return value
    End Function

    ''' <summary>
    ''' Upserts ignoring case: the local entry is dropped and the name leaves DeletedNames, so
    ''' saving over a seed or deleted template makes it visible with the new layout. Returns the
    ''' normalized name actually stored.
    ''' </summary>
    Public Function Save(name As String, config As ConfiguracionInformeNuevo) As String
        Dim validated = ValidName(name), layout = LayoutOnly(config)
        Mutate(Sub(item)
                   item.Templates.RemoveAll(Function(value) String.Equals(value.Nombre, validated, StringComparison.OrdinalIgnoreCase))
                   item.DeletedNames.RemoveAll(Function(value) String.Equals(value, validated, StringComparison.OrdinalIgnoreCase))
                   item.Templates.Add(New PlantillaImportadaNueva() With {.Nombre = validated, .Configuracion = layout})
               End Sub)
        Return validated
    End Function

    Public Sub Delete(name As String)
        Dim validated = ValidName(name)
        Mutate(Sub(item)
                   ' Throwing here, inside Mutate, leaves the file unwritten; only a name visible
                   ' in the merged view can be deleted.
                   If Not Combined(item).Any(Function(value) String.Equals(value.Nombre, validated, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("TemplateNotFound")
                   item.Templates.RemoveAll(Function(value) String.Equals(value.Nombre, validated, StringComparison.OrdinalIgnoreCase))
                   ' The tombstone is what hides a seed template of that name; removing the local
                   ' entry alone would let it reappear.
                   If Not item.DeletedNames.Contains(validated, StringComparer.OrdinalIgnoreCase) Then item.DeletedNames.Add(validated)
               End Sub)
    End Sub

    Public Sub Rename(name As String, newName As String)
        Dim oldValue = ValidName(name), value = ValidName(newName)
        Mutate(Sub(item)
                   ' Checks against the merged view, so seed templates can be renamed; the clash
                   ' test skips the template itself, allowing ventas to become Ventas.
                   Dim templates = Me.Combined(item), existing = templates.FirstOrDefault(Function(x) String.Equals(x.Nombre, oldValue, StringComparison.OrdinalIgnoreCase))
                   If existing Is Nothing Then Throw New ArgumentException("TemplateNotFound")
                   If templates.Any(Function(x) String.Equals(x.Nombre, value, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(x.Nombre, oldValue, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("TemplateNameExists")
                   item.Templates.RemoveAll(Function(x) String.Equals(x.Nombre, oldValue, StringComparison.OrdinalIgnoreCase))
                   ' Clearing the new name after tombstoning the old matters for case-only
                   ' renames: ventas to Ventas adds ventas, then the case-insensitive removal
                   ' takes it out, so the renamed template stays visible.
                   If Not item.DeletedNames.Contains(oldValue, StringComparer.OrdinalIgnoreCase) Then item.DeletedNames.Add(oldValue)
                   item.DeletedNames.RemoveAll(Function(x) String.Equals(x, value, StringComparison.OrdinalIgnoreCase))
                   item.Templates.Add(New PlantillaImportadaNueva() With {.Nombre = value, .Configuracion = LayoutOnly(existing.Configuracion)})
               End Sub)
    End Sub

    Private Sub Mutate(action As Action(Of ReportTemplateCatalog))
        ' Hashing the upper-cased full path into the mutex name makes differently cased spellings
        ' of one path share a lock across processes in the session.
        Dim hash = ToHexString(Sha256HashData(Encoding.UTF8.GetBytes(Path.GetFullPath(FilePath).ToUpperInvariant())))
        Using mutex As New Mutex(False, "Local\RecMinX.ReportTemplates." & hash)
            Dim locked = False
            Try
                Try
                    ' Waits up to 4 seconds before reporting busy; an abandoned mutex still passes
                    ' ownership, so it counts as acquired.
                    locked = mutex.WaitOne(TimeSpan.FromSeconds(4))
                Catch ex As AbandonedMutexException
                    locked = True
                End Try
                If Not locked Then Throw New IOException("TemplateCatalogBusy")
                Dim local = ReadCatalog(FilePath)
                action(local)
                WriteCatalog(local)
            Catch ex As UnauthorizedAccessException
                Throw New IOException("TemplateCatalogUnavailable", ex)
            Catch ex As IOException When ex.Message <> "TemplateCatalogUnavailable" AndAlso ex.Message <> "TemplateCatalogBusy" AndAlso ex.Message <> "TemplateCatalogInvalid"
                Throw New IOException("TemplateCatalogUnavailable", ex)
            Finally
                ' Released only when owned, since releasing an unowned mutex throws.
                If locked Then mutex.ReleaseMutex()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Serializes to a uniquely named temp file beside the target, then swaps it in with
    ''' File.Replace keeping the old catalog as .bak, or moves it when none exists, so readers never
    ''' see a half-written file.
    ''' </summary>
    Private Sub WriteCatalog(catalog As ReportTemplateCatalog)
        Dim temp = FilePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            Using stream = File.Create(temp)
                Dim serializer As New XmlSerializer(GetType(ReportTemplateCatalog))
                serializer.Serialize(stream, catalog)
            End Using
            ' Up to four attempts: the first three IO or access failures wait 25, 50 and 75 ms,
            ' and a fourth failure propagates.
            For attempt = 0 To 3
                Try
                    If File.Exists(FilePath) Then
                        File.Replace(temp, FilePath, FilePath & ".bak", True)
                    Else
                        File.Move(temp, FilePath)
                    End If
                    Exit For
                Catch ex As IOException When attempt < 3
                    Thread.Sleep(25 * (attempt + 1))
                Catch ex As UnauthorizedAccessException When attempt < 3
                    Thread.Sleep(25 * (attempt + 1))
                End Try
            Next
        Finally
            ' Removes the temp file left when serialization or every swap attempt failed.
            If File.Exists(temp) Then File.Delete(temp)
        End Try
    End Sub

End Class
