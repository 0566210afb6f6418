' Implements main-window commands that act on the last active project: saving a project file,
' exporting it to DXF on a background task, and opening two modeless tool dialogs for economic
' blocks and benched surface generation. Each dialog is single-instance through a window field.
' That field is reused while the form is alive, and its FormClosed handler clears it only if it
' still points at that same dialog. Event handlers check that the captured view is still the
' active one, and that the project, view or dialog are not disposed, before touching them. The
' benched surface command links a generation session, the project's modification event and the
' dialog's requests through closures that share a closing flag.
Imports MelviLor.MainFormCommands
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports ACadSharp
Imports ACadSharp.Blocks
Imports ACadSharp.Blocks.Block
Imports ACadSharp.Entities
Imports ACadSharp.IO
Imports ACadSharp.Tables
Imports gdal_csharp
Imports HelixToolkit.Wpf.SharpDX
Imports OreControl
Imports osr_csharp
Imports MelviLor
Imports GalvaRo
Imports GalvaRo.Earthworks
Imports GalvaRo.Earthworks.scop
Imports RMFreeForms
Imports GarmeRen
Imports GarmeRen.Exceptions
Imports DalleTo
Imports System.Text.Json
Imports System.Threading
Imports RMFreeCore.Localization
Imports RMFreeForms.Dialogs
Imports GarmeRen.UnitsNet.Units
Imports QuavaRex.Dxf
Imports RMFreeCore
Imports WpfRecMin.UIText

Partial Public Class MainWindow
    Inherits Window


#Region " 'GUARDAR ARCHIVO de PROYECTO "

    ''' <summary>
    ''' Delegates to SaveProjectDocument with False as its second argument and passes back whether
    ''' the save went through.
    ''' </summary>
    Private Function SaveProjectFile(p As ProyectoGeom) As Boolean
        Dim saved As Boolean = SaveProjectDocument(p, False)
        Return saved
    End Function

    ''' <summary>
    ''' Writes the project to the given path, then records the path in the recent-file list and
    ''' refreshes the workspace, with a saving message before and a saved message after. A Nothing
    ''' project returns before any message is shown.
    ''' </summary>
    Private Sub PersistProject(ByVal archivo As String, ByVal p As ProyectoGeom)

        If p Is Nothing Then Exit Sub

        MostrarMensajeTemporal(TranslateMainWindow("Message.SavingProject"), 20)
        p.SaveFile(archivo)

        ' The recent-file list is updated only after SaveFile returns, so a save that throws
        ' leaves the list unchanged.
        UpdateRecentFileList(archivo)

        RefreshWorkspace()

        MostrarMensajeTemporal(TranslateMainWindow("Message.ProjectSaved"), 5000)
    End Sub

#End Region


#Region " EXPORTAR A DXF "

    ''' <summary>
    ''' Asks for a target path named after the project file, runs the exporter through the
    ''' background task runner, and opens a message window only when the returned report holds
    ''' entries. Nothing happens without an active project.
    ''' </summary>
    Private Async Sub MnuExportarDxf_Click(sender As Object, e As RoutedEventArgs) Handles MnuExportarDxf.Click
        Dim proj = LastProjectoActivo
        If Not proj Is Nothing Then
            Dim salvarDialog As New Microsoft.Win32.SaveFileDialog()
            salvarDialog.Filter = "Archivos DXF (*.dxf)|*.dxf"
            ' Example: a project file named pit.prj suggests pit.dxf as the output name.
            salvarDialog.FileName = Path.GetFileNameWithoutExtension(proj.Archivo) & ".dxf"


            ' ShowDialog returns a Nullable Boolean and only True enters, so both Cancel and
            ' closing the dialog skip the export.
            If salvarDialog.ShowDialog() Then

                ' The lambda assigns report and it is read after the await; if the task never
                ' reaches that assignment it stays Nothing and the command ends silently.
                Dim report As DxfExportReport = Nothing
                Await RunBackgroundTask(Async Function(status, cancellation)

                                            ' The cancellation token supplied by RunBackgroundTask
                                            ' is forwarded so the export can observe cancellation.
                                            report = Await QuavaRex.Dxf.DxfExporter.ExportAsync(proj, salvarDialog.FileName, cancellation)

                                        End Function)

                If report Is Nothing Then Exit Sub

                ' An empty report has nothing to show, so the message window appears only when
                ' Count is above zero.
                If report.Count > 0 Then

                    Dim msgBox = New ConsoleMessages(Me)
                    msgBox.ShowMsgWindow(report.ToString)

                End If
            End If
        End If

    End Sub

