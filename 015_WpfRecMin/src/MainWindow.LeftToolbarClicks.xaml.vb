' Routes clicks from the left toolbar and the open popup to document, clipboard, import and
' undo/redo actions, choosing each action by the clicked element's Tag string. Clipboard paste and
' the drillhole and block-model dialogs take a project snapshot before and after the change, and
' they register the difference as a command on the project, so those imports reach the project
' history. The popup entries depend on two fields that the toolbar sets before it shows the popup.
' _viewportImport sends the database entries to a viewport import, and _abrirNuevoProyecto picks
' either a new project or the current one as the target. Undo and redo are awaited and guarded by
' a flag, so a second request is ignored while one is still running.
Imports System.Windows
Imports System.Windows.Media
Imports HelixToolkit.Wpf.SharpDX
Imports QuavaRex.BlockReports
Imports QuavaRex.Labels
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeForms
Imports GarmeRen
Imports WpfRecMin.Helpers


Partial Public Class MainWindow
  Inherits Window

  ''' <summary>
  ''' The handler is Async Sub so undo and redo can be awaited without blocking the UI thread. A
  ''' sender that is not a FrameworkElement is ignored, and a tag with no matching case does
  ''' nothing.
  ''' </summary>
  Private Async Sub Tool_Click(sender As Object, e As RoutedEventArgs)
    Dim btn As FrameworkElement = TryCast(sender, FrameworkElement)
    If Not btn Is Nothing Then
      ' Convert.ToString turns a Nothing Tag into an empty string, so no case matches it.
      Dim tag As String = Convert.ToString(btn.Tag)
        Select Case tag
          Case "new_document" : btnNuevaEscena_Click(Nothing, Nothing)
          Case "open_document" : OpenNativeDocument()
          Case "save_document" : SaveProjectDocument(GetActiveProyecto(), False)
          Case "save_document_as" : SaveProjectDocument(GetActiveProyecto(), True)
          ' Clearing _viewportImport makes the later "abrson" and "abrblk" entries use the normal
          ' import path instead of the viewport import.
          Case "open_new" : _viewportImport = Nothing : _abrirNuevoProyecto = True : MostrarPopupAbrir(btn)
          Case "open_add" : _viewportImport = Nothing : _abrirNuevoProyecto = False : MostrarPopupAbrir(btn)
          Case "open_view" : StartViewportImport(btn)
          Case "savermrx" : guardar_proyecto_en_RMRX()
          Case "exportdxf" : ExportVisibleDxf()
          Case "exportshape" : ExportVisibleShape()
          Case "savetot" : SaveProjectDocument(GetActiveProyecto(), True)
          Case "copyrmrx"
            Try
              Dim project As ProyectoGeom = GetActiveProyecto()
              If Not project Is Nothing Then
                ' The progress message is shown before the copy and replaced once it completes. An
                ' exception skips the completion message and shows an error box instead.
                MostrarMensajeTemporal(TranslateMainWindow("Clipboard.Copying"), 0)
                MelviLor.RecMinImporter.CopiarProyectoAlPortapapeles(project)
                MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
              End If
            Catch ex As Exception
              MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
            End Try
          Case "pastermrx"
            ' Paste targets the project of the active WinForms view. Without a view or a project,
            ' nothing happens.
            Dim pasteView As DrawViewWinForms = GetActiveWinFormsView()
            Dim project As ProyectoGeom = pasteView?.Proyecto
            If Not project Is Nothing Then
              Try
                Dim beforeSnapshot = ImportEditService.TakeSnapshot(project)
                MelviLor.RecMinImporter.leer_portapapeles_y_pegar_en_proyecto(project)
                ' Bounds are recalculated before the second snapshot, so the command and the
                ' refresh see the pasted geometry. A command is registered only when one is
                ' returned.
                project.RecalcularLimites3D()
                Dim afterSnapshot = ImportEditService.TakeSnapshot(project)
                Dim importCommand = ImportEditService.BuildImportCommand(project, beforeSnapshot, afterSnapshot, TranslateMainWindow("Command.PasteRmrx"))
                If Not importCommand Is Nothing Then project.RegistrarComandoEjecutado(importCommand)
                PostImportRefresh(pasteView)
              Catch ex As Exception
                MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
              End Try
            End If
          Case "undoescena"
            Dim undoView As DrawViewWinForms = GetActiveWinFormsView()
            ' Undo runs only when an active view exists. Errors are handled inside
            ' ExecuteProjectHistoryAsync.
            If Not undoView Is Nothing Then Await ExecuteProjectHistoryAsync(undoView, True)
          Case "redoescena"
            Dim redoView As DrawViewWinForms = GetActiveWinFormsView()
            If Not redoView Is Nothing Then Await ExecuteProjectHistoryAsync(redoView, False)
          Case "abrson"
            ' With a pending viewport import, the drillhole database opens in that viewport and
            ' the handler returns without closing the popup.
            If Not _viewportImport Is Nothing Then OpenDatabaseInViewport(True, _viewportImport) : Return
            popupAbrir.IsOpen = False
            Dim proj As DrawViewWinForms = ObtenerProyectoDestino(_abrirNuevoProyecto, TranslateMainWindow("Project.Drillholes"))
            If Not proj Is Nothing AndAlso Not proj.Proyecto Is Nothing Then
              Dim project As ProyectoGeom = proj.Proyecto
              Dim beforeSnapshot = ImportEditService.TakeSnapshot(project)
              ' The dialog is modal, and Using disposes it before the after-snapshot is taken.
              ' Groups the dialog added show up in the snapshot difference.
              Using formulario As New Frm_sondeos_select(project, _interfaceSettings.DarkMode, Nothing, Nothing)
                ConfigureSondeoDatabaseImport(formulario, project)
                RunMemoryAction(MemoryMonitorWindow.T("Database"), TranslateMainWindow("Project.Drillholes"), Sub() formulario.ShowDialog())
              End Using
              Dim afterSnapshot = ImportEditService.TakeSnapshot(project)
              Dim addCommand = ImportEditService.BuildAddedGroupsCommand(project, beforeSnapshot, afterSnapshot, TranslateMainWindow("Command.AddDrillholes"))
              If Not addCommand Is Nothing Then project.RegistrarComandoEjecutado(addCommand)
              ' Only a newly created target project calls VerTodoGlobal.
              If _abrirNuevoProyecto Then proj.VerTodoGlobal()
              PostImportRefresh(proj)
            End If
          Case "abrcapa" : popupAbrir.IsOpen = False : OpenCapa()
          Case "abrblk"
            ' This is the same viewport redirect as for drillholes, with False selecting the
            ' block-model database.
            If Not _viewportImport Is Nothing Then OpenDatabaseInViewport(False, _viewportImport) : Return
            popupAbrir.IsOpen = False
            Dim proj As DrawViewWinForms = ObtenerProyectoDestino(_abrirNuevoProyecto, TranslateMainWindow("Project.BlockModels"))
            If Not proj Is Nothing AndAlso Not proj.Proyecto Is Nothing Then
              Dim project As ProyectoGeom = proj.Proyecto
              Dim beforeSnapshot = ImportEditService.TakeSnapshot(project)
              Using formulario As New RecMinPro.Frm_blk_select(project, _interfaceSettings.DarkMode, Nothing)
                RunMemoryAction(MemoryMonitorWindow.T("Database"), TranslateMainWindow("Project.BlockModels"), Sub() formulario.ShowDialog())
              End Using
              Dim afterSnapshot = ImportEditService.TakeSnapshot(project)
              Dim addCommand = ImportEditService.BuildAddedGroupsCommand(project, beforeSnapshot, afterSnapshot, TranslateMainWindow("Command.AddBlockModels"))
              If Not addCommand Is Nothing Then project.RegistrarComandoEjecutado(addCommand)
              If _abrirNuevoProyecto Then proj.VerTodoGlobal()
              PostImportRefresh(proj)
            End If
          Case "abrlin" : OpenDatabaseLines()
          ' The format code tells AbrirFicheroRecMin which file type to open. Most entries close
          ' the popup after opening, but "abrshape" closes it first.
          Case "abrlinf" : AbrirFicheroRecMin("LIN", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrsup" : AbrirFicheroRecMin("SUP", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrpts" : AbrirFicheroRecMin("PTS", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrt3" : AbrirFicheroRecMin("T3", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrtot" : AbrirFicheroRecMin("TOT", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrrmrx" : AbrirFicheroRecMin("RMRX", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrdxf" : AbrirFicheroRecMin("DXF", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
          Case "abrshape" : popupAbrir.IsOpen = False : AbrirFicheroRecMin("SHP", _abrirNuevoProyecto)
          Case "abrima" : AbrirFicheroRecMin("RASTER", _abrirNuevoProyecto) : popupAbrir.IsOpen = False
        End Select
    End If
  End Sub

  ''' <summary>
  ''' Walks the visual tree depth-first and yields each matching child before its descendants.
  ''' Recursion nests one iterator per level. A Nothing root yields nothing.
  ''' </summary>
  Private Iterator Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
    If Not depObj Is Nothing Then
      For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
        Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
        If TypeOf child Is T Then Yield DirectCast(child, T)
        For Each childOfChild As T In FindVisualChildren(Of T)(child)
          Yield childOfChild
        Next
      Next
    End If
  End Function
  Private Async Function ExecuteProjectHistoryAsync(view As DrawViewWinForms, undoOperation As Boolean) As Task
    ' The running flag makes a request that arrives while another undo or redo is in progress
    ' return immediately.
    If view Is Nothing OrElse _projectHistoryOperationRunning Then Return
    Dim project As ProyectoGeom = view.Proyecto
    If project Is Nothing Then Return
    ' The flag is set and the undo/redo state updated before the await, so the UI reflects the
    ' running operation. Finally clears the flag on success, error and cancellation alike.
    _projectHistoryOperationRunning = True
    ActualizarEstadoUndoRedo()
    Try
      Dim changed As Boolean = If(undoOperation,
                                  Await project.UndoAsync(),
                                  Await project.RedoAsync())
      ' The view is refreshed only when UndoAsync or RedoAsync reports a change. Cancellation is
      ' caught and ignored silently.
      If changed Then RefreshAfterProjectChange(view)
    Catch ex As OperationCanceledException

    Catch ex As Exception
      ' Any other exception is reported in an error box. The flag is still reset afterwards.
      MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"), MessageBoxButton.OK, MessageBoxImage.Error)
    Finally
      _projectHistoryOperationRunning = False
      ActualizarEstadoUndoRedo()
    End Try
  End Function

End Class
