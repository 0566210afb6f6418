' Forwards menu and toolbar clicks to the window's own methods, and clears the window's reference
' to each modeless dialog or monitor when it closes, so the next request builds a new one.
' Handlers that edit or refresh a project first look up the active view or project and stop when
' there is none. Tool results go through ShowNewGroup, which rebuilds the view's tree, marks the
' 3D view and redraws the 2D view before the shared refresh runs. Nested helper types hold
' Minetrack session state, recovery bookkeeping, toolbar layout and native owner handles, so
' WinForms dialogs can be owned by this WPF window.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports GalvaRo.Annotations
Imports GalvaRo.Termino
Imports GalvaRo.Voxel
Imports RMFreeCore
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Models.Labels
Imports RMFreeForms
Imports WpfRecMin.ApiPanels

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Any exception while building or showing the connections dialog is reported as a localized
    ''' warning instead of propagating, and its details are not shown.
    ''' </summary>
    Private Sub DatabaseConnections_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dlg As New DatabaseConnectionsDialog(Nothing) With {.Owner = Me}
            dlg.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(Me, DatabaseConnectionsDialog.T("LoadFailed"), DatabaseConnectionsDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The menu item's checked state drives the flag. Turning it off cancels any measurement in
    ''' progress in both the 2D and the 3D owner, and the toolbar is synced in either case.
    ''' </summary>
    Private Sub Dimension_Click(sender As Object, e As RoutedEventArgs)
        _dimensionsEnabled = _dimensionMenu.IsChecked
        If _dimensionsEnabled Then
            ' With no active view, the null-conditional yields Nothing, the inner If turns that
            ' into False, and the Alignable mode is chosen. Only a view that reports 3D starts the
            ' ThreeDimensions mode.
            StartDimension(If(If(GetActiveWinFormsView()?.EstaEnVista3D, False), DimensionMode.ThreeDimensions, DimensionMode.Alignable))
        Else
            If _measurementOwner?.ActiveDimensionMode IsNot Nothing Then _measurementOwner.CancelMeasurement()
            If _measurementOwner3D?.ActiveDimensionMode IsNot Nothing Then _measurementOwner3D.CancelMeasurement()
        End If
        SyncDimensionToolbar()
    End Sub

    ''' <summary>
    ''' Opening the settings ends any measurement running in either owner, so settings never change
    ''' under an active tool.
    ''' </summary>
    Private Sub MeasureToolSettings_Click(sender As Object, e As RoutedEventArgs)
        If _measurementOwner?.ActiveDimensionMode IsNot Nothing Then _measurementOwner.CancelMeasurement()
        If _measurementOwner3D?.ActiveDimensionMode IsNot Nothing Then _measurementOwner3D.CancelMeasurement()
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs)
        ' The new-scene handler receives Nothing for both sender and event args.
        btnNuevaEscena_Click(Nothing, Nothing)
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As EventArgs)
        OpenNativeDocument()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        ' Save and Save As differ only in this flag; Save As passes True.
        SaveProjectDocument(GetActiveProyecto(), False)
    End Sub

    Private Sub btnSaveAs_Click(sender As Object, e As EventArgs)
        SaveProjectDocument(GetActiveProyecto(), True)
    End Sub

    Private Sub btnExportDxf_Click(sender As Object, e As EventArgs)
        ExportVisibleDxf()
    End Sub

    Private Sub btnExportShape_Click(sender As Object, e As EventArgs)
        ExportVisibleShape()
    End Sub

    Private Sub btnTransformEntity_Click(sender As Object, e As EventArgs)
        Dim vw = GetActiveWinFormsView()
        Dim proy = vw?.Proyecto
        ' Returns silently when there is no project or when a pit job or background calculation
        ' locks it, so the dialog never edits a project that is in use.
        If proy Is Nothing OrElse PitJob.Locks(proy) OrElse BackgroundCalculation.Locks(proy) Then Return
        Dim dlg As New EntityTransformDialog(proy, Nothing) With {.Owner = Me}
        ' ShowDialog returns a nullable Boolean, so only an explicit accept refreshes. Passing
        ' Nothing and -1 rebuilds the tree with no group selected.
        If dlg.ShowDialog() = True Then
            vw.RebuildTreeFromProyecto(Nothing, -1)
            RefreshAfterProjectChange(vw)
        End If
    End Sub

    Private Sub GeometryCleanupDialog_Closed(sender As Object, e As EventArgs)
        _geometryCleanupDialog = Nothing
    End Sub

    Private Sub GpuMonitor_Closed(sender As Object, e As EventArgs)
        _gpuWindow = Nothing
    End Sub

    Private Sub PrintLabels_Click(sender As Object, e As RoutedEventArgs)
        ' The dialog is parented by this window's native handle, which WindowInteropHelper reports
        ' as zero before the window has one.
        QuavaRex.Labels.LabelPrintingDialog.ShowFree(New WindowInteropHelper(Me).Handle, _darkMode)
    End Sub

    ' The block tools are modeless: closing one lets the next request open a new dialog.
    Private Sub BlockDatabaseDialog_Closed(sender As Object, e As EventArgs)
        _blockDatabaseDialog = Nothing
    End Sub

    Private Sub BlockEnvelopeDialog_Closed(sender As Object, e As EventArgs)
        _blockEnvelopeDialog = Nothing
    End Sub

    Private Sub BlockFieldFilterDialog_Closed(sender As Object, e As EventArgs)
        _blockFieldFilterDialog = Nothing
    End Sub

    Private Sub BlockInformationDialog_Closed(sender As Object, e As EventArgs)
        _blockInformationDialog = Nothing
    End Sub

    Private Sub BlockSurfaceConeDialog_Closed(sender As Object, e As EventArgs)
        _blockSurfaceConeDialog = Nothing
    End Sub

    Private Sub BlockT3Dialog_Closed(sender As Object, e As EventArgs)
        _blockT3Dialog = Nothing
    End Sub

    ''' <summary>
    ''' A tool added or changed a group: the view's tree is rebuilt with that group selected (none
    ''' for Nothing) and both views and the toolbars follow.
    ''' </summary>
    Private Sub ShowNewGroup(view As DrawViewWinForms, kind As GarmeRen.TipoEntidad?, index As Integer)
        ' Stops for a missing view, a missing project or a disposed project. The tree is rebuilt
        ' before the views refresh, so the selection is in place when they draw.
        If view?.Proyecto Is Nothing OrElse view.Proyecto.IsDisposed Then Return
        view.RebuildTreeFromProyecto(kind, index)
        view.MarkView3DForRefresh()
        view.Refresh2DAfterGeometryChange()
        RefreshAfterProjectChange(view)
    End Sub

    Private Sub UpdatePropertyEditor()
        GetActiveWinFormsView()?.RefreshProjectInterface()
    End Sub

    ''' <summary>Previous and next view follow the active view's history.</summary>
    Private Sub ActualizarEstadoBotonesVista()
        Dim frm = GetActiveFrmDraw()
        ' Both buttons are disabled when no drawing form is active.
        btnVistaPrev.IsEnabled = frm IsNot Nothing AndAlso frm.CanUndoView()
        btnVistaSig.IsEnabled = frm IsNot Nothing AndAlso frm.CanRedoView()
    End Sub

    ''' <summary>The window title names the active document, marked when it has unsaved changes.</summary>
    Private Sub ActualizarTituloVentana()
        Dim project = GetActiveProyecto()
        ' With no project the title is just "RecMin". A project with unsaved changes shows its
        ' display name, then " *", then " - RecMin".
        Title = If(project Is Nothing, "RecMin", DocumentDisplayName(project) & If(project.HasUnsavedChanges, " *", "") & " - RecMin")
    End Sub

    ''' <summary>
    ''' The drillhole table import for a database the selection form names; True when the
    ''' import ran.
    ''' </summary>
    Private Function AbrirSondeoTablesImportWizard(source As SondeoDataSourceContext, form As Frm_sondeos_select, project As MelviLor.ProyectoGeom) As Boolean
        Dim view = GetActiveWinFormsView()
        ' The callback captures the view that was active when the wizard opened and rebuilds its
        ' tree with no group selected. The return value is True only when the dialog was accepted.
        Dim dialog As New SondeoTableImportDialog(project, Sub() ShowNewGroup(view, Nothing, -1), source, True) With {.Owner = Me}
        Return dialog.ShowDialog() = True
    End Function

    ''' <summary>
    ''' The legend editor is a WinForms form, so its close event carries FormClosedEventArgs.
    ''' </summary>
    Private Sub LegendEditor_Closed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        _legendEditor = Nothing
    End Sub

    Private Sub MemoryStatusTimer_Tick(sender As Object, e As EventArgs)
        UpdateMemoryStatus()
    End Sub

    Private Sub MemoryMonitor_Closed(sender As Object, e As EventArgs)
        _memoryWindow = Nothing
    End Sub

    Private Sub DetachBackgroundCalculation()
        ' Removing the handler stops later Finished notifications from reaching this window.
        RemoveHandler BackgroundCalculation.Finished, AddressOf BackgroundCalculationFinished
    End Sub

    Private Sub ProjectStoreOptions_Click(sender As Object, e As RoutedEventArgs)
        ' Using disposes the WinForms dialog once the modal call returns. The owner wrapper makes
        ' this window its parent.
        Using dlg As New RMFreeForms.SondeoTableSetsDialog(Nothing, _darkMode)
            Dim dlgOwner = New LabelOwner(New WindowInteropHelper(Me).Handle)
            dlg.ShowDialog(dlgOwner)
        End Using
    End Sub

    Private Sub StatusClearTimer_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped first, so each start resets the status text only once.
        _statusClearTimer.Stop()
        lblStatus.Text = TranslateMainWindow("Status.Ready")
    End Sub

    Private Sub QuickStartHelp_Click(sender As Object, e As RoutedEventArgs)
        ShowQuickStartHelp()
    End Sub

    Private Sub ReleaseNotesHelp_Click(sender As Object, e As RoutedEventArgs)
        ShowReleaseNotesHelp()
    End Sub

    Private Sub RecoveryVersions_Click(sender As Object, e As RoutedEventArgs)
        ShowRecoveryVersions(False)
    End Sub

    Private NotInheritable Class MinetrackMapOptions
        Public WorkId As Integer
        Public Epsg As Integer
    End Class

    Private NotInheritable Class MinetrackSession
        Implements IDisposable

        Public Project As MelviLor.ProyectoGeom
        ''' <summary>
        ''' The source is created with the session and owned by it: Dispose cancels it, then
        ''' disposes it.
        ''' </summary>
        Public ReadOnly Cancellation As New CancellationTokenSource()
        Public Client As MinetrackClient
        Public Catalog As MinetrackCatalog
        Public Work As MinetrackWork
        Public Projection As MinetrackMapProjection
        ''' <summary>
        ''' A new session starts out disconnected.
        ''' </summary>
        Public LastState As MinetrackConnectionState = MinetrackConnectionState.Disconnected
        Public StatusText As String
        Public OreControl As Boolean
        Public FocusWhenAvailable As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The token is cancelled before the projection and client are disposed, and the source
            ' itself is disposed last.
            Cancellation.Cancel()
            Projection?.Dispose()
            Client?.Dispose()
            Cancellation.Dispose()
        End Sub
    End Class

    Private NotInheritable Class ApiWindowOwner
        Implements System.Windows.Forms.IWin32Window

        Public Sub New(ownerWindow As Window)
            ' The handle is read once, at construction. A window that has no native handle yet
            ' yields zero.
            Handle = New WindowInteropHelper(ownerWindow).Handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    End Class

    Private Class RecoveryProjectState
        ''' <summary>
        ''' Each state gets a new GUID written as 32 hex digits with no hyphens. Its backup time
        ''' starts at the moment of creation and its revision at -1.
        ''' </summary>
        Public Id As String = Guid.NewGuid().ToString("N")
        Public LastBackupUtc As Date = Date.UtcNow
        Public Revision As Long = -1L
        ''' <summary>
        ''' Without an initializer this field starts at Date.MinValue.
        ''' </summary>
        Public NextAttemptUtc As Date
        Public Changed As Action
    End Class

    Private Class LabelOwner
        Implements System.Windows.Forms.IWin32Window

        ''' <summary>
        ''' The handle is stored as given; no window is looked up.
        ''' </summary>
        Private ReadOnly _handle As IntPtr

        Public Sub New(handle As IntPtr)
            _handle = handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return _handle
            End Get
        End Property
    End Class

    Private NotInheritable Class ViewportImportRequest
        Public View As DrawViewWinForms
        ''' <summary>
        ''' Pairs the view with the import window it was requested for.
        ''' </summary>
        Public Window As GalvaRo.Import.ProjectedImportWindow
    End Class

    Private NotInheritable Class WinFormsWindowOwner
        Implements System.Windows.Forms.IWin32Window

        Private ReadOnly _handle As IntPtr

        ''' <summary>
        ''' Same role as LabelOwner: it wraps a raw native handle supplied by the caller.
        ''' </summary>
        Public Sub New(handle As IntPtr)
            _handle = handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
            Get
                Return _handle
            End Get
        End Property
    End Class

    Private Class LeftToolbarInfo
        Public Property Kind As LeftToolbarKind
        Public Property Panel As Border
        Public Property Grid As UniformGrid
        Public Property ButtonCount As Integer
        ''' <summary>
        ''' A toolbar counts as visible until this flag is set otherwise.
        ''' </summary>
        Public Property IsVisible As Boolean = True
    End Class

End Class