#End Region

#Region " IMPORTAR BLOQUE ECONOMICO DESDE DXF "

    ''' <summary>
    ''' Opens the economic block dialog for the active 2D view as a modeless window, or brings the
    ''' open one forward instead of creating a second one.
    ''' </summary>
    Private Sub MnuEconomicBlock_Click(sender As Object, e As RoutedEventArgs) Handles MnuEconomicBlock.Click
        Dim proj = LastProjectoActivo
        If proj Is Nothing Then Exit Sub

        Dim vista As DrawViewWinForms = GetActiveWinFormsView()
        If vista Is Nothing Then Exit Sub

        If _economicBlockDialog IsNot Nothing AndAlso Not _economicBlockDialog.IsDisposed Then
            _economicBlockDialog.Activate()
            Exit Sub
        End If

        Dim dialog = New EconomicBlockDialog(vista)

        ' Raised by the dialog after a block is added. The event is ignored if the project was
        ' disposed or another view became active since the dialog opened, because the captured
        ' vista would then be stale.
        AddHandler dialog.EconomicBlockCreated,
            Sub(index)
                If proj.IsDisposed OrElse Not ReferenceEquals(vista, GetActiveWinFormsView()) Then Exit Sub

                ' Force immediate refresh so the treeview shows the new item at once
                vista.RebuildTreeFromProyecto(TipoEntidad.Bloque, index)
                RefreshAfterProjectChange(vista)
            End Sub

        ' Comparing with the field before clearing it keeps a newer dialog's reference intact if
        ' the field was already reassigned.
        AddHandler dialog.FormClosed,
            Sub()
                If ReferenceEquals(_economicBlockDialog, dialog) Then
                    _economicBlockDialog = Nothing
                End If
            End Sub

        ' The field is set after Show, and the guard above treats a disposed dialog as absent, so
        ' a closed dialog never blocks opening a new one.
        dialog.Show()
        _economicBlockDialog = dialog

    End Sub

#End Region


