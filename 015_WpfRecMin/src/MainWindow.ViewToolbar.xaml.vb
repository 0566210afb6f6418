' Drives the main window's view toolbar: surface and triangulation buttons, the 2D side views and
' 3D modes, zoom, view history, printing, the drawing toggles, the tree panel and project tab
' changes. Every handler finds its target through GetActiveWinFormsView, which reads the selected
' tab's content, so a click does nothing when no drawing tab is selected. The view-switch handlers
' share the _updatingVistaUI flag and return at once while it is set. The first switch to 3D for a
' project schedules a deferred resize and fit, and the project's vista3DIniciada flag records that
' this has been done. A tab change first cancels tools running on the tab being left, then syncs
' the toolbars to the new project.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Linq
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports QuavaRex.BlockReports

Imports MelviLor
Imports RMFreeForms


Imports GalvaRo
Imports GarmeRen
Imports System.Security.Cryptography
Imports RMFreeCore.Localization
Imports System.Xaml
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Dispatches on the sender's Name to save surfaces, delete them all, or copy the visible ones
    ''' to the clipboard. The click is ignored if the sender is not a FrameworkElement or if no
    ''' project is open. Exceptions are shown in a message box and are not rethrown.
    ''' </summary>
    Private Sub Sup_Click(sender As Object, e As RoutedEventArgs)

        Dim btn As FrameworkElement = TryCast(sender, FrameworkElement)
        Dim drawView As DrawViewWinForms = GetActiveWinFormsView()
        Dim proyDoc As ProyectoGeom = drawView?.Proyecto
        If btn IsNot Nothing AndAlso proyDoc IsNot Nothing Then
            Try
                Select Case btn.Name
                    Case "savesup"
                        SaveEntityFile(TipoEntidad.Superficie, False)
                    Case "borrasup"
                        ' The view is refreshed only when DeleteAllSurfaces returns True.
                        If SurfaceToolbarOperations.DeleteAllSurfaces(proyDoc, TranslateMainWindow("SurfaceToolbar.DeleteCommand")) Then
                            PostImportRefresh(drawView)
                        End If
                    Case "supcopy"
                        Dim superficies = SurfaceToolbarOperations.VisibleSurfaces(proyDoc)
                        ' With no visible surfaces nothing goes to the clipboard, and the Return
                        ' also skips the completion message.
                        If superficies.Count = 0 Then
                            MostrarMensajeTemporal(TranslateMainWindow("SurfaceToolbar.NoVisible"), 4)
                            Return
                        End If

                        RecMinImporter.CopiarSeleccionAlPortapapeles(proyDoc, superficies)
                        MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
                End Select
            Catch ex As Exception
                MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Works like Sup_Click but for triangulations, using the button names savet3, borrat3 and
    ''' t3copy. Here the no-visible message passes 5 as the second argument instead of 4.
    ''' </summary>
    Private Sub T3_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As FrameworkElement = TryCast(sender, FrameworkElement)
        Dim drawView As DrawViewWinForms = GetActiveWinFormsView()
        Dim proyDoc As ProyectoGeom = drawView?.Proyecto
        If btn IsNot Nothing AndAlso proyDoc IsNot Nothing Then
            Try

                Select Case btn.Name
                    Case "savet3"
                        SaveEntityFile(TipoEntidad.Triangulo, False)

                    Case "borrat3"
                        If TriangulationToolbarOperations.DeleteAll(proyDoc, TranslateMainWindow("T3Toolbar.DeleteCommand")) Then
                            PostImportRefresh(drawView)
                        End If
                    Case "t3copy"
                        Dim t3 = TriangulationToolbarOperations.VisibleTriangulations(proyDoc)
                        If t3.Count = 0 Then
                            MostrarMensajeTemporal(TranslateMainWindow("T3Toolbar.NoVisible"), 5)
                            Return
                        End If

                        RecMinImporter.CopiarSeleccionAlPortapapeles(proyDoc, t3)
                        MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
                End Select
            Catch ex As Exception
                MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
            End Try
        End If
    End Sub

    Private Sub MostrarFuncionNoImplementada(sender As Object)
        Dim fe As FrameworkElement = TryCast(sender, FrameworkElement)
        ' A sender that is not a FrameworkElement, or that has no Name, gives an empty name in the
        ' message.
        Dim nombre = If(fe?.Name, String.Empty)
        MessageBox.Show(LocalizationService.T("MainWindow", "Feature.NotImplemented", nombre),
                         TranslateMainWindow("Feature.NotImplementedTitle"),
                         MessageBoxButton.OK,
                         MessageBoxImage.Information)
    End Sub
    ''' <summary>
    ''' All 2D side-view handlers follow the same order: skip while _updatingVistaUI is set, require
    ''' both the view and its Frm, show the 2D view before changing the view type, and refresh the
    ''' toggle states last. XZ uses the Sur side, which is the same call btnVistaSur_Checked makes.
    ''' </summary>
    Private Sub btnVistaXZ_Checked(sender As Object, e As RoutedEventArgs)
        ' While _updatingVistaUI is set, the Checked event is ignored, so IsChecked can be set in
        ' code without changing the view.
        If _updatingVistaUI Then Exit Sub

        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XZ, LadoVista.Sur)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' YZ uses the Este side, the same call btnVistaEste_Checked makes.
    ''' </summary>
    Private Sub btnVistaYZ_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.YZ, LadoVista.Este)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' XY uses the Superior side, the same call btnVistaSuperior_Checked makes.
    ''' </summary>
    Private Sub btnVistaXY_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XY, LadoVista.Superior)
        ActualizarEstadoBotonesVista()
    End Sub

    Private Sub btnVistaSuperior_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XY, LadoVista.Superior)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' Same XY plane as the top view, but seen from the Inferior side.
    ''' </summary>
    Private Sub btnVistaInferior_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XY, LadoVista.Inferior)
        ActualizarEstadoBotonesVista()
    End Sub

    Private Sub btnVistaSur_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XZ, LadoVista.Sur)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' Same XZ plane as the south view, seen from the Norte side.
    ''' </summary>
    Private Sub btnVistaNorte_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.XZ, LadoVista.Norte)
        ActualizarEstadoBotonesVista()
    End Sub

    Private Sub btnVistaEste_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.YZ, LadoVista.Este)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' Same YZ plane as the east view, seen from the Oeste side.
    ''' </summary>
    Private Sub btnVistaOeste_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v Is Nothing OrElse v.Frm Is Nothing Then Exit Sub
        v.MostrarVista2D()
        v.Frm.CambiarTipoVista(TipoVista.YZ, LadoVista.Oeste)
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' Switches to the conic 3D mode. Unlike the 2D handlers, this one needs a project rather than
    ''' a Frm, because the first-time fit is tracked on the project.
    ''' </summary>
    Private Sub btnVista3DConico_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v = GetActiveWinFormsView()
        If v Is Nothing Then Exit Sub

        Dim proyecto = v.Proyecto
        If proyecto Is Nothing Then Exit Sub

        ' The 2D view is saved only when leaving 2D, so switching between the conic and orthogonal
        ' 3D modes does not call GuardarVista2DActual again.
        If Not v.EstaEnVista3D Then v.Frm?.GuardarVista2DActual() ' Guardar la vista 2D actual antes de cambiar a 3D
        v.MostrarVista3D()
        v.View3D?.ActivarVista3DConica()
        ActualizarEstadoBotonesVista()
        ' Loaded priority is lower than Render, so the deferred action runs after pending layout
        ' and painting. The flag is set right away, not inside the callback, so a second click
        ' before the callback runs does not schedule a second resize.
        If Not proyecto.vista3DIniciada Then
            ' Ejecutar después de que la UI haya pintado
            Dispatcher.InvokeAsync(Sub()
                                       ' Dropping to Normal and back to Maximized makes the hosted
                                       ' form go through a resize. VerTodo3D then fits the
                                       ' model to the form's final size.
                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Normal
                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Maximized

                                       v.View3D.VerTodo3D()
                                   End Sub, DispatcherPriority.Loaded)
            proyecto.vista3DIniciada = True
        End If

    End Sub
    ''' <summary>
    ''' Same sequence as the conic handler, but it activates the orthogonal 3D mode and runs the
    ''' same one-time deferred resize and fit.
    ''' </summary>
    Private Sub btnVista3DOrtogonal_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v = GetActiveWinFormsView()
        If v Is Nothing Then Exit Sub

        Dim proyecto = v.Proyecto
        If proyecto Is Nothing Then Exit Sub

        If Not v.EstaEnVista3D Then v.Frm?.GuardarVista2DActual() ' Guardar la vista 2D actual antes de cambiar a 3D
        v.MostrarVista3D()
        v.View3D?.ActivarVista3DOrtogonal()
        ActualizarEstadoBotonesVista()
        If Not proyecto.vista3DIniciada Then
            ' Ejecutar después de que la UI haya pintado
            Dispatcher.InvokeAsync(Sub()
                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Normal
                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Maximized

                                       v.View3D.VerTodo3D()
                                   End Sub, DispatcherPriority.Loaded)
            proyecto.vista3DIniciada = True
        End If
    End Sub


    ''' <summary>
    ''' VerTodoGlobal is called whether the view is currently 2D or 3D.
    ''' </summary>
    Private Sub btnVerTodo_Click(sender As Object, e As RoutedEventArgs)
        Dim v As DrawViewWinForms = GetActiveWinFormsView()
        If v IsNot Nothing Then v.VerTodoGlobal()

    End Sub
    ''' <summary>
    ''' Returns Nothing when the tab control is not available yet, when no tab is selected, or when
    ''' the selected tab's content is not a DrawViewWinForms. The two helpers below build on it with
    ''' null propagation.
    ''' </summary>
    Private Function GetActiveWinFormsView() As DrawViewWinForms
        If tabProyectos Is Nothing Then Return Nothing
        Dim selectedTab = TryCast(tabProyectos.SelectedItem, TabItem)
        Return TryCast(selectedTab?.Content, DrawViewWinForms)
    End Function
    Private Function GetActiveFrmDraw() As MelviLor.FrmDraw
        Return GetActiveWinFormsView()?.Frm
    End Function
    Private Function GetActiveProyecto() As MelviLor.ProyectoGeom
        Return GetActiveWinFormsView()?.Proyecto

    End Function
    ''' <summary>
    ''' The 3D view takes precedence: it starts a rectangle zoom and returns. Otherwise the 2D
    ''' window zoom is armed and keyboard focus is moved to the drawing form.
    ''' </summary>
    Private Sub btnZoomWin_Click(sender As Object, e As RoutedEventArgs)
        Dim win = GetActiveWinFormsView()
        If win IsNot Nothing AndAlso win.EstaEnVista3D Then
            win.View3D?.BeginZoomRectangle3D()
            Return
        End If
        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM IsNot Nothing Then
            vistaRM.ActivarZoomVentana()
            vistaRM.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Saves whatever GetActiveProyecto returns, passing False as the second argument, with no null
    ''' check of its own.
    ''' </summary>
    Private Sub guardar_proyecto_en_RMRX()
        SaveProjectDocument(GetActiveProyecto(), False)
    End Sub

    ''' <summary>
    ''' Zooms in by a factor of 2.0 in 3D and with ZoomMitadVista in 2D. btnZoomOut_Click mirrors
    ''' this with 0.5 and ZoomDobleVista.
    ''' </summary>
    Private Sub btnZoomIn_Click(sender As Object, e As RoutedEventArgs)
        Dim win = GetActiveWinFormsView()
        If win IsNot Nothing AndAlso win.EstaEnVista3D Then
            win.View3D?.ZoomScale3D(2.0)
            Return
        End If
        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM IsNot Nothing Then
            vistaRM.ZoomMitadVista()
        End If
    End Sub
    ''' <summary>
    ''' Creates an empty project view titled with the localized untitled name, then initializes its
    ''' project as an untitled document.
    ''' </summary>
    Private Sub btnNuevaEscena_Click(sender As Object, e As RoutedEventArgs)
        Dim untitledTitle = TranslateMainWindow("Document.Untitled")
        Dim drawView = CrearProyectoNuevoVacio(untitledTitle)
        drawView.Proyecto.InitializeUntitledDocument()
    End Sub
    ''' <summary>
    ''' The print source is chosen in this order: the multiple-view page if several views are
    ''' visible, then a 3D capture, then the 2D technical page. Both the view and its Frm must
    ''' exist, even for the 3D case.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click


        Dim vistaWin = GetActiveWinFormsView()
        Dim vistaRM = GetActiveFrmDraw()
        If vistaWin IsNot Nothing AndAlso vistaRM IsNot Nothing Then

            Try
                Dim frm As RMFreeForms.TechnicalPrintForm

                If vistaWin.MultipleViewsVisible Then
                    frm = New RMFreeForms.TechnicalPrintForm(vistaWin.CreateMultipleViewPrintPage(), Nothing, Nothing)
                ElseIf vistaWin.EstaEnVista3D Then
                    ' For 3D, a function is passed instead of a page, so the image is captured at
                    ' whatever width and height the print form asks for.
                    frm = New RMFreeForms.TechnicalPrintForm(Function(w As Integer, h As Integer) vistaWin.View3D.CapturePrintImage(w, h), Nothing)
                Else
                    frm = New RMFreeForms.TechnicalPrintForm(vistaRM.CreateTechnicalPrintPage(), Nothing, Nothing)
                End If

                ' Using disposes the form once the modal dialog closes. The owner is built from
                ' this window's handle, so the WinForms dialog is modal to the main window.
                Using frm
                    ' The dark or light theme is applied before the dialog is shown.
                    RMFreeForms.WinFormsThemeHelper.ApplyTheme(frm, _darkMode) ' thema
                    frm.ShowDialog(New WinFormsWindowOwner(New WindowInteropHelper(Me).Handle))
                End Using
            Catch ex As Exception
                MessageBox.Show(LocalizationService.T("TechnicalPrint", "Error", ex.Message),
                                LocalizationService.T("TechnicalPrint", "Title"),
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
    Private Sub btnZoomOut_Click(sender As Object, e As RoutedEventArgs)


        Dim win = GetActiveWinFormsView()
        If win IsNot Nothing AndAlso win.EstaEnVista3D Then
            win.View3D?.ZoomScale3D(0.5)
            Return
        End If
        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM IsNot Nothing Then vistaRM.ZoomDobleVista()
    End Sub

    ''' <summary>
    ''' The view history applies to the 2D form only, so this has no separate 3D branch.
    ''' </summary>
    Private Sub btnVistaPrev_Click(sender As Object, e As RoutedEventArgs)

        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM IsNot Nothing Then


            vistaRM.UndoView()

        End If
    End Sub
    ''' <summary>
    ''' Can be raised off the UI thread. CheckAccess decides whether to update the buttons directly
    ''' or to post the update through BeginInvoke.
    ''' </summary>
    Private Sub OnViewHistoryChanged()
        If Dispatcher.CheckAccess() Then
            ActualizarEstadoBotonesVista()
        Else
            Dispatcher.BeginInvoke(Sub() ActualizarEstadoBotonesVista())
        End If
    End Sub

    ''' <summary>
    ''' Differs from the conic and orthogonal handlers: it always saves the 2D view, with no
    ''' EstaEnVista3D check, sets the project's view type to D3, and selects no projection mode.
    ''' </summary>
    Private Sub btnVista3D_Checked(sender As Object, e As RoutedEventArgs)
        If _updatingVistaUI Then Exit Sub
        Dim v = GetActiveWinFormsView()
        If v Is Nothing Then Exit Sub

        Dim proyecto = v.Proyecto
        If proyecto Is Nothing Then Exit Sub

        v.Frm?.GuardarVista2DActual()    ' guarda ANTES de salir
        v.MostrarVista3D()
        proyecto.Vista.TipoVista = TipoVista.D3
        ActualizarEstadoBotonesVista()
        If Not proyecto.vista3DIniciada Then
            ' Ejecutar después de que la UI haya pintado
            Dispatcher.InvokeAsync(Sub()

                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Normal
                                       v.Frm.WindowState = System.Windows.Forms.FormWindowState.Maximized
                                       v.View3D.VerTodo3D()
                                   End Sub, DispatcherPriority.Loaded)
            proyecto.vista3DIniciada = True
        End If

    End Sub

    ''' <summary>
    ''' Handles both btnDraw and btnDrawPoints, and tells them apart by reference against
    ''' btnDrawPoints. Turning one on turns off the other one, and also section and measure, then
    ''' starts drawing in both the 2D form and the 3D view.
    ''' </summary>
    Private Sub btnDraw_Checked(sender As Object, e As RoutedEventArgs)
        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM Is Nothing Then Exit Sub

        Dim drawView = GetActiveWinFormsView()
        If drawView Is Nothing Then Exit Sub

        Dim activarBloque = ReferenceEquals(sender, btnDrawPoints)

        ' The comparison with True treats an unset nullable IsChecked the same as unchecked.
        If If(activarBloque, btnDrawPoints.IsChecked, btnDraw.IsChecked) = True Then
            If activarBloque Then
                btnDraw.IsChecked = False
            Else
                btnDrawPoints.IsChecked = False
            End If
            btnSection.IsChecked = False
            btnMeasure.IsChecked = False

            If activarBloque Then
                vistaRM.ActivarDibujoPuntos()
            Else
                vistaRM.ActivarDibujoPolilinea()
            End If
            drawView.activar_dibujo_3D()

            If activarBloque Then
                ' Only the points mode shows a hint, passing 12 as the second argument.
                MostrarMensajeTemporal(LocalizationService.T("DrawPolylineTool", "Points.Hint"), 12)
            End If
        Else
            ' Drawing is cancelled only when both buttons are off. Unchecking one button while the
            ' other is on leaves the active drawing running.
            If btnDraw.IsChecked = False AndAlso btnDrawPoints.IsChecked = False Then
                vistaRM.CancelarDibujoPolilinea()
                drawView.cancelar_dibujo_3D()
            End If
        End If

        ' The left toolbars are refreshed after both checking and unchecking.
        UpdateLeftToolbarsVisibilityFromProject()
        UpdateEncajesToolbarFromProject()
    End Sub

    ''' <summary>
    ''' The project's MostrarArbol holds the logical state and TreeWidth holds the panel width. Both
    ''' are read back on a tab change to restore the panel.
    ''' </summary>
    Private Sub btnVerArbol_Checked(sender As Object, e As RoutedEventArgs)
        Dim winView = GetActiveWinFormsView()   ' DrawViewWinForms
        If winView Is Nothing Then Exit Sub

        Dim proyecto = GetActiveProyecto()

        proyecto.MostrarArbol = True          ' estado lógico

        ' Visual: muestra el panel con el ancho guardado 
        winView.SetTreeVisible(True, proyecto.TreeWidth)
    End Sub

    ''' <summary>
    ''' Hiding the panel passes the stored width along, so TreeWidth stays unchanged for the next
    ''' time it is shown.
    ''' </summary>
    Private Sub btnVerArbol_Unchecked(sender As Object, e As RoutedEventArgs)
        Dim winView = GetActiveWinFormsView()
        If winView Is Nothing Then Exit Sub

        Dim proyecto = GetActiveProyecto()

        proyecto.MostrarArbol = False         ' estado lógico

        ' Visual: oculta el panel, conservando el último ancho en el proyecto
        winView.SetTreeVisible(False, proyecto.TreeWidth)
    End Sub


    Private Sub btnVistaSig_Click(sender As Object, e As RoutedEventArgs)

        Dim vistaRM = GetActiveFrmDraw()
        If vistaRM IsNot Nothing Then
            vistaRM.RedoView()

        End If
    End Sub
    ''' <summary>
    ''' Writes the status label directly, so callers on other threads must marshal to the UI thread
    ''' first, as the importer callbacks do.
    ''' </summary>
    Private Sub SetStatus(text As String)
        lblStatus.Text = text
    End Sub
    Private Sub HookViewportEvents()


        Dim vistaRM = GetActiveFrmDraw()

    End Sub
    ''' <summary>
    ''' Subscribes to RecMinImporter's shared ProgressChanged event. Each call adds one more
    ''' handler. _showImporterProgress is read each time the event fires, not at subscription, so
    ''' changing it later takes effect.
    ''' </summary>
    Private Sub HookImporterProgress()

        ' Warning !!! Global state of class!
        AddHandler RecMinImporter.ProgressChanged, Sub(info As ImportProgress)
                                                       ' ----------- Callback --------------
                                                       ' Siempre marshalear al hilo de la UI
                                                       If _showImporterProgress Then
                                                           ' InvokeAsync posts the update to the UI thread,
                                                           ' because the event can be raised from the
                                                           ' importer's thread.
                                                           Dispatcher.InvokeAsync(Sub()
                                                                                      SetStatus(info.Message)
                                                                                  End Sub,
                                                                                DispatcherPriority.Normal)
                                                       End If
                                                   End Sub



    End Sub
    ''' <summary>
    ''' Same subscription without the _showImporterProgress check, so every progress message reaches
    ''' the status bar.
    ''' </summary>
    Private Sub HookImporterProgress_antes()
        ' Warning !!! Global state of class!

        AddHandler RecMinImporter.ProgressChanged, Sub(info As ImportProgress)
                                                       ' ----------- Callback --------------
                                                       ' Siempre marshalear al hilo de la UI
                                                       Dispatcher.InvokeAsync(Sub()
                                                                                  SetStatus(info.Message)
                                                                              End Sub,
                                                                            DispatcherPriority.Normal)
                                                   End Sub
    End Sub

    ''' <summary>
    ''' For each tab being left, this closes its information view and cancels vertex selection,
    ''' section drawing and drawing in both 2D and 3D. Window-wide operations and dialogs are closed
    ''' next. Then the view buttons, drawing toggles and tree panel are synced to the newly selected
    ''' project.
    ''' </summary>
    Private Sub tabProyectos_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateProjectAvailability()
        Dim vistaCancelada = False
        For Each rm As Object In e.RemovedItems
            Dim rmtab = TryCast(rm, TabItem)
            Dim drawView = TryCast(rmtab?.Content, DrawViewWinForms)
            drawView?.Proyecto?.CloseProjectInformation()
            Dim vistaRM = drawView?.Frm

            If vistaRM IsNot Nothing Then
                ' This is read before the cancel calls below, so the status message is reset only
                ' when a left tab was actually selecting a vertex.
                If vistaRM.IsSelectingBenchedSurfaceVertex Then
                    vistaCancelada = True
                End If
            End If
            drawView?.Frm?.CancelBenchedSurfaceVertexSelection(False)
            drawView?.Frm?.CancelSectionDrawing()
            drawView?.Frm?.CancelarDibujoPolilinea()
            drawView?.View3D?.CancelarDibujo()
            drawView?.View3D?.CancelSectionDrawing3D()
            drawView?.View3D?.CancelBenchedSurfaceVertexSelection(False)
        Next
        If vistaCancelada Then
            MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
        End If
        ' The window-wide cancels run once per selection change, and only when at least one
        ' TabItem was removed. A first selection with nothing removed leaves them alone.
        If e.RemovedItems.OfType(Of TabItem).Any Then
            For Each tb In e.RemovedItems.OfType(Of TabItem)
                BackgroundCalculation.LeaveProjectWindows(TryCast(tb.Content, DrawViewWinForms)?.Proyecto)
            Next
            _geometryCleanupDialog?.Close()
            CancelFillVolumeBlocks()
            CancelBlockEnvelope()
            CancelLithologyModel()
            CancelEconomicBlock()
            CancelBlockSurfaceCone()
            CancelBlockT3()
            CancelBlockFieldFilter()
            CancelPointFieldFilter()
            CancelBlockDatabase()
            CancelBlockInformation()
            CancelBenchedSurfaceGeneration()
            _benchedSurfaceDialog?.Close()
            ' The Bloques toolbar may not have been built, so its entry is checked before the grid
            ' is read.
            If _leftToolbars.ContainsKey(LeftToolbarKind.Bloques) Then
                Dim grid = _leftToolbars(LeftToolbarKind.Bloques).Grid
                If grid IsNot Nothing Then
                    For Each b As ToggleButton In grid.Children.OfType(Of ToggleButton).Where(Function(item) item.Name = "blkdin")
                        b.IsChecked = False      ' hace que Unchecked se dispare igual
                    Next
                End If
            End If
        End If
        ActualizarUI_TipoVistaSeleccionado()
        UpdateEncajesToolbarFromProject()
        ' Both drawing toggles are cleared on every tab change, whether or not a project is
        ' active.
        btnDraw.IsChecked = False
        btnDrawPoints.IsChecked = False
        Dim docProyecto As ProyectoGeom = GetActiveProyecto()
        If docProyecto IsNot Nothing Then
            Dim activeViewer = GetActiveFrmDraw()
            ' These early Returns also skip the title and undo/redo updates at the end when a
            ' project exists but its view or Frm does not.
            If activeViewer Is Nothing Then Return
            Dim view = GetActiveWinFormsView()
            If view Is Nothing Then Return
            Dim anchoTree = docProyecto.TreeWidth
            ' A stored width of zero or less means none has been set yet. The width is then
            ' computed from the tree nodes and saved, so later tab switches reuse it. For example,
            ' TreeWidth 0 becomes the computed width, and the next switch skips this branch.
            If anchoTree <= 0 Then
                anchoTree = view.CalcularAnchoInicialTreeDesdeNodos()
                docProyecto.TreeWidth = anchoTree
            End If
            view.SetTreeVisible(docProyecto.MostrarArbol, anchoTree)
            btnVerArbol.IsChecked = docProyecto.MostrarArbol
            ' Reflejar el estado lógico en el botón MostrarArbol
            ' según el valor almacenado en el proyecto.
            activeViewer.CancelarDibujoPolilinea()
            view.cancelar_dibujo_3D()

            UpdateTriangulosToolbarFromProject()
            UpdateLeftToolbarsVisibilityFromProject()
        End If
        ' The title and undo/redo state are refreshed even when no project is active.
        ActualizarTituloVentana()
        ActualizarEstadoUndoRedo()

    End Sub


End Class
