' Imports a geometry file into the project of a given drawing view, in one of two ways. With a
' viewport request, it reads the file into a temporary project and transfers that into a window of
' the current project. Otherwise it reads straight into the current project and records an
' undoable command from before and after snapshots. Both paths show progress in the status bar,
' report to the memory session, and remember the file unless it is a recovery copy.
Imports System.Windows.Controls.Ribbon
Imports MelviLor
Imports OfficeOpenXml
Imports System.IO
Imports System.Drawing.Printing
Imports SharpDX
Imports System.Windows.Markup
Imports System.Drawing.Text
Imports Microsoft.Win32
Imports System.Windows.Controls
Imports Microsoft.VisualBasic.FileIO
Imports osr_csharp
Imports DalleTo
Imports System.Windows.Forms
Imports RMFreeCore
Imports RMFreeCore.Localization

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Returns True only when the import and the refresh finish without an exception. Returns False
    ''' for a view with no project or for any caught failure.
    ''' </summary>
    Private Async Function ImportarEnProyectoAsync(view As DrawViewWinForms, fileName As String, tipoReal As String, Optional viewportRequest As ViewportImportRequest = Nothing, Optional folderContext As ProyectoGeom = Nothing, Optional asDocument As Boolean = False, Optional recoveryCopy As Boolean = False) As System.Threading.Tasks.Task(Of Boolean)
        Dim operationId As Guid = Nothing
        Dim trackedOperation As Boolean = False
        Dim proyecto = If(view Is Nothing, Nothing, view.Proyecto)
        If proyecto Is Nothing Then Return False
        ' DWG and DXF extensions always go to the DXF reader, whatever type the caller passed.
        If {".DWG", ".DXF"}.Contains(System.IO.Path.GetExtension(fileName).ToUpperInvariant()) Then
            tipoReal = "DXF"
        End If
        Dim warnings As New List(Of String)
        operationId = BeginMemoryOperation(MemoryMonitorWindow.T("Load"), fileName)
        ' Stays False until the refresh runs, so CompleteOperation learns whether the import
        ' actually finished.
        trackedOperation = False
        _statusClearTimer?.Stop()
        _showImporterProgress = True
        pbStatus.Minimum = 0
        pbStatus.Maximum = 100
        pbStatus.Value = 0
        pbStatus.Visibility = Visibility.Visible
        lblStatus.Text = Path.GetFileName(fileName)
        ' Yielding at Background priority lets the progress bar and file name render before the
        ' long read starts.
        Await System.Windows.Threading.Dispatcher.Yield(System.Windows.Threading.DispatcherPriority.Background)

        Try
            ' -------------------------------------------------------
            ' VIEWPORT TRANSFER
            ' -------------------------------------------------------
            If viewportRequest IsNot Nothing Then
                ' The temporary project is disposed when the Using block ends, after Add has
                ' copied its contents into the target window.
                Using transferredProject As New ProyectoGeom()
                    Await System.Threading.Tasks.Task.Run(Sub() ImportGeometryFile(transferredProject, fileName, tipoReal, _interfaceSettings.DefaultNonGeoreferencedPixelSize, warnings))
                    ViewportImportTransfer.Add(transferredProject, proyecto, viewportRequest.Window,
                        $"{ViewportImportText(NameOf(Title))}: {Path.GetFileName(fileName)}")
                End Using
                ' The target project may have been disposed during the awaited read, so the
                ' refresh is skipped in that case.
                If Not proyecto.IsDisposed Then PostImportRefresh(view)
                trackedOperation = True
                _fileFolders.RememberOpened(proyecto, folderContext, tipoReal, fileName)
                _recentFiles.Remember(fileName, tipoReal)
                ShowCadWarnings(fileName, warnings)
                Return True
            End If

            ' -------------------------------------------------------
            ' DOCUMENT IMPORT WITH UNDO/REDO
            ' -------------------------------------------------------
            Dim beforeSnapshot = ImportEditService.TakeSnapshot(proyecto)
            Await System.Threading.Tasks.Task.Run(Sub() ImportGeometryFile(proyecto, fileName, tipoReal, _interfaceSettings.DefaultNonGeoreferencedPixelSize, warnings))
            lblStatus.Text = "Actualizando proyecto..."
            Dim afterSnapshot = ImportEditService.TakeSnapshot(proyecto)
            Dim command = ImportEditService.BuildImportCommand(proyecto, beforeSnapshot, afterSnapshot, fileName)
            If command IsNot Nothing Then proyecto.RegistrarComandoEjecutado(command)
            PostImportRefresh(view)
            trackedOperation = True

            ' Recovery copies are kept out of both the folder memory and the recent files list.
            If Not recoveryCopy Then
                _fileFolders.RememberOpened(proyecto, folderContext, tipoReal, fileName)
            End If
            ' Opening as a document clears the undo history, so the import itself cannot be
            ' undone, and it marks the file as the opened document.
            If asDocument Then
                proyecto.CommandManager.Clear()
                proyecto.MarkDocumentOpened(fileName)
            End If
            If Not recoveryCopy Then
                _recentFiles.Remember(fileName, tipoReal)
            End If
            ShowCadWarnings(fileName, warnings)

        Catch shapeException As System.Exception When String.Equals(System.IO.Path.GetExtension(fileName),
            ".shp", System.StringComparison.OrdinalIgnoreCase)
            System.Windows.MessageBox.Show(Me,
                LocalizationService.T("ShapeImport", "Error", Path.GetFileName(fileName)) &
                System.Environment.NewLine & shapeException.Message,
                LocalizationService.T("ShapeImport", "Title"),
                System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)

        Catch ex As System.Exception
            ' The project is flagged as modified because the read may have changed it before it
            ' failed.
            proyecto.NotifyProyectoModificado()
            System.Windows.MessageBox.Show(Me,
                Path.GetFileName(fileName) & System.Environment.NewLine & ex.Message,
                TranslateMainWindow("Error.Title"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        Finally
            ' OperationId is assigned before Try, so this cleanup always reports the outcome and
            ' resets the status bar on every path.
            _memorySession?.CompleteOperation(operationId, trackedOperation)
            _showImporterProgress = False
            pbStatus.Value = 0
            pbStatus.Visibility = Visibility.Collapsed
            lblStatus.Text = TranslateMainWindow("Status.Ready")
        End Try
        Return trackedOperation
    End Function


End Class