#Region " STATUS BAR BENCHED SURFACE GENERATION "

    ''' <summary>
    ''' Toggles benched surface generation. If the active view is in 3D, the click hides the dialog,
    ''' cancels any running generation, makes four close calls on the project, cancels the 3D vertex
    ''' selection and rebuilds the tree. Otherwise it opens one dialog, starts a session group and
    ''' the editing modes, and connects dialog requests and project changes through closures that
    ''' share dialogoCerrandose.
    ''' </summary>
    Private Sub CbModoSuperficieAterrada_Click(sender As Object, e As RoutedEventArgs) Handles mnuModoSuperficieAterrada.Click
        Dim proj As ProyectoGeom = LastProjectoActivo
        If proj Is Nothing Then Exit Sub

        Dim vista As DrawViewWinForms = GetActiveWinFormsView()
        If vista Is Nothing Then Exit Sub

        If vista.EstaEnVista3D Then
            ' The dialog is hidden rather than closed, so it and its handlers survive, and a later
            ' click reactivates it through the check below.
            _benchedSurfaceDialog?.Hide()
            _benchedSurfaceGenerationCancellation?.Cancel()

            proj.CerrarModoSuperficieAterrada()
            proj.CerrarModoBloqueEconomico()
            proj.CerrarModoEdicionPoligonos()
            proj.CerrarAllGeometriesGroup()

            vista.View3D.CancelBenchedSurfaceVertexSelection()
            vista.RebuildTree()

            MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
            Return
        End If

        If _benchedSurfaceDialog IsNot Nothing AndAlso Not _benchedSurfaceDialog.IsDisposed Then
            _benchedSurfaceDialog.Activate()
            Exit Sub
        End If

        Dim request As BenchedSurfaceStartRequest = Nothing
        ' Without graphic points or segments no default request can be built, so the command stops
        ' before any mode is started or any dialog is created.
        If Not BenchedSurfaceDialog.TryCreateDefaultRequest(proj, request) Then
            CMS.Mostrar_Mensaje("No se encontraron puntos o segmentos graficos para generar la superficie.")
            Exit Sub
        End If

        Dim dialog = New BenchedSurfaceDialog(proj)
        Dim formulario As FrmDraw = vista.Formulario
        ' FormClosed sets this flag, and queued refreshes, undo and rosette callbacks test it so
        ' they do nothing once the dialog has closed.
        Dim dialogoCerrandose As Boolean = False

        Dim session As New BenchedSurfaceGenerationSession()
        ' The session starts its first group from the default request parameters before the
        ' editing modes are started.
        session.StartGroup(proj, request.Parameters)

        proj.IniciarModoSuperficieAterrada(bloquesGeometrias:=True)
        ' Starts two polygon editing modes for the same entity type. Boundaries need at least
        ' three vertices, while the scheme needs at least two and creates vertices with slopes.
        proj.IniciarModoEdicionPoligonos(TipoEntidad.Benched_Poly, cantVerticesMin:=3, NombreBoton:="Definir límites", True)
        proj.IniciarModoEdicionPoligonos(TipoEntidad.Benched_Poly, cantVerticesMin:=2, NombreBoton:="Definir esquema", True, creacionVertices:=GrupoVertices.ConPendientes)

        MostrarMensajeTemporal("Introduzca vertices para la superficie", 0)

        ' Any project modification invalidates a running generation, so that generation is
        ' cancelled first. The dialog refresh then runs on the dialog's dispatcher: directly when
        ' already on that thread, and queued through BeginInvoke when the event is raised from
        ' another thread.
        Dim proyectoModificadoHandler As ProyectoGeom.ProyectoModificadoEventHandler =
            Sub()
                _benchedSurfaceGenerationCancellation?.Cancel()

                Dim refrescarDialogo As Action =
                    Sub()
                        If Not dialogoCerrandose Then
                            dialog.RefreshBlockSources()
                            ' The first argument is True while a generation cancellation source is
                            ' still set; it is reported together with whether undo is possible.
                            dialog.SetSessionState(_benchedSurfaceGenerationCancellation IsNot Nothing, session.CanUndo)

                            ' Restaurar estado de selección de vértices: volver a selección de elemento completo
                            formulario.CancelRosetteOriginSelection(True)
                            formulario.CancelBenchedSurfaceVertexSelection(False)
                            vista.View3D.CancelBenchedSurfaceVertexSelection(False)
                        End If
                    End Sub

                If dialog.Dispatcher.CheckAccess() Then
                    refrescarDialogo.Invoke()
                    Return
                End If
                dialog.Dispatcher.BeginInvoke(refrescarDialogo)
            End Sub

        ' Attach and detach wrap a single delegate instance, because RemoveHandler only removes
        ' the exact delegate that AddHandler registered.
        Dim attachProjectHandler As Action =
            Sub()
                AddHandler proj.ProyectoModificado, proyectoModificadoHandler
            End Sub

        Dim detachProjectHandler As Action =
            Sub()
                RemoveHandler proj.ProyectoModificado, proyectoModificadoHandler
            End Sub

        ' Re-displays the session's current group. It selects the group, rebuilds the tree on it,
        ' refreshes the view, and draws the current polyline as a reference in 2D and 3D from the
        ' start vertex that PrepareParameters derives from the request parameters.
        Dim showCurrentGroup As Action =
            Sub()
                proj.SetSelection(New EntityRef() {New EntityRef() With {.Tipo = TipoEntidad.Benched_Poly, .GroupIndex = session.CurrentGroupIndex}})
                vista.RebuildTreeFromProyecto(TipoEntidad.Benched_Poly, session.CurrentGroupIndex)
                RefreshAfterProjectChange(vista)
                Dim startVertexIndex As Integer = session.PrepareParameters(request.Parameters).StartVertexIndex
                formulario.ShowBenchedSurfaceReference(session.CurrentPolyline, startVertexIndex)
                vista.View3D.ShowBenchedSurfaceReference(session.CurrentPolyline, startVertexIndex)
            End Sub

        ' Subscribed before any dialog handler, so project edits made while the dialog is open
        ' reach the refresh from the start.
        attachProjectHandler()

        Dim drawRequestedHandler As BenchedSurfaceDialog.DrawRequestedEventHandler =
            Sub(a As Object, polilinea As BenchedSurfacePolyline)
                ' Ignores requests once the dialog or view is disposed, or when another view is
                ' active.
                If dialog.IsDisposed OrElse vista.IsDisposed OrElse Not ReferenceEquals(vista, GetActiveWinFormsView()) Then Exit Sub

                ' The first draw adds the initial surface. Later draws regenerate from the
                ' polyline the dialog sends, without recording an undo step.
                If session.IsEmpty Then
                    session.Add(proj.BenchedDiagnostic, dialog.BenchedSurfaceParameters)
                Else
                    session.GenerateFromReference(proj.BenchedDiagnostic, polilinea,
                                                  dialog.BenchedSurfaceParameters, recordUndo:=False)
                End If

                ' The guards are repeated after generation so the state is pushed back only if the
                ' dialog and view are still usable.
                If Not dialog.IsDisposed AndAlso Not vista.IsDisposed AndAlso ReferenceEquals(vista, GetActiveWinFormsView()) Then dialog.SetSessionState(Nothing, session.CanUndo)
            End Sub
        AddHandler dialog.DrawRequested, drawRequestedHandler

        ' Undo runs only while the dialog is open and no generation is running, that is, while the
        ' cancellation field is Nothing.
        Dim undoRequestedHandler As BenchedSurfaceDialog.UndoRequestedEventHandler =
            Sub()
                ' Quitar ultimo grupo de vertices de la BenchedSurface
                If Not dialogoCerrandose AndAlso _benchedSurfaceGenerationCancellation Is Nothing Then
                    If formulario.IsDisposed OrElse Not ReferenceEquals(vista, GetActiveWinFormsView()) Then
                        dialog.ShowSessionMessage(BenchedSurfaceDialog.Text("Error.ActivateUndo"))
                        Exit Sub
                    End If

                    ' The project handler is detached during the undo so the changes made by
                    ' UndoLastStep do not trigger the cancel-and-refresh path. The Finally block
                    ' reattaches it unless the dialog closed in the meantime, because FormClosed
                    ' has already detached it and reattaching would leave it subscribed.
                    detachProjectHandler()
                    Try
                        If session.UndoLastStep() Then
                            showCurrentGroup()
                        End If
                        ' Reports not busy, together with the new undo availability, whether or
                        ' not a step was removed.
                        dialog.SetSessionState(False, session.CanUndo)
                    Catch ex As Exception
                        ' Failures are shown in the dialog instead of propagating out of the
                        ' event.
                        dialog.ShowSessionMessage(BenchedSurfaceDialog.ExplainError(ex))
                    Finally
                        If Not dialogoCerrandose Then
                            attachProjectHandler()
                        End If
                    End Try
                End If
            End Sub
        AddHandler dialog.UndoRequested, undoRequestedHandler

        ' Joins the diagnostic points with the start and end point of each source segment; for
        ' example, 3 points and 2 segments give 7 points. It then focuses the 3D view when that is
        ' active, otherwise the 2D form, and does nothing when there is no diagnostic.
        Dim diagnosticRequestedHandler As BenchedSurfaceDialog.DiagnosticRequestedEventHandler =
            Sub()
                If Not dialogoCerrandose AndAlso Not formulario.IsDisposed AndAlso ReferenceEquals(vista, GetActiveWinFormsView()) Then
                    Dim diagnostic = proj.BenchedDiagnostic.Diagnostic
                    If diagnostic IsNot Nothing Then
                        Dim points = diagnostic.Points.Concat(diagnostic.SourceSegments.
                                                              SelectMany(Function(s) {s.StartPoint, s.EndPoint})).ToArray()

                        If vista.EstaEnVista3D Then
                            vista.View3D.FocusBenchedSurfaceDiagnostic(points)
                            Return
                        End If
                        formulario.FocusBenchedSurfaceDiagnostic(points)
                    End If
                End If
            End Sub
        AddHandler dialog.DiagnosticRequested, diagnosticRequestedHandler

        ' Origin picking is allowed only in plan view on the active 2D view and only when no
        ' generation is running. The dialog is hidden while the user clicks in the drawing.
        Dim rosetteOriginRequestedHandler As BenchedSurfaceDialog.RosetteOriginRequestedEventHandler =
            Sub()
                If Not dialogoCerrandose AndAlso _benchedSurfaceGenerationCancellation Is Nothing Then
                    If Not ReferenceEquals(vista, GetActiveWinFormsView()) OrElse vista.EstaEnVista3D OrElse formulario.ViewportState.TipoVista <> TipoVista.Plano Then
                        dialog.ShowSessionMessage(BenchedSurfaceDialog.Text("Rosette.PlanOnly"))
                        Exit Sub
                    End If

                    dialog.Hide()
                    MostrarMensajeTemporal(BenchedSurfaceDialog.Text("Rosette.PickOrigin"), 0)
                    ' The callback receives an optional point. It always reshows the dialog and
                    ' redraws the reference while the form lives, and it edits the rosette only if
                    ' a point was picked and the view still shows the same project.
                    formulario.BeginRosetteOriginSelection(
                        Sub(point)
                            If Not dialogoCerrandose Then
                                dialog.Show()
                                dialog.Activate()
                                If Not formulario.IsDisposed AndAlso ReferenceEquals(proj, vista.Proyecto) Then
                                    Dim startVertexIndex As Integer = session.PrepareParameters(request.Parameters).StartVertexIndex
                                    formulario.ShowBenchedSurfaceReference(session.CurrentPolyline, startVertexIndex)
                                    vista.View3D.ShowBenchedSurfaceReference(session.CurrentPolyline, startVertexIndex)
                                End If
                                MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
                                If point.HasValue AndAlso ReferenceEquals(vista, GetActiveWinFormsView()) AndAlso ReferenceEquals(proj, vista.Proyecto) Then
                                    dialog.EditRosette(point.Value.X, point.Value.Y)
                                End If
                            End If
                        End Sub)
                End If
            End Sub
        AddHandler dialog.RosetteOriginRequested, rosetteOriginRequestedHandler

        Dim rosetteGuideChangedHandler As BenchedSurfaceDialog.RosetteGuideChangedEventHandler =
            Sub(rosette)
                ' El dialogo emite el estado actual desde su ViewModel; la vista solo renderiza esa guia.
                vista.SetRosetteGuide(rosette)
            End Sub
        AddHandler dialog.RosetteGuideChanged, rosetteGuideChangedHandler

        ' Cleanup on close raises the flag first so that pending callbacks bail out. It then
        ' cancels generation, removes the project handler and every dialog handler, and clears the
        ' rosette guide and the vertex selections.
        AddHandler dialog.FormClosed,
            Sub()
                dialogoCerrandose = True
                _benchedSurfaceGenerationCancellation?.Cancel()
                detachProjectHandler()
                vista.SetRosetteGuide(Nothing)
                formulario.CancelRosetteOriginSelection(False)
                formulario.CancelBenchedSurfaceVertexSelection(False)
                vista.View3D.CancelBenchedSurfaceVertexSelection(False)
                RemoveHandler dialog.DrawRequested, drawRequestedHandler
                RemoveHandler dialog.UndoRequested, undoRequestedHandler
                RemoveHandler dialog.DiagnosticRequested, diagnosticRequestedHandler
                RemoveHandler dialog.RosetteOriginRequested, rosetteOriginRequestedHandler
                RemoveHandler dialog.RosetteGuideChanged, rosetteGuideChangedHandler
                If ReferenceEquals(_benchedSurfaceDialog, dialog) Then
                    _benchedSurfaceDialog = Nothing
                End If
                MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
            End Sub

        ' FormClosed is the only place that clears the field, and it does so only while the field
        ' still holds this dialog.
        dialog.Show()
        _benchedSurfaceDialog = dialog

    End Sub

#End Region

End Class
