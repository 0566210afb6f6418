' Opens data in the main window: it shows a block report for a project's block model, and imports
' files picked in an open dialog or dropped onto the window. The report path first captures a
' snapshot inside a progress dialog, then builds a report source from it and shows a modal report
' form, and finally disposes the snapshot's schema. The import paths map each file to a format
' code, choose or create a destination project through ObtenerProyectoDestino, and await
' ImportarEnProyectoAsync for one file at a time. In AbrirFicheroRecMin a pending viewport import,
' when set, sends every file into that import's view.
Imports MelviLor
Imports RMFreeCore
Imports GarmeRen
Imports RMFreeForms
Imports GalvaRo

Imports RMFreeForms.Services
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports RMFreeForms.Helpers
Imports System.IO
Imports GarmeRen.Block3D
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports RMFreeForms.Models
Imports System.Net.Http

Imports GarmeRen.Network

Imports System.Windows.Media.Media3D
Imports System.Windows
Imports System.Runtime.CompilerServices
Imports RMFreeCore.Licensing
Imports QuavaRex.BlockReports
Imports RMFreeCore.Localization
Imports QuavaRex.BlockReports.Reporting
Imports RMFreeCore.Integrations.Minetrack
Imports System.Text.Json
Imports RMFreeCore.Security

Imports GalvaRo.ResourceMonitor
Imports System.Data.Common
Imports System.Reflection.Emit
Imports ACadSharp
Imports RMFreeCore.Services

Imports GarmeRen.Export
Imports GarmeRen.Network.Results
Imports RMFreeCore.Models
Imports GalvaRo.Blocks
Imports RMFreeCore.Database
Imports GarmeRen.Providers
Imports QuavaRex.PitOptimization

Imports GarmeRen.Blockmodel.Computation

Imports OreControl.TableSpec


