' Menu, toolbar and dialog entry points of the main window for entity export, geometry tools, GPU
' status, legends, line-database import, lithology models and measurement. Most modeless tools
' follow one pattern. A field holds the open dialog, and a second request activates that dialog
' instead of opening another. Its Closed handler clears the field, sometimes only if the field
' still refers to that dialog, and usually refreshes the property editor. Each tool works on the
' project of the view that is active when it starts, and the Cancel methods clear their fields
' before releasing dialogs from the project. The linear-geometry session connects dialog events
' and drawing-form events through shared flags, and removes every handler when the dialog closes.
Imports RMFreeCore.IO.Xml
Imports RMFreeForms
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports Microsoft.Win32
Imports QuavaRex.Labels
Imports System.Threading
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    Private Sub SaveEntityFile(kind As GarmeRen.TipoEntidad, Optional selectedPoints As Boolean = False)
        Dim proyecto = GetActiveProyecto()
        If proyecto Is Nothing Then Exit Sub
        Dim entities As List(Of GarmeRen.EntityRef)
        ' With selectedPoints, the entities are the project's selection restricted to points,
        ' whatever kind says; kind still chooses the extension, the default name and, apart from
        ' points, the filter.
        If selectedPoints Then
            entities = proyecto.SelectedEntities.Where(Function(entity) entity.Tipo = GarmeRen.TipoEntidad.Punto).ToList()
        Else
            entities = MelviLor.EntityFileExporter.Visible(proyecto, kind)
        End If
        ' With nothing visible or selected, only a temporary message appears and no file dialog
        ' opens.
        If entities.Count = 0 Then
            MostrarMensajeTemporal(EntityExportText("Empty"), 5)
            Exit Sub
        End If
        ' Punto maps to .csv, Linea to .lin, Superficie to .su, and every other kind to .t3. For
        ' example, Superficie yields .su with the SurfaceFilter text.
        Dim extension = If(kind = GarmeRen.TipoEntidad.Punto, ".csv", If(kind = GarmeRen.TipoEntidad.Linea, ".lin", If(kind = GarmeRen.TipoEntidad.Superficie, ".su", ".t3")))
        Dim fileFilter = If(kind = GarmeRen.TipoEntidad.Punto, If(selectedPoints, EntityExportText("CsvFilter"), EntityExportText("PointFilter")), EntityExportText(If(kind = GarmeRen.TipoEntidad.Linea, "LineFilter", If(kind = GarmeRen.TipoEntidad.Superficie, "SurfaceFilter", "TriangleFilter"))))
        ' A single entity proposes its group's name, while several propose the enum name, such as
        ' Linea. Invalid file-name characters then become underscores, so a group named A/B is
        ' proposed as A_B.
        Dim defaultName = If(entities.Count = 1, proyecto.GetGroup(kind, entities(0).GroupIndex).Name, kind.ToString())
        For Each invalidCharacter In Path.GetInvalidFileNameChars()
            defaultName = defaultName.Replace(invalidCharacter, "_"c)
        Next
        Dim dialog As New SaveFileDialog() With {
            .Title = EntityExportText("Title"),
            .Filter = fileFilter,
            .DefaultExt = extension,
            .AddExtension = True,
            .FileName = defaultName & extension,
            .OverwritePrompt = True
        }
        ' The starting folder is looked up per project and extension, from what a successful save
        ' below has remembered.
        dialog.InitialDirectory = _fileFolders.InitialDirectory(proyecto, extension)
        If dialog.ShowDialog(Me) <> True Then Exit Sub
        ' The save runs on a thread-pool task with the progress window's cancellation token, and
        ' the progress argument is unused. ShowDialog blocks until the window closes, after which
        ' Failure and Succeeded report the outcome.
        Dim exportWindow As New GeometryExportProgressWindow(
            Function(progress, ct) Task.Run(Sub() MelviLor.EntityFileExporter.Save(proyecto, kind, entities, dialog.FileName, ct), ct), "EntityFileExport") With {.Owner = Me}
        exportWindow.ShowDialog()
        If exportWindow.Failure IsNot Nothing Then
            Dim message = exportWindow.Failure.Message
            ' A message matching one of these four keys is shown through EntityExportText; any
            ' other message is shown as it is.
            Dim localizedMessage = If({"Empty", "InvalidFormat", "InvalidGeometry", "InvalidFieldName"}.Contains(message), EntityExportText(message), message)
            MessageBox.Show(Me, localizedMessage, EntityExportText("Title"), MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf exportWindow.Succeeded Then
            ' The folder is remembered only on success. It is keyed by the extension of the name
            ' actually saved, which can differ from the default extension.
            _fileFolders.Remember(proyecto, Path.GetExtension(dialog.FileName), dialog.FileName)
            MostrarMensajeTemporal(EntityExportText("Saved", dialog.FileName), 7)
        End If
    End Sub

    Private Sub AddEntityTransformMenu(tools As MenuItem)
        Dim transform As New MenuItem() With {.Name = "mEntityTransform", .Header = EntityTransformDialog.T("Title")}
        RequireActiveProject(transform)
        AddHandler transform.Click, AddressOf btnTransformEntity_Click
        tools.Items.Add(transform)
    End Sub

    Private Sub StartFillVolumeBlocks()
        ' Single instance: a second request only brings the open dialog forward.
        If _fillVolumeBlocksDialog IsNot Nothing Then
            _fillVolumeBlocksDialog.Activate()
            Return
        End If
        Dim activeView = GetActiveWinFormsView()
        Dim proyecto = activeView?.Proyecto
        If proyecto Is Nothing Then Exit Sub
        ' The first selected triangle group is passed to the dialog, or -1 when no triangle is
        ' selected.
        Dim groupIndex = proyecto.SelectedEntities.Where(Function(entity) entity.Tipo = GarmeRen.TipoEntidad.Triangulo).Select(Function(entity) entity.GroupIndex).DefaultIfEmpty(-1).First()
        ' The callback shows the given block group in the view captured here, even if another tab
        ' is active when it is called.
        Dim activateProject As Action(Of Integer) = Sub(index) ShowNewGroup(activeView, GarmeRen.TipoEntidad.Bloque, index)
        Try
            Dim dialog As New FillVolumeBlocksDialog(proyecto, groupIndex, activateProject, Nothing) With {.Owner = Me}
            ' Both theme brushes are copied into the dialog's own resources, so it uses the main
            ' window's current values.
            For Each resourceName In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(resourceName) = FindResource(resourceName)
            Next
            ' The field is set only after construction succeeded, so an ArgumentException from the
            ' constructor leaves no stale reference.
            _fillVolumeBlocksDialog = dialog
            AddHandler dialog.Closed,
                Sub(sender, e)
                    ' The identity check protects a newer dialog's reference when
                    ' CancelFillVolumeBlocks cleared the field and another dialog was opened
                    ' before this one closed.
                    If ReferenceEquals(_fillVolumeBlocksDialog, dialog) Then
                        _fillVolumeBlocksDialog = Nothing
                    End If
                    dialog.DeactivateProject()
                    UpdatePropertyEditor()
                End Sub
            dialog.Show()
        Catch ex As ArgumentException
            ' The exception message serves as the key passed to FillVolumeBlocksDialog.T.
            MostrarMensajeTemporal(FillVolumeBlocksDialog.T(ex.Message), 6)
        End Try
    End Sub

    Private Sub CancelFillVolumeBlocks()
        ' The field is cleared before DeactivateProject so that its Closed handler finds a
        ' different reference. The dialog itself is not closed here.
        Dim dialog = _fillVolumeBlocksDialog
        _fillVolumeBlocksDialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub StartGeometryCleanup()
        If _geometryCleanupDialog IsNot Nothing Then
            _geometryCleanupDialog.Activate()
            Return
        End If
        Dim activeView = GetActiveWinFormsView()
        Dim proyecto = activeView?.Proyecto
        If proyecto Is Nothing Then Exit Sub
        Dim activateProject As New Action(Sub() ShowNewGroup(activeView, Nothing, -1))
        ' Lets the dialog check, when called, whether the project it was opened on is still the
        ' active one.
        Dim applyProject As New Func(Of Boolean)(Function() ReferenceEquals(GetActiveProyecto(), proyecto))
        Dim dialog As New GeometryCleanupDialog(proyecto, activateProject, applyProject, Nothing) With {.Owner = Me}
        _geometryCleanupDialog = dialog
        ' Unlike the fill-volume dialog, this field is cleared on close without an identity check.
        AddHandler dialog.Closed,
            Sub()
                _geometryCleanupDialog = Nothing
                UpdatePropertyEditor()
            End Sub
        dialog.Show()
    End Sub

    Private Sub GpuStatus_Click(sender As Object, e As RoutedEventArgs) Handles gpuStatusButton.Click
        ShowGpuMonitor()
    End Sub

    Private Sub UpdateGpuRenderingStatus()
        Dim adapter = GpuRenderingSelection.Current
        gpuStatusText.Text = If(adapter Is Nothing,
                                GpuMonitorWindow.T("RendererPending"),
                                GpuMonitorWindow.T("RendererStatus", adapter?.Name))
        ' When the renderer fell back from its preferred adapter, a warning sign is prefixed to
        ' the same text.
        If GpuRenderingSelection.UsedFallback Then gpuStatusText.Text = "⚠ " & gpuStatusText.Text
        gpuStatusButton.ToolTip = GpuRenderingSelection.StatusText() & Environment.NewLine & GpuMonitorWindow.T("RendererScope")
    End Sub

    Private Sub ShowGpuMonitor()
        If _gpuWindow IsNot Nothing Then
            _gpuWindow.Activate()
            Return
        End If
        Dim monitorWindow As New GpuMonitorWindow() With {.Owner = Me}
        _gpuWindow = monitorWindow
        AddHandler monitorWindow.Closed,
            Sub()
                _gpuWindow = Nothing
                UpdatePropertyEditor()
            End Sub
        monitorWindow.Show()
        ' The warning appears after the monitor is shown, and only if a fallback happened and a
        ' preferred adapter exists. Because a second request only activates the window, it shows
        ' at most once per opening.
        If GpuRenderingSelection.UsedFallback AndAlso
           GpuRenderingSelection.Preferred IsNot Nothing Then
            MessageBox.Show(monitorWindow,
                            GpuMonitorWindow.T(
                                "InitialGpuWarning",
                                GpuRenderingSelection.Current.Name,
                                GpuRenderingSelection.Preferred.Name,
                                Process.GetCurrentProcess().MainModule.FileName),
                            GpuMonitorWindow.T("Title"),
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End If
    End Sub

    Private Sub GridSpacing_Click(sender As Object, e As RoutedEventArgs)
        Dim activeView = GetActiveWinFormsView()
        ' Grid spacing applies only to a 2D view whose form has a viewport state. 3D views, and
        ' views without a form or state, do nothing.
        If activeView Is Nothing OrElse activeView.EstaEnVista3D OrElse activeView.Frm?.ViewportState Is Nothing Then Exit Sub
        Dim dialog As New GridSpacingDialog(activeView.Frm.ViewportState.Grid) With {.Owner = Me}
        ' ShowDialog returns a Nullable(Of Boolean); only an explicit True applies the result.
        If dialog.ShowDialog() = True Then activeView.ApplyGridSpacing(dialog.Result)
    End Sub

    Private Sub AddLabelPrintingMenu(parent As ItemsControl)
        Dim labels As New MenuItem() With {.Name = "mprintFreeLabels", .Header = LabelPrintingDialog.T("FreeMenu")}
        AddHandler labels.Click, AddressOf PrintLabels_Click
        parent.Items.Add(labels)
    End Sub

    Private Sub OnLegendLibraryChanged(sender As Object, e As LegendLibraryChangedEventArgs)
        ' Only the application's drawing folder matters. Its path is normalized with GetFullPath
        ' and compared case-insensitively with the event's directory as given.
        If Not String.Equals(Path.GetFullPath(RMFreeCore.Common.RecMinPaths.AppDrawPath), e.Directory, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        ' When the event arrives off the UI thread, the handler reposts itself to the dispatcher
        ' and repeats the path check there.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(Sub() OnLegendLibraryChanged(sender, e)))
            Exit Sub
        End If
        ' Every tab hosting a DrawViewWinForms refreshes; TryCast skips tabs with other content.
        For Each tab As TabItem In tabProyectos.Items.OfType(Of TabItem)()
            TryCast(tab.Content, DrawViewWinForms)?.RefreshProjectInterface()
        Next
    End Sub

    Private Sub btnLegendEditor_Click(sender As Object, e As RoutedEventArgs)
        ' The WinForms editor is reused while it exists and is not disposed.
        If _legendEditor IsNot Nothing AndAlso Not _legendEditor.IsDisposed Then
            _legendEditor.Activate()
            Return
        End If
        _legendEditor = New LegendEditorForm(RMFreeCore.Common.RecMinPaths.AppDrawPath, _darkMode)
        AddHandler _legendEditor.LegendSaved, AddressOf OnGlobalLegendSaved
        AddHandler _legendEditor.FormClosed, Sub() _legendEditor = Nothing
        ' The form is owned through the WPF window's handle, so it behaves as an owned window of
        ' the main window.
        _legendEditor.Show(New WinFormsWindowOwner(New WindowInteropHelper(Me).Handle))
    End Sub

    Private Sub OnGlobalLegendSaved(sender As Object, e As LegendSavedEventArgs)
        ' Nothing is propagated when the saved definition was not the effective one and its name
        ' did not change. A rename still reaches the projects.
        If Not e.WasEffectiveDefinition AndAlso
           String.Equals(e.OriginalName, e.Definition.Name, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Dim projects = New List(Of MelviLor.ProyectoGeom)()
        For Each tab As TabItem In tabProyectos.Items.OfType(Of TabItem)()
            Dim view = TryCast(tab.Content, DrawViewWinForms)
            Dim proyecto = view?.Proyecto
            If proyecto IsNot Nothing AndAlso
               MelviLor.LegendProjectRefresh.Apply(
                   proyecto, If(e.WasEffectiveDefinition, e.OriginalName, Nothing), e.Definition) Then
                projects.Add(proyecto)
            End If
        Next
        ' Notifications are sent after the loop, so every project has been updated before any
        ' modification handler runs.
        For Each proyecto In projects
            proyecto.NotifyProyectoModificado()
        Next
        UpdateLeftToolbarsVisibilityFromProject()
    End Sub

    ''' <summary>
    ''' Builds the drawn linear geometry with the dialog's parameters and adds it to the project
    ''' as one command; ending the session then closes the dialog. A refused finish leaves the
    ''' session open and the message in the dialog.
    ''' </summary>
    Private Sub FinishLinearGeometry(view As DrawViewWinForms, dialog As LinearGeometryDialog)
        Dim parameters As GalvaRo.Lines.LinearGeometryParameters = Nothing
        ' This returns without a message when no session is active, the parameters do not parse,
        ' or the form refuses the finish.
        If view?.Frm Is Nothing OrElse Not view.Frm.IsDrawingLinearGeometry OrElse Not dialog.TryReadParameters(parameters) OrElse
           Not view.Frm.ValidateLinearGeometryFinish(parameters) Then Return
        Try
            ' Generation and adding are both inside the Try, so an ArgumentException from either
            ' reaches the dialog, with its message used as a key.
            Dim result = GalvaRo.Lines.LinearGeometryGenerator.Generate(view.Frm.LinearStations, parameters)
            Dim created = MelviLor.LinearGeometryOperations.AddResult(view.Proyecto, result, LinearGeometryDialog.T("Title"), LinearGeometryDialog.T("Title"))
            view.Frm.EndLinearGeometry()
            ' The tree is rebuilt at the first created entity's group; with no entities created,
            ' no rebuild happens.
            If created.Count > 0 Then view.RebuildTreeFromProyecto(created(0).Tipo, created(0).GroupIndex)
            RefreshAfterProjectChange(view)
        Catch ex As ArgumentException
            dialog.ShowMessage(LinearGeometryDialog.T(ex.Message))
        End Try
    End Sub

    Private Sub StartLinearGeometry()
        If _linearGeometryDialog IsNot Nothing Then
            _linearGeometryDialog.Activate()
            Return
        End If
        Dim activeView = GetActiveWinFormsView()
        Dim proyecto = activeView?.Proyecto
        Dim frm = activeView?.Frm
        If proyecto Is Nothing OrElse frm Is Nothing Then Return
        ' Benched-surface work is cancelled and its dialog closed, then cancelar_dibujo_3D and
        ' MostrarVista2D run before the form switches to the top XY view.
        _benchedSurfaceGenerationCancellation?.Cancel()
        _benchedSurfaceDialog?.Close()
        activeView.cancelar_dibujo_3D()
        activeView.MostrarVista2D()
        frm.CambiarVista(MelviLor.TipoVista.XY, MelviLor.LadoVista.Superior)
        ' The drawing toggles are cleared, and the view buttons are resynchronized with the new 2D
        ' state.
        btnDraw.IsChecked = False
        btnDrawPoints.IsChecked = False
        ActualizarEstadoBotonesVista()
        ActualizarUI_TipoVistaSeleccionado()
        Dim dialog As New LinearGeometryDialog(Nothing) With {.Owner = Me}
        For Each resourceName In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceName) = FindResource(resourceName)
        Next
        Dim parameters As GalvaRo.Lines.LinearGeometryParameters = Nothing
        ' If the dialog's initial parameters do not parse, nothing starts, and the dialog is
        ' neither shown nor tracked.
        If Not dialog.TryReadParameters(parameters) Then Return
        frm.BeginLinearGeometry(parameters)
        ' The field is stored only after BeginLinearGeometry, so the single-instance check always
        ' corresponds to a live session.
        _linearGeometryDialog = dialog
        UpdateEncajesToolbarFromProject()
        UpdateLeftToolbarsVisibilityFromProject()
        ' These flags are shared by the closures. dialogIsClosing mutes form messages once closing
        ' begins. finishApplied mutes them once a finish is attempted, and makes the Closed
        ' handler end the session again.
        Dim dialogIsClosing = False
        Dim finishApplied = False
        Dim parametersChanged As LinearGeometryDialog.ParametersChangedEventHandler =
            Sub(newParameters)
                Dim changedParameters As GalvaRo.Lines.LinearGeometryParameters = Nothing
                ' Each closure looks up the active view when it runs, rather than using the
                ' captured frm.
                Dim v = GetActiveWinFormsView()
                ' The event argument is ignored and the parameters are re-read from the dialog; an
                ' unparseable state leaves the drawing unchanged.
                If v IsNot Nothing AndAlso dialog.TryReadParameters(changedParameters) Then v.Frm.UpdateLinearGeometry(changedParameters)
            End Sub
        Dim frmMessage As MelviLor.FrmDraw.LinearGeometryMessageEventHandler = Sub(message) If Not dialogIsClosing AndAlso Not finishApplied Then dialog.ShowMessage(message)
        Dim frmInformation As MelviLor.FrmDraw.LinearGeometryInformationChangedEventHandler =
            Sub(information)
                If Not dialogIsClosing AndAlso Not finishApplied Then dialog.ShowDrawingInformation(information)
            End Sub
        Dim frmEnded As MelviLor.FrmDraw.LinearGeometryEndedEventHandler =
            Sub()
                ' The flag is set before Close, so messages raised while the dialog closes are
                ' dropped.
                dialogIsClosing = True
                dialog.Close()
            End Sub
        Dim drawRequested As LinearGeometryDialog.DrawRequestedEventHandler =
            Sub()
                Dim v = GetActiveWinFormsView()
                If v IsNot Nothing Then
                    ' Set before FinishLinearGeometry so that any message or information the form
                    ' raises while finishing is dropped instead of shown in a dialog that is about
                    ' to close.
                    finishApplied = True
                    FinishLinearGeometry(v, dialog)
                End If
            End Sub
        Dim finishRequested As MelviLor.FrmDraw.LinearGeometryFinishRequestedEventHandler =
            Sub()
                ' A finish requested from the drawing form takes the same path as the dialog's
                ' draw request. FinishLinearGeometry's own null guard covers the missing view.
                finishApplied = True
                FinishLinearGeometry(GetActiveWinFormsView(), dialog)
            End Sub
        AddHandler dialog.ParametersChanged, parametersChanged
        AddHandler dialog.DrawRequested, drawRequested
        AddHandler frm.LinearGeometryFinishRequested, finishRequested
        AddHandler frm.LinearGeometryMessage, frmMessage
        AddHandler frm.LinearGeometryEnded, frmEnded
        AddHandler frm.LinearGeometryInformationChanged, frmInformation
        AddHandler dialog.Closing,
            Sub(sender, e)
                Dim v = GetActiveWinFormsView()
                ' Every close, whatever its cause, ends the session on the active view with False.
                If v IsNot Nothing Then v.Frm.EndLinearGeometry(False)
            End Sub
        AddHandler dialog.Closed,
            Sub(sender, e)
                ' All six handlers are detached, so the form no longer calls into the closed
                ' dialog or its captured flags.
                RemoveHandler dialog.ParametersChanged, parametersChanged
                RemoveHandler dialog.DrawRequested, drawRequested
                RemoveHandler frm.LinearGeometryFinishRequested, finishRequested
                RemoveHandler frm.LinearGeometryMessage, frmMessage
                RemoveHandler frm.LinearGeometryEnded, frmEnded
                RemoveHandler frm.LinearGeometryInformationChanged, frmInformation
                dialogIsClosing = True
                Dim v = GetActiveWinFormsView()
                If v IsNot Nothing AndAlso finishApplied Then v.Frm.EndLinearGeometry(False)
                If ReferenceEquals(_linearGeometryDialog, dialog) Then _linearGeometryDialog = Nothing
            End Sub
        dialog.Show()
    End Sub

    Private Sub CancelLinearGeometry()
        ' The token is cancelled before the dialog closes; the dialog's Closing and Closed
        ' handlers do the session cleanup.
        _linearGeometryCancellation?.Cancel()
        _linearGeometryDialog?.Close()
    End Sub

    Private Sub OpenDatabaseLines()
        ' Both values are read before the popup closes. A non-null _viewportImport sends the
        ' import into a window of a particular view.
        Dim request = _viewportImport
        Dim abrirEnNuevoProyecto = _abrirNuevoProyecto
        popupAbrir.IsOpen = False
        ' The target is the request's view; otherwise none when a new project is wanted; otherwise
        ' the active view. Its project's default deposit is passed to the dialog.
        Dim targetView = If(request IsNot Nothing, request.View, If(abrirEnNuevoProyecto, Nothing, GetActiveWinFormsView()))
        Dim dialog As New LineDatabaseDialog(Nothing, targetView?.Proyecto?.DefaultDeposit) With {.Owner = Me}
        For Each resourceName In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceName) = FindResource(resourceName)
        Next
        If dialog.ShowDialog() <> True Then Exit Sub
        Try
            If request IsNot Nothing Then
                ' The request's project may have been disposed while the modal dialog was open.
                If request.View.Proyecto Is Nothing OrElse request.View.Proyecto.IsDisposed Then Exit Sub
                ' Lines are first added to a temporary project, disposed at End Using. The deposit
                ' is remembered only when the transfer into the request's window reports a
                ' positive count.
                Using source As New MelviLor.ProyectoGeom()
                    MelviLor.LineDatabaseOperations.Add(source, dialog.Result, dialog.AsSurfaces, LineDatabaseDialog.T("Command"))
                    If ViewportImportTransfer.Add(source, request.View.Proyecto, request.Window, LineDatabaseDialog.T("Command")) > 0 Then
                        request.View.Proyecto.RememberDeposit(dialog.SelectedDeposit)
                    End If
                End Using
                PostImportRefresh(request.View)
                Exit Sub
            End If
            ' Without a request, ObtenerProyectoDestino supplies the destination. VerTodoGlobal
            ' runs only for a new project, and only when lines were added.
            Dim targetWinForms = ObtenerProyectoDestino(abrirEnNuevoProyecto, LineDatabaseDialog.T("ProjectName"))
            If targetWinForms?.Proyecto Is Nothing Then Exit Sub
            If MelviLor.LineDatabaseOperations.Add(targetWinForms.Proyecto, dialog.Result, dialog.AsSurfaces, LineDatabaseDialog.T("Command")) > 0 Then
                targetWinForms.Proyecto.RememberDeposit(dialog.SelectedDeposit)
                PostImportRefresh(targetWinForms)
                If abrirEnNuevoProyecto Then targetWinForms.VerTodoGlobal()
            End If
        Catch ex As Exception
            MessageBox.Show(Me, LineDatabaseDialog.T("Failed", ex.Message), LineDatabaseDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub UpdateLineToolbarAvailability()
        ' Nothing happens until the lines toolbar exists.
        If _leftToolbars.ContainsKey(LeftToolbarKind.Lineas) Then
            Dim proyecto = GetActiveProyecto()
            ' While _lineToolbarBusy is set, every child is disabled. Otherwise lindiv and
            ' linsubir need their own checks, and the rest need only an active project.
            For Each child As Control In _leftToolbars(LeftToolbarKind.Lineas).Grid.Children
                Select Case child.Name
                    Case "lindiv"
                        child.IsEnabled = Not _lineToolbarBusy AndAlso
                        MelviLor.LineToolbarOperations.CanDivide(proyecto)
                    Case "linsubir"
                        child.IsEnabled = Not _lineToolbarBusy AndAlso
                        MelviLor.LineToolbarOperations.CanProject(proyecto)
                    Case Else
                        child.IsEnabled = Not _lineToolbarBusy AndAlso proyecto IsNot Nothing
                End Select
            Next
        End If
    End Sub

    Private Sub StartAdvancedImplicitLithology(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        OpenLithologyModel(Nothing, True, True)
    End Sub

    Private Sub StartImplicitLithology(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        OpenLithologyModel(Nothing, True)
    End Sub

    Private Sub StartLithologyModel(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        OpenLithologyModel(Nothing)
    End Sub
    Public Sub OpenLithologyModel(groups As IEnumerable(Of Integer), Optional implicitModel As Boolean = False, Optional advancedModel As Boolean = False)
        If advancedModel Then Exit Sub
        Dim activeView = GetActiveWinFormsView()
        Dim proyecto = activeView?.Proyecto
        If proyecto Is Nothing Then Exit Sub
        ' An existing background calculation for this project and kind is shown instead of opening
        ' a dialog. The key is Implicit for implicit models and Lithology otherwise.
        Dim activeCalculation = BackgroundCalculation.Find(proyecto, If(advancedModel, "AdvancedImplicit", If(implicitModel, "Implicit", "Lithology")))
        If activeCalculation IsNot Nothing Then
            activeCalculation.ShowWindow()
            Exit Sub
        End If
        ' Without explicit groups, the groups of the selected Sondeo entities are used. The query
        ' is deferred, so it reflects the selection at the time it is enumerated.
        If groups Is Nothing Then groups = proyecto.SelectedEntities.
            Where(Function(entity) entity.Tipo = GarmeRen.TipoEntidad.Sondeo).
            Select(Function(entity) entity.GroupIndex)
        ' Unlike the fill-volume callback, this one looks up the active view when it is called.
        Dim activateProject As Action(Of Integer) = Sub(index) ShowNewGroup(GetActiveWinFormsView(), GarmeRen.TipoEntidad.Triangulo, index)
        Dim dialog As New LithologyModelDialog(proyecto, groups, activateProject, Nothing, implicitModel, advancedModel) With {.Owner = Me}
        For Each resourceName In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceName) = FindResource(resourceName)
        Next
        ' Each model kind has its own field, so a plain and an implicit dialog can be open at the
        ' same time.
        If advancedModel Then
            _advancedImplicitLithologyDialog = dialog
        ElseIf implicitModel Then
            _implicitLithologyDialog = dialog
        Else
            _lithologyModelDialog = dialog
        End If
        AddHandler dialog.Closed,
            Sub(sender, e)
                If implicitModel AndAlso ReferenceEquals(_implicitLithologyDialog, dialog) Then
                    _implicitLithologyDialog = Nothing
                ElseIf Not implicitModel AndAlso ReferenceEquals(_lithologyModelDialog, dialog) Then
                    _lithologyModelDialog = Nothing
                End If
                ' LeaveProject runs on every close, even when the field already refers to another
                ' dialog.
                dialog.LeaveProject()
                UpdatePropertyEditor()
            End Sub
        dialog.Show()
    End Sub

    Private Sub CancelLithologyModel()
        ' Each field is cleared before its dialog leaves the project, so the lithology Closed
        ' handlers' identity checks leave the fields alone. No dialog is closed here.
        Dim roofDialog = _roofBaseDialog
        _roofBaseDialog = Nothing
        roofDialog?.DeactivateProject()
        Dim dialog = _lithologyModelDialog
        _lithologyModelDialog = Nothing
        dialog?.LeaveProject()
        Dim implicitDialog = _implicitLithologyDialog
        _implicitLithologyDialog = Nothing
        implicitDialog?.LeaveProject()
        Dim advancedDialog = _advancedImplicitLithologyDialog
        _advancedImplicitLithologyDialog = Nothing
        advancedDialog?.LeaveProject()
    End Sub

    Private Sub btnMeasure_Checked(sender As Object, e As RoutedEventArgs)
        ' _syncingMeasurement blocks re-entry while toggles are changed inside this handler.
        If _syncingMeasurement Then Exit Sub
        _syncingMeasurement = True
        Try
            ' Any running 2D or 3D measurement is cancelled on both check and uncheck, so at most
            ' one owner is active.
            _measurementOwner?.CancelMeasurement()
            _measurementOwner = Nothing
            _measurementOwner3D?.CancelMeasurement()
            _measurementOwner3D = Nothing
            Dim activeView = GetActiveWinFormsView()
            ' IsChecked is nullable, so only True starts a measurement. Section drawing is
            ' cancelled in both views first, and the owner is chosen by whether the view is in 3D.
            If btnMeasure.IsChecked AndAlso activeView?.Frm IsNot Nothing Then
                btnDraw.IsChecked = False
                btnDrawPoints.IsChecked = False
                activeView.Frm.CancelSectionDrawing()
                activeView.View3D.CancelSectionDrawing3D()
                If activeView.EstaEnVista3D Then
                    _measurementOwner3D = activeView.View3D
                    _measurementOwner3D.BeginMeasurement()
                Else
                    _measurementOwner = activeView.Frm
                    _measurementOwner.BeginMeasurement()
                End If
                MostrarMensajeTemporal(RMFreeCore.Localization.LocalizationService.T("Measurement", "Hint"), 12)
            End If
        Finally
            _syncingMeasurement = False
        End Try
        ' The toolbar sync runs after the flag is reset, on every path including the re-entrant
        ' exit.
        SyncMeasurementToolbar()
    End Sub

End Class
