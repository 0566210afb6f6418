' Links the auto-orbit toolbar toggle to the active view's 3D viewport, and runs the benched
' surface workflow from the selected line to its generated steps. That workflow turns one selected
' line into an ordered polyline, has the user pick a start vertex in the 2D form or the 3D
' viewport, then opens a dialog whose Draw requests run in the background against an undoable
' session. _autoOrbitOwner and _syncingAutoOrbit hold the toggle's shared state.
' _benchedSurfaceDialog and _benchedSurfaceGenerationCancellation act as single-instance and
' single-run flags. StartBenchedSurfaceSelection must run first so that the views raise the start
' event this window handles.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo.Annotations
Imports GalvaRo.Earthworks
Imports RMFreeCore.Common
Imports RMFreeCore.Configuration
Imports RMFreeCore.Diagnostics
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Localization
Imports RMFreeForms
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' The one 3D viewport whose AutoOrbitStateChanged this window is subscribed to; it is stopped
    ''' and unsubscribed before being replaced or cleared.
    ''' </summary>
    Private _autoOrbitOwner As Viewport3DView
    ''' <summary>
    ''' True while SyncAutoOrbitToolbar writes the button state, so the Checked/Unchecked events
    ''' that raises return early in AutoOrbitButtonChanged.
    ''' </summary>
    Private _syncingAutoOrbit As Boolean
    ''' <summary>
    ''' Not Nothing exactly while a Draw is running; this also blocks new selections, undo and
    ''' rosette picks, even after the dialog has closed but before the run finishes.
    ''' </summary>
    Private _benchedSurfaceGenerationCancellation As CancellationTokenSource
    ''' <summary>
    ''' The open benched surface dialog, at most one at a time; cleared only by that same dialog's
    ''' Closed handler.
    ''' </summary>
    Private _benchedSurfaceDialog As BenchedSurfaceDialog
    Private _blockDatabaseDialog As BlockDatabaseDialog
    Private _blockEnvelopeDialog As BlockEnvelopeDialog
    Private _blockFieldFilterDialog As BlockFieldFilterDialog
    Private _blockInformationDialog As BlockInformationDialog
    Private _blockSurfaceConeDialog As BlockSurfaceConeDialog
    Private _blockT3Dialog As BlockT3Dialog
    Private _dimensionToolbar As StackPanel
    Private _dimensionMenu As MenuItem
    Private _dimensionTitle As TextBlock
    Private _dimensionStop As Button
    Private _dimensionsEnabled As Boolean
    Private _economicBlockDialog As EconomicBlockDialog
    Private _elementEditingProject As ProyectoGeom
    Private _lastEditingActive As Boolean
    Private _fillVolumeBlocksDialog As FillVolumeBlocksDialog
    Private _geometryCleanupDialog As GeometryCleanupDialog
    Private _gpuWindow As GpuMonitorWindow
    Private _legendEditor As LegendEditorForm
    Private _linearGeometryDialog As LinearGeometryDialog
    Private _linearGeometryCancellation As CancellationTokenSource
    Private _lineToolbarBusy As Boolean
    Friend Const AdvancedImplicitAvailable As Boolean = False
    Private _lithologyModelDialog As LithologyModelDialog
    Private _implicitLithologyDialog As LithologyModelDialog
    Private _advancedImplicitLithologyDialog As LithologyModelDialog
    Private _measurementOwner As FrmDraw
    Private _measurementOwner3D As Viewport3DView
    Private _syncingMeasurement As Boolean
    Private _memorySession As ProcessMemorySession
    Private _memoryWindow As MemoryMonitorWindow
    Private _minetrackSession As MinetrackSession
    Private _minetrackTimer As DispatcherTimer
    Private _syncingMinetrack As Boolean
    Private _oreControlForm As OreControl.DashboardForm
    Private _panOwner As FrmDraw
    Private _panOwner3D As Viewport3DView
    Private _syncingPan As Boolean
    Private _pentahedralDialog As PentahedralDialog
    Private _pointFieldFilterDialog As PointFieldFilterDialog
    Private _quickStartChecked As Boolean
    Private _recoveryTimer As DispatcherTimer
    Private _recoveryBusy As Boolean
    Private _recoveryStopping As Boolean
    Private _recoveryDialogOpen As Boolean
    Private _recoveryCancel As CancellationTokenSource
    Private _recoveryMessageUntil As Date
    Private _roofBaseDialog As RoofBaseModelDialog
    Private _sectionToolOwner As FrmDraw
    Private _sectionToolOwner3D As Viewport3DView
    Private _syncingSectionTool As Boolean
    Private _viewportImport As ViewportImportRequest
    Private _openViewButton As Button
    Private _toolbarAbrir As Border
    Private _polyTool As DrawPolylineTool
    Public referenciaCultural As String
    Private _statusClearTimer As DispatcherTimer
    Private _projectHistoryOperationRunning As Boolean
    Private Const MinCols As Integer = 2
    Private Const MaxCols As Integer = 6
    Private Const HeaderH As Double = 0.0
    Private ReadOnly _interfaceSettings As InterfaceSettings
    Private Const TOOLBTN_MARGIN As Double = 1.0
    Private Const TOOLBTN_PADDING As Double = 1.0
    Private Const TOOLBTN_BORDE As Double = 1.0
    Private _proyecto As ProyectoGeom
    Private _rcTexts As Dictionary(Of Integer, String)
    Private _panelLin As Border
    Private _gridLin As UniformGrid
    Private _panelSup As Border
    Private _gridSup As UniformGrid
    Private _panelPts As Border
    Private _gridPts As UniformGrid
    Private _panelT3 As Border
    Private _gridT3 As UniformGrid


    ''' <summary>
    ''' Registered with a default of False and no change callback, so setting it only notifies
    ''' bindings.
    ''' </summary>
    Public Shared ReadOnly HasActiveProjectProperty As DependencyProperty =
        DependencyProperty.Register(
            "HasActiveProject",
            GetType(Boolean),
            GetType(MainWindow),
            New PropertyMetadata(False))

    ''' <summary>
    ''' Starts orbit only when the button is checked and the active view is in 3D; every other case
    ''' stops the current owner. It always finishes by resyncing the button from the viewport's real
    ''' state.
    ''' </summary>
    Private Sub AutoOrbitButtonChanged(sender As Object, e As RoutedEventArgs)
        ' The change came from SyncAutoOrbitToolbar itself, not from the user.
        If _syncingAutoOrbit Then
            Return
        End If

        Dim wf = GetActiveWinFormsView()
        Dim active = btnAutoOrbit.IsChecked AndAlso wf IsNot Nothing

        If active AndAlso wf.EstaEnVista3D Then
            ' When the active view now shows a different viewport, the old one is stopped and
            ' unsubscribed so that only one viewport orbits and stale events no longer reach the
            ' toolbar.
            If _autoOrbitOwner IsNot wf.View3D Then
                If _autoOrbitOwner IsNot Nothing Then
                    RemoveHandler _autoOrbitOwner.AutoOrbitStateChanged, AddressOf SyncAutoOrbitToolbar
                    _autoOrbitOwner.StopAutoOrbit()
                End If
                _autoOrbitOwner = wf.View3D
                AddHandler _autoOrbitOwner.AutoOrbitStateChanged, AddressOf SyncAutoOrbitToolbar
            End If
            ' Both drawing toggles are cleared whenever orbit starts, so the toolbar never shows
            ' drawing and orbit checked together.
            btnDraw.IsChecked = False
            btnDrawPoints.IsChecked = False
            _autoOrbitOwner.StartAutoOrbit()
            MostrarMensajeTemporal(LocalizationService.T("AutoOrbit", "Hint"), 12)
        Else
            ' This also covers a checked button while the view is 2D; the sync below then unchecks
            ' and disables it.
            _autoOrbitOwner?.StopAutoOrbit()
        End If

        ' If StartAutoOrbit did not take effect, the button is reset from IsAutoOrbiting rather
        ' than left as the user clicked it.
        SyncAutoOrbitToolbar()
    End Sub

    ''' <summary>
    ''' Runs from the button handler and as the owner viewport's AutoOrbitStateChanged handler, so
    ''' the button follows orbit changes made inside the viewport too.
    ''' </summary>
    Private Sub SyncAutoOrbitToolbar()
        ' The button may not exist yet when this is first called.
        If btnAutoOrbit Is Nothing OrElse _syncingAutoOrbit Then
            Return
        End If

        _syncingAutoOrbit = True
        Try
            Dim wf = GetActiveWinFormsView()
            Dim viewportActive = wf IsNot Nothing AndAlso wf.EstaEnVista3D
            ' Drops the owner when the active view has left 3D or now shows a different viewport.
            If _autoOrbitOwner IsNot Nothing AndAlso
               (Not viewportActive OrElse _autoOrbitOwner IsNot wf.View3D) Then
                RemoveHandler _autoOrbitOwner.AutoOrbitStateChanged, AddressOf SyncAutoOrbitToolbar
                _autoOrbitOwner.StopAutoOrbit()
                _autoOrbitOwner = Nothing
            End If

            btnAutoOrbit.IsEnabled = viewportActive
            ' AndAlso keeps wf.View3D from being read when no 3D view is active.
            btnAutoOrbit.IsChecked = viewportActive AndAlso wf.View3D.IsAutoOrbiting
            btnAutoOrbit.ToolTip = LocalizationService.T("AutoOrbit", "Hint")
        Finally
            _syncingAutoOrbit = False
        End Try
    End Sub

    ''' <summary>
    ''' An open dialog is brought to the front, and a running generation blocks a restart. Otherwise
    ''' exactly one selected line is needed; its group is built into an ordered polyline and the
    ''' vertex pick starts on the form or the 3D viewport.
    ''' </summary>
    Friend Sub StartBenchedSurfaceSelection()
        If _benchedSurfaceDialog IsNot Nothing Then
            _benchedSurfaceDialog.Activate()
            Return
        End If

        If _benchedSurfaceGenerationCancellation IsNot Nothing Then
            Return
        End If

        Dim wf = GetActiveWinFormsView()
        Dim proyecto = wf?.Proyecto
        Dim frm = wf?.Frm
        If proyecto Is Nothing OrElse frm Is Nothing Then
            MostrarMensajeTemporal(LocalizationService.T("MainWindow", "BenchedSurface.SelectLine"), 5)
            Return
        End If

        Dim selected = proyecto.SelectedEntities.ToList()
        ' For example, two selected entities or one point fall through to the "select a line"
        ' message.
        If selected.Count <> 1 OrElse selected(0).Tipo <> TipoEntidad.Linea Then
            MostrarMensajeTemporal(LocalizationService.T("MainWindow", "BenchedSurface.SelectLine"), 5)
            Return
        End If

        Dim groupIndex = selected(0).GroupIndex
        ' The element editor is deactivated before the group check, so an invalid group still
        ' leaves it inactive.
        proyecto.ElementEditor.Deactivate()
        ' An out-of-range or deleted group returns silently with no message.
        If groupIndex >= 0 AndAlso groupIndex < proyecto.Lineas.Groups.Count AndAlso Not proyecto.Lineas.Groups(groupIndex).Deleted Then
            Dim polyline As BenchedSurface.OrderedPolyline3D
            Try
                ' A segment set the builder rejects with ArgumentException becomes a diagnostic
                ' drawn on the view plus a timed message; the segments are snapshotted again for
                ' that diagnostic.
                polyline = BenchedSurface.PolylineBuilder.Build(proyecto.Lineas.GetSegmentsSnapshot(groupIndex), 0.000001, 0.000001)
            Catch ex As ArgumentException
                Dim diagnostic = New BenchedSurface.BenchedSurfaceDiagnostic(ex.Message, proyecto.Lineas.GetSegmentsSnapshot(groupIndex), True)
                ShowBenchedDiagnostic(wf, groupIndex, diagnostic)
                MostrarMensajeTemporal(LocalizationService.T("MainWindow", "BenchedSurface.InvalidLine", BenchedSurfaceDialog.ExplainError(ex)), 8)
                Return
            End Try

            ' Removing before adding keeps repeated starts from attaching a handler twice, so one
            ' pick raises one call.
            RemoveHandler frm.BenchedSurfaceStartSelected, AddressOf OnBenchedSurfaceStartSelected
            RemoveHandler frm.BenchedSurfaceSelectionCanceled, AddressOf OnBenchedSurfaceSelectionCanceled
            AddHandler frm.BenchedSurfaceStartSelected, AddressOf OnBenchedSurfaceStartSelected
            AddHandler frm.BenchedSurfaceSelectionCanceled, AddressOf OnBenchedSurfaceSelectionCanceled
            wf.cancelar_dibujo_3D()
            ' In 3D the viewport raises the same events and runs the pick; the form's handlers
            ' stay attached in both cases.
            If wf.EstaEnVista3D Then
                RemoveHandler wf.View3D.BenchedSurfaceStartSelected, AddressOf OnBenchedSurfaceStartSelected
                AddHandler wf.View3D.BenchedSurfaceStartSelected, AddressOf OnBenchedSurfaceStartSelected
                RemoveHandler wf.View3D.BenchedSurfaceSelectionCanceled, AddressOf OnBenchedSurfaceSelectionCanceled
                AddHandler wf.View3D.BenchedSurfaceSelectionCanceled, AddressOf OnBenchedSurfaceSelectionCanceled
                wf.View3D.BeginBenchedSurfaceVertexSelection(groupIndex, polyline)
            Else
                frm.BeginBenchedSurfaceVertexSelection(groupIndex, polyline)
            End If
            btnDraw.IsChecked = False
            btnDrawPoints.IsChecked = False
            ActualizarUI_TipoVistaSeleccionado()
            ActualizarEstadoBotonesVista()
            MostrarMensajeTemporal(LocalizationService.T("MainWindow", "BenchedSurface.ChooseVertex"), 0)
        End If
    End Sub

    ''' <summary>
    ''' The start vertex is chosen: a generation session begins on the line and the benched
    ''' surface dialog opens. Each Draw generates off the UI thread from the session's current
    ''' line and commits one step; Undo takes the last step back; closing ends the session.
    ''' </summary>
    Private Sub OnBenchedSurfaceStartSelected(sender As Object, request As BenchedSurfaceStartRequest)
        Dim view = GetActiveWinFormsView()
        ' A second start event while a dialog is open is ignored.
        If view Is Nothing OrElse _benchedSurfaceDialog IsNot Nothing Then Return
        Dim session As New BenchedSurfaceGenerationSession(request)
        Dim dialog As New BenchedSurfaceDialog(request.Parameters) With {.Owner = Me}
        dialog.SetBlockSources(request.SourceProject)
        dialog.SetProjectName(request.SourceProject.Nombre)
        ' Rebuilds the line tree with the session's current group selected, then refreshes the
        ' project views.
        Dim showCurrentGroup = Sub()
                                   view.RebuildTreeFromProyecto(TipoEntidad.Linea, session.CurrentGroupIndex)
                                   RefreshAfterProjectChange(view)
                               End Sub
        AddHandler dialog.RosetteGuideChanged, Sub(rosette) view.SetRosetteGuide(rosette)
        AddHandler dialog.DrawRequested,
            Async Sub(parameters)
                ' Only one Draw runs at a time; a click during a run does nothing.
                If _benchedSurfaceGenerationCancellation IsNot Nothing Then Return
                Dim cancellation As New CancellationTokenSource()
                _benchedSurfaceGenerationCancellation = cancellation
                dialog.SetSessionState(True, session.CanUndo)
                Try
                    Dim prepared = session.PrepareParameters(parameters)
                    ' Block slopes and ore blocks are captured through the dialog on the UI thread
                    ' before the background run, using the same cancellation token.
                    If prepared.UseBlockSlopes Then prepared.DesignField = New BenchedSurface.BlockSlopeDesignField(dialog.CaptureBlockSlope(prepared, cancellation.Token),
                        prepared.BlockSlopeAnglesIncludeBerm, prepared.BenchWidth, prepared.BlockSlopeUseFallback, prepared.MeanSlopeDegrees, cancellation.Token)
                    If prepared.IncludeOreBlocks Then prepared.OreBlocks = dialog.CaptureOre(prepared, cancellation.Token)
                    ' The polyline is read into a local first, so the worker uses the session's
                    ' line as it stood when this step began.
                    Dim line = session.CurrentPolyline
                    Dim result = Await Task.Run(Function() BenchedSurface.BenchedSurfaceGenerator.Generate(line, prepared, cancellation.Token), cancellation.Token)
                    ' Commit and the refresh run only when generation returns; a cancelled or
                    ' rejected run never reaches them.
                    session.Commit(result, BenchedSurfaceDialog.Text("Title"))
                    dialog.RememberSuccessfulParameters(parameters)
                    showCurrentGroup()
                Catch ex As OperationCanceledException
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
                    dialog.ShowSessionMessage(BenchedSurfaceDialog.ExplainError(ex))
                Finally
                    _benchedSurfaceGenerationCancellation = Nothing
                    dialog.SetSessionState(False, session.CanUndo)
                End Try
            End Sub
        AddHandler dialog.UndoRequested,
            Sub()
                ' Undo is ignored while a Draw runs, and the tree refreshes only when UndoLastStep
                ' reports that a step was removed.
                If _benchedSurfaceGenerationCancellation Is Nothing AndAlso session.UndoLastStep() Then showCurrentGroup()
                dialog.SetSessionState(False, session.CanUndo)
            End Sub
        ' The rosette origin is picked in the plan view while the dialog is hidden; the pick
        ' then opens the rosette editor at that point.
        AddHandler dialog.RosetteOriginRequested,
            Sub()
                If _benchedSurfaceGenerationCancellation IsNot Nothing Then Return
                ' The origin can be picked only in the XY plan view of the 2D form; 3D and other
                ' 2D views get a message instead.
                If view.EstaEnVista3D OrElse view.Frm.ViewportState.TipoVista <> MelviLor.TipoVista.XY Then dialog.ShowSessionMessage(BenchedSurfaceDialog.Text("Rosette.PlanOnly")) : Return
                dialog.Hide()
                MostrarMensajeTemporal(BenchedSurfaceDialog.Text("Rosette.PickOrigin"), 0)
                view.Frm.BeginRosetteOriginSelection(
                    Sub(point)
                        ' The pick can finish after this dialog has closed or been replaced; it
                        ' then leaves everything as it is.
                        If Not ReferenceEquals(_benchedSurfaceDialog, dialog) Then Return
                        dialog.Show()
                        dialog.Activate()
                        MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
                        ' A pick without a point only restores the dialog.
                        If point.HasValue Then dialog.EditRosette(point.Value.X, point.Value.Y)
                    End Sub)
            End Sub
        AddHandler dialog.Closed,
            Sub()
                ' Only requests cancellation; the running Draw's Finally clears the field once its
                ' task ends.
                _benchedSurfaceGenerationCancellation?.Cancel()
                view.SetRosetteGuide(Nothing)
                ' ReferenceEquals stops a late-closing old dialog from clearing a newer one.
                If ReferenceEquals(_benchedSurfaceDialog, dialog) Then _benchedSurfaceDialog = Nothing
            End Sub
        ' Stored before Show so that a start event during showing is refused by the check above.
        _benchedSurfaceDialog = dialog
        dialog.Show()
    End Sub

    ''' <summary>
    ''' Also cancels linear geometry work; the benched dialog stays open.
    ''' </summary>
    Private Sub CancelBenchedSurfaceGeneration()
        CancelLinearGeometry()
        _benchedSurfaceGenerationCancellation?.Cancel()
    End Sub

End Class