Imports RMFreeForms.Services.MenuConfiguration
Imports GarmeRen.Blockmodel.Reblock
Imports SharpDX
Imports RMFreeCore.Units
Imports System.Reflection.Metadata
Imports DalleTo


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does nothing unless BlockReportTableOperations.Available accepts the project and index. The
    ''' snapshot is filled inside the progress dialog's work function and is read only after
    ''' ShowDialog returns.
    ''' </summary>
    Public Async Sub OpenActiveBlockReport(view As DrawViewWinForms, index As Integer)
        Dim m = view.Proyecto
        If Not BlockReportTableOperations.Available(m, index) Then Return
        Dim snapshot As BlockReportTableOperations.Source = Nothing
        Dim dialog = New GeometryExportProgressWindow(
            Function(progress, cancellation)
                ' The lambda writes the outer snapshot variable, so the captured data is still
                ' there once the modal dialog closes. No progress is reported and the cancellation
                ' token is passed on to Capture.
                snapshot = BlockReportTableOperations.Capture(m, index, cancellation)
                Return Task.CompletedTask
            End Function,
            "ReportBLK") With {.Owner = Me}
        ' Copies the main window's background and foreground brushes into the dialog's resources,
        ' so those keys resolve to the same brushes there.
        Dim dialogBrushKeys = New String() {"AppBackgroundBrush", "AppForegroundBrush"}
        For Each brushKey In dialogBrushKeys
            dialog.Resources(brushKey) = FindResource(brushKey)
        Next
        dialog.ShowDialog()
        Try
            ' A capture failure is rethrown so the Catch shows it as a warning. An unsuccessful
            ' run returns quietly, and the Finally still disposes the schema.
            If dialog.Failure IsNot Nothing Then Throw dialog.Failure
            If Not dialog.Succeeded Then Return
            Dim fields = snapshot.Snapshot.Fields
            Dim databaseContext = snapshot.Snapshot.Context?.DatabaseInfo
            ' No database context maps to "MDBFREE" and PostgreSql maps to "PostgreSQL". Both
            ' MariaDB and MySQL map to "MariaDB", and any other type uses its enum name.
            Dim databaseType = If(databaseContext Is Nothing, "MDBFREE",
                If(databaseContext.TipoDb = BlockDatabaseType.PostgreSql, "PostgreSQL",
                If(databaseContext.TipoDb = BlockDatabaseType.MariaDB OrElse databaseContext.TipoDb = BlockDatabaseType.MySQL, "MariaDB", databaseContext.TipoDb.ToString())))
            Dim reportSource = New ReportBlockSource With {
                .Name = snapshot.Snapshot.Name,
                .Origin = snapshot.Origin,
                .Count = snapshot.BlockCount,
                .Schema = snapshot.Schema,
                .VolumeField = snapshot.VolumeField,
                .WeightField = snapshot.WeightField,
                .FactorField = snapshot.FactorField,
                .DatabaseType = databaseType,
                .GradeFields = fields.Where(Function(f) f.IsLey AndAlso BlockFieldFilter.IsNumeric(f)).Select(Function(f) f.Name).ToArray()}
            ' Grade fields are the IsLey fields that BlockFieldFilter.IsNumeric accepts. When
            ' there are none, the volume field alone keeps the list from being empty.
            If reportSource.GradeFields.Length = 0 Then reportSource.GradeFields = {snapshot.VolumeField}
            ' The first IsLito field groups the report, or an empty string when there is no such
            ' field.
            reportSource.GroupField = If(fields.FirstOrDefault(Function(f) f.IsLito)?.Name, "")
            ' Each read runs on the thread pool with the form's token passed to both Task.Run and
            ' Read. The snapshot and its schema stay open until the form is closed, because the
            ' Finally runs only after the Using block.
            reportSource.Read = Function(names, cancellation) Task.Run(Function() BlockReportTableOperations.Read(snapshot, names, cancellation), cancellation)
            Using reportForm = New ParallelBlockReportForm(
                reportSource,
                LocalizationService.CurrentCulture,
                Function() LicenseSession.Service.Current,
                AddressOf MinetrackDefaults.TryRead,
                Nothing)
                ' The WPF window's handle becomes the owner, so the WinForms report form is modal
                ' over this window.
                reportForm.ShowDialog(New WinFormsWindowOwner(New WindowInteropHelper(Me).Handle))
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, LocalizationService.T("ReportBLK", "Failed", ReportBLKError(ex)),
                LocalizationService.T("ReportBLK", "Menu"), MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            ' The null check covers a dialog that failed or was cancelled before Capture assigned
            ' the snapshot.
            snapshot?.Schema.Dispose()
        End Try
    End Sub

    Private Async Sub AbrirFicheroRecMin(ByVal tipo As String, ByVal newProj As Boolean)
        ' The seed project is the pending import's project, or otherwise the active one. It sets
        ' the dialog's initial folder and is passed on to each import.
        Dim pending = _viewportImport
        Dim importSeed = If(pending IsNot Nothing, pending.View?.Proyecto, Nothing)
        If importSeed Is Nothing Then importSeed = GetActiveProyecto()

        Dim ufd As New Microsoft.Win32.OpenFileDialog
        ufd.InitialDirectory = _fileFolders.InitialDirectory(importSeed, tipo)
        ufd.Title = TranslateMainWindow("OpenFiles.Title")
        ufd.Multiselect = True
        ' The filter follows the requested type, and any unlisted type gets the all-files filter.
        Select Case tipo.ToUpperInvariant
            Case "LIN" : ufd.Filter = TranslateMainWindow("OpenFiles.LinesFilter")
            Case "TOT" : ufd.Filter = TranslateMainWindow("OpenFiles.SceneFilter")
            Case "SUP" : ufd.Filter = TranslateMainWindow("OpenFiles.SurfacesFilter")
            Case "PTS" : ufd.Filter = TranslateMainWindow("OpenFiles.PointsFilter")
            Case "T3" : ufd.Filter = TranslateMainWindow("OpenFiles.TriangulationsFilter")
            Case "RMRX" : ufd.Filter = TranslateMainWindow("OpenFiles.RmrxFilter")
            Case "DXF" : ufd.Filter = TranslateMainWindow("OpenFiles.DxfFilter")
            Case "SHP" : ufd.Filter = LocalizationService.T("ShapeImport", "Filter")
            Case "RASTER" : ufd.Filter = TranslateMainWindow("OpenFiles.RasterFilter")
            Case Else : ufd.Filter = TranslateMainWindow("OpenFiles.AllFilter")
        End Select
        If ufd.ShowDialog <> True Then Return
        ' Only the first file forces a new project; subsequent files reuse it.
        Dim forceNewProjectPerFile = newProj
        Dim seedForm As DrawViewWinForms = Nothing
        For Each File In ufd.FileNames
            Dim ext = Path.GetExtension(File).ToUpperInvariant
            ' The extension takes priority over the requested type. For example, "a.su" opened
            ' with tipo "DXF" becomes "SUP", while "a.dwg" stays "DXF".
            Dim formatType = If(ext = ".LIN", "LIN", If(ext = ".TOT", "TOT", If(ext = ".SU", "SUP", If(ext = ".PTS", "PTS", If(ext = ".T3", "T3", If(ext = ".RMRX", "RMRX", tipo.ToUpperInvariant))))))
            ' An RMRX file forces its own new project only when there is no pending import and
            ' either a new project was asked for or none is active.
            Dim forceNewForFile = pending Is Nothing AndAlso formatType = "RMRX" AndAlso (newProj OrElse Not HayProyectoActivo())
            ' With a pending import, every file goes into that import's view. Otherwise the
            ' destination is chosen with the file name as its project name.
            Dim v = If(pending IsNot Nothing, pending.View, ObtenerProyectoDestino(forceNewProjectPerFile OrElse forceNewForFile, System.IO.Path.GetFileName(File)))
            ' A skipped file does not clear forceNewProjectPerFile, so the next file still forces
            ' a new project.
            If v Is Nothing Then Continue For
            seedForm = v
            Await ImportarEnProyectoAsync(v, File, formatType, pending, importSeed, forceNewForFile, False)
            forceNewProjectPerFile = False
        Next
        ' VerTodo runs only when a new project was requested and at least one file found a
        ' destination, and it acts on the last destination's form.
        If newProj AndAlso seedForm IsNot Nothing AndAlso seedForm.Frm IsNot Nothing Then
            seedForm.Frm.VerTodo()
        End If
    End Sub

    ''' <summary>
    ''' Import methods 
    ''' </summary>
    Private Async Sub AbrirFicheroRecMin_antes(ByVal tipo As String, ByVal newProj As Boolean)
        ' Follows the same steps as AbrirFicheroRecMin, but it has no pending import, no initial
        ' folder and no SHP filter case. Each file is imported with no seed project and no forced
        ' flag.
        Dim ufd As New Microsoft.Win32.OpenFileDialog
        ufd.Title = TranslateMainWindow("OpenFiles.Title")
        ufd.Multiselect = True
        Select Case tipo.ToUpperInvariant
            Case "LIN" : ufd.Filter = TranslateMainWindow("OpenFiles.LinesFilter")
            Case "TOT" : ufd.Filter = TranslateMainWindow("OpenFiles.SceneFilter")
            Case "SUP" : ufd.Filter = TranslateMainWindow("OpenFiles.SurfacesFilter")
            Case "PTS" : ufd.Filter = TranslateMainWindow("OpenFiles.PointsFilter")
            Case "T3" : ufd.Filter = TranslateMainWindow("OpenFiles.TriangulationsFilter")
            Case "RMRX" : ufd.Filter = TranslateMainWindow("OpenFiles.RmrxFilter")
            Case "DXF" : ufd.Filter = TranslateMainWindow("OpenFiles.DxfFilter")
            Case "RASTER" : ufd.Filter = TranslateMainWindow("OpenFiles.RasterFilter")
            Case Else : ufd.Filter = TranslateMainWindow("OpenFiles.AllFilter")
        End Select
        If ufd.ShowDialog <> True Then Return
        ' Only the first file forces a new project; additional files reuse it instead of creating more.
        Dim forceNewProjectPerFile = newProj
        For Each File In ufd.FileNames
            Dim ext = Path.GetExtension(File).ToUpperInvariant
            Dim fmt = If(ext = ".LIN", "LIN", If(ext = ".TOT", "TOT", If(ext = ".SU", "SUP", If(ext = ".PTS", "PTS", If(ext = ".T3", "T3", If(ext = ".RMRX", "RMRX", tipo.ToUpperInvariant))))))
            Dim v = ObtenerProyectoDestino(forceNewProjectPerFile, System.IO.Path.GetFileName(File))
            ' A file without a destination is skipped and the new-project flag stays set for the
            ' next file.
            If v Is Nothing Then Continue For
            Await ImportarEnProyectoAsync(v, File, fmt, Nothing, Nothing, False, False)
            forceNewProjectPerFile = False
        Next
    End Sub

    ''' <summary>
    ''' Ignores drops without file data. Files with unlisted extensions are skipped silently, and
    ''' the rest are imported one after another.
    ''' </summary>
    Private Async Sub Window_Drop(sender As Object, e As System.Windows.DragEventArgs)
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing Then Return
        ' New project for block layout files or when no project is active
        Dim recognized = New String() {".LIN", ".TOT", ".SU", ".SUP", ".PTS", ".T3", ".RMRX",
                                             ".DXF", ".DWG", ".SHP", ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG", ".JP2"}
        For Each File In files
            Dim ext = Path.GetExtension(File).ToUpperInvariant
            If Not recognized.Contains(ext) Then Continue For
            Dim esRmrx = (ext = ".RMRX")
            ' An RMRX file always asks for a new project. Other files ask for one only when
            ' HayProyectoActivo is false, which is checked again for each file.
            Dim v = ObtenerProyectoDestino(esRmrx OrElse Not HayProyectoActivo(), System.IO.Path.GetFileName(File))
            ' Non-RMRX files are passed an empty format code, unlike the dialog path, which maps
            ' extensions to codes.
            Await ImportarEnProyectoAsync(v, File, If(esRmrx, "RMRX", ""), Nothing, Nothing, esRmrx, False)
        Next
        ' The event is marked handled only after every import has been awaited; the early returns
        ' leave it unhandled.
        e.Handled = True
    End Sub

End Class
