' Keeps the main window's toolbars in step with the active view, drives a process memory monitor,
' opens the mesh dialogs and runs the Minetrack live-machine feed. StartMemoryMonitor creates
' _memorySession on first use; a timer then refreshes the status button, and RunMemoryAction
' brackets work as tracked operations. Exactly one _minetrackSession is shared by the Minetrack
' and ore-control buttons. UpdateMinetrackDisplay rebuilds its markers, and StopMinetrack tears it
' down when the project changes, is disposed, fails or loses license approval.
' ActiveViewportChanged is the hub: it resyncs every toolbar and subscribes once per pane form to
' measurement and section events.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports MelviLor
Imports RMFreeCore
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Localization
Imports RMFreeCore.Diagnostics

Imports RMFreeCore.Common
Imports RMFreeCore.Licensing
Imports RMFreeForms
Imports GarmeRen
Imports MelviLor.Entities
Imports GalvaRo.Triangulations
Imports System.Windows.Media

Imports System.Windows.Input

Imports GalvaRo.MapProjection

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Cancels measurement owners that no longer match the active view. A 2D owner goes when there
    ''' is no frame, the view is in 3D, or it belongs to another form; a 3D owner goes when the view
    ''' left 3D or shows another View3D. This method is subscribed to MeasurementStateChanged, so
    ''' _syncingMeasurement makes any call raised while it runs return at once.
    ''' </summary>
    Private Sub SyncMeasurementToolbar()
        If btnMeasure IsNot Nothing AndAlso Not _syncingMeasurement Then
            _syncingMeasurement = True
            Try
                Dim view = GetActiveWinFormsView()
                Dim hasFrame As Boolean = view?.Frm IsNot Nothing
                Dim in3D As Boolean = hasFrame AndAlso view.EstaEnVista3D
                If _measurementOwner IsNot Nothing Then
                    If Not hasFrame OrElse in3D OrElse _measurementOwner IsNot view.Frm Then
                        _measurementOwner.CancelMeasurement()
                        _measurementOwner = Nothing
                    End If
                End If
                If _measurementOwner3D IsNot Nothing Then
                    If Not in3D OrElse _measurementOwner3D IsNot view.View3D Then
                        _measurementOwner3D.CancelMeasurement()
                        _measurementOwner3D = Nothing
                    End If
                End If
                btnMeasure.IsEnabled = hasFrame
                ' A measurement with an ActiveDimensionMode value does not check the measure
                ' button; only plain measuring does, in 2D or 3D depending on the view.
                btnMeasure.IsChecked = hasFrame AndAlso If(in3D,
                    view.View3D.IsMeasuring AndAlso Not view.View3D.ActiveDimensionMode.HasValue,
                    view.Frm.IsMeasuring AndAlso Not view.Frm.ActiveDimensionMode.HasValue)
            Finally
                _syncingMeasurement = False
            End Try
            ' Runs after the guard flag is reset and outside the Try, so the dimension toolbar
            ' syncs even if the measure sync threw.
            SyncDimensionToolbar()
        End If
    End Sub

    ''' <summary>
    ''' Only the first call creates the session and attaches the Tick handler. ShowMemoryMonitor and
    ''' BeginMemoryOperation can therefore call it freely without stacking duplicate handlers. The
    ''' immediate UpdateMemoryStatus fills the button without waiting for the first tick.
    ''' </summary>
    Private Sub StartMemoryMonitor()
        If _memorySession Is Nothing Then
            _memorySession = New ProcessMemorySession(Nothing, True)
            AddHandler _memoryStatusTimer.Tick, Sub() UpdateMemoryStatus()
            _memoryStatusTimer.Start()
            UpdateMemoryStatus()
        End If
    End Sub

    ''' <summary>
    ''' The recovery heartbeat runs on every tick, before the session check. The delta is current
    ''' minus reference working set, so it turns negative once memory falls below the reference
    ''' sample.
    ''' </summary>
    Private Sub UpdateMemoryStatus()
        RecoveryStore.Current?.Heartbeat()
        If _memorySession IsNot Nothing Then
            Dim current = _memorySession.Current
            Dim reference = _memorySession.Reference
            memoryStatusButton.Content = MemoryMonitorWindow.T("Status", MemoryMonitorWindow.MiB(current.WorkingSet, False), MemoryMonitorWindow.MiB(current.WorkingSet - reference.WorkingSet, True))
            ' The available-memory suffix appears only when the system reported a value; otherwise
            ' the button shows the working-set part alone.
            If current.SystemAvailablePhysicalBytes.HasValue Then
                memoryStatusButton.Content &= " · " & MemoryMonitorWindow.T("AvailableStatus", MemoryMonitorWindow.GiB(current.SystemAvailablePhysicalBytes.Value))
            End If
            memoryStatusButton.ToolTip = MemoryMonitorWindow.T("Title") & Environment.NewLine & MemoryMonitorWindow.AvailableText(current)
        End If
    End Sub

    Private Sub MemoryStatus_Click(sender As Object, e As RoutedEventArgs) Handles memoryStatusButton.Click
        ShowMemoryMonitor()
    End Sub

    ''' <summary>
    ''' Keeps a single monitor window: a second click activates the existing one. The two brushes
    ''' are copied from this window's resources before ApplyParameterTheme, and the Closed handler
    ''' clears _memoryWindow so the next click builds a new window.
    ''' </summary>
    Private Sub ShowMemoryMonitor()
        StartMemoryMonitor()
        If _memoryWindow IsNot Nothing Then
            _memoryWindow.Activate()
            Return
        End If
        Dim monitor As New MemoryMonitorWindow(_memorySession) With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            monitor.Resources(key) = FindResource(key)
        Next
        monitor.ApplyParameterTheme()
        _memoryWindow = monitor
        AddHandler monitor.Closed, Sub() _memoryWindow = Nothing
        monitor.Show()
    End Sub

    ''' <summary>
    ''' Cancels any pending _recoveryCancel work before the operation is recorded.
    ''' StartMemoryMonitor guarantees _memorySession is set for the BeginOperation call that returns
    ''' the operation id.
    ''' </summary>
    Private Function BeginMemoryOperation(operation As String, source As String) As Guid
        _recoveryCancel?.Cancel()
        RecoveryStore.Current?.Operation(operation)
        RecoveryStore.Current?.Log("Operation started: " & operation, Nothing)
        StartMemoryMonitor()
        Return _memorySession.BeginOperation(operation, source)
    End Function

    ''' <summary>
    ''' succeeded becomes True only if the action returns without throwing. On an exception the
    ''' Finally reports the operation as failed, and the exception still propagates to the caller.
    ''' </summary>
    Private Sub RunMemoryAction(operation As String, source As String, action As Action)
        Dim operationId As Guid = BeginMemoryOperation(operation, source)
        Dim succeeded As Boolean = False
        Try
            action.Invoke()
            succeeded = True
        Finally
            _memorySession?.CompleteOperation(operationId, succeeded)
        End Try
    End Sub

    ''' <summary>
    ''' The timer stops first so no tick reads the session while it is being disposed. Closing the
    ''' monitor fires its Closed handler, which clears _memoryWindow.
    ''' </summary>
    Private Sub StopMemoryMonitor()
        _memoryStatusTimer.Stop()
        _memoryWindow?.Close()
        _memorySession?.Dispose()
    End Sub

    ''' <summary>
    ''' project is Nothing when no view is active; CanOpen decides whether the dialog opens. The
    ''' dialog is modal and its callback shows a new group with no entity type and index -1.
    ''' </summary>
    Private Sub StartMeshIntersections(sender As Object, e As RoutedEventArgs)
        Dim view = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If MeshIntersectionDialog.CanOpen(project) Then
            Dim dialog As New MeshIntersectionDialog(project, Sub() ShowNewGroup(view, Nothing, -1)) With {.Owner = Me}
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(key) = FindResource(key)
            Next
            dialog.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Gated by the same AvailableChoices check as remeshing. If a "Taubin" calculation is already
    ''' running for this project, its window is brought up instead of starting a second one.
    ''' </summary>
    Private Sub StartTaubinSmoothing(sender As Object, e As RoutedEventArgs)
        Dim view = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If MeshRemeshingDialog.AvailableChoices(project).Count <> 0 Then
            Dim running = BackgroundCalculation.Find(project, "Taubin")
            If running IsNot Nothing Then
                running.ShowWindow()
                Return
            End If
            Dim selection = project.SelectedEntities
            ' Only the first selected triangulation is offered as the starting group.
            Dim selected As EntityRef = selection.FirstOrDefault(Function(r) r.Tipo = TipoEntidad.Triangulo)
            ' When no selected entity is a triangulation, -1 is passed instead of a group index. The
            ' completion callback comes before the group index here, while the remeshing
            ' dialog takes them the other way round.
            Dim dialog As New TaubinSmoothingDialog(project, If(selected.Tipo = TipoEntidad.Triangulo, selected.GroupIndex, -1), Sub(groupIndex) ShowNewGroup(view, TipoEntidad.Triangulo, groupIndex), Nothing) With {.Owner = Me}
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(key) = FindResource(key)
            Next
            ' Shown modelessly, unlike the intersection dialog, so the user can keep working while
            ' it runs.
            dialog.Show()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors StartTaubinSmoothing, but looks for a running "Remeshing" calculation. Here the
    ''' callback is passed before the group index.
    ''' </summary>
    Private Sub StartMeshRemeshing(sender As Object, e As RoutedEventArgs)
        Dim view = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If MeshRemeshingDialog.AvailableChoices(project).Count <> 0 Then
            Dim running = BackgroundCalculation.Find(project, "Remeshing")
            If running IsNot Nothing Then
                running.ShowWindow()
                Return
            End If
            Dim selection = project.SelectedEntities
            Dim selected As EntityRef = selection.FirstOrDefault(Function(r) r.Tipo = TipoEntidad.Triangulo)
            Dim dialog As New MeshRemeshingDialog(project, Sub(groupIndex) ShowNewGroup(view, TipoEntidad.Triangulo, groupIndex), If(selected.Tipo = TipoEntidad.Triangulo, selected.GroupIndex, -1), Nothing) With {.Owner = Me}
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(key) = FindResource(key)
            Next
            dialog.Show()
        End If
    End Sub

    ''' <summary>
    ''' Forwards the key and values to LocalizationService.T with "Minetrack" as the first argument.
    ''' </summary>
    Private Shared Function MinetrackText(key As String, ParamArray values As Object()) As String
        Return LocalizationService.T("Minetrack", key, values)
    End Function

    ''' <summary>
    ''' The result is assigned through the function name. UTM codes become zone plus hemisphere
    ''' text; any code for which TryGetUtm returns False, e.g. 1234, becomes "EPSG:1234", formatted
    ''' culture-independently.
    ''' </summary>
    Private Shared Function MinetrackMapReference(epsg As Integer) As String
        Dim zone As Integer
        Dim south As Boolean
        If MinetrackMapProjection.TryGetUtm(epsg, zone, south) Then
            MinetrackMapReference = MinetrackText("UtmReference", zone, MinetrackText(If(south, "South", "North")))
        Else
            MinetrackMapReference = "EPSG:" & epsg.ToString(CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Ignores calls from a session that is no longer current, so late updates from a stopped
    ''' session cannot overwrite the status. The text is stored on the session so StopMinetrack can
    ''' tell whether the status bar still shows it.
    ''' </summary>
    Private Sub SetMinetrackStatus(session As MinetrackSession, text As String)
        If _minetrackSession Is session Then
            session.StatusText = text
            SetStatus(text)
        End If
    End Sub

    ''' <summary>
    ''' _minetrackSession is cleared before anything else. Calls into SetMinetrackStatus for this
    ''' session then do nothing, and the closing SyncMinetrackToolbar sees no session and does not
    ''' try to stop it again.
    ''' </summary>
    Private Sub StopMinetrack()
        Dim session = _minetrackSession
        _minetrackSession = Nothing
        _minetrackTimer?.Stop()
        CloseOreControl()
        If session IsNot Nothing Then
            ' Clears the status bar only while it still shows this session's text, so a newer
            ' message, such as MapError, is kept.
            If session.StatusText IsNot Nothing AndAlso lblStatus.Text = session.StatusText Then
                SetStatus(String.Empty)
            End If
            ' Cancels the session's token, then clears the markers with an empty array unless the
            ' project has already been disposed.
            session.Cancellation.Cancel()
            If Not session.Project.IsDisposed Then
                session.Project.SetLiveMachines(Array.Empty(Of LiveMachineMarker)())
            End If
        End If
        SyncMinetrackToolbar()
    End Sub

    ''' <summary>
    ''' Stops the session when the active project is another one or has been disposed. Both buttons
    ''' reflect one session: the Minetrack button is checked in normal mode, the ore-control button
    ''' in OreControl mode. StopMinetrack calls back into this method, and _syncingMinetrack makes
    ''' that nested call return so the outer one sets the buttons.
    ''' </summary>
    Private Sub SyncMinetrackToolbar()
        If btnMinetrack IsNot Nothing AndAlso Not _syncingMinetrack Then
            _syncingMinetrack = True
            Try
                Dim project As ProyectoGeom = GetActiveWinFormsView()?.Proyecto
                If _minetrackSession IsNot Nothing Then
                    If project IsNot _minetrackSession.Project OrElse project.IsDisposed Then
                        StopMinetrack()
                    End If
                End If
                btnMinetrack.IsEnabled = project IsNot Nothing AndAlso Not project.IsDisposed
                btnMinetrack.IsChecked = _minetrackSession IsNot Nothing AndAlso Not _minetrackSession.OreControl
                btnOreControl.IsEnabled = btnMinetrack.IsEnabled
                btnOreControl.IsChecked = _minetrackSession IsNot Nothing AndAlso _minetrackSession.OreControl
                btnOreControl.ToolTip = MinetrackText("OreControlToggle") & Environment.NewLine & MinetrackText("Legend")
                miOreApiAccount.Header = MinetrackText("ApiAccount")
                miMinetrackApiAccount.Header = MinetrackText("ApiAccount")
                ConfigureLiveSymbolSizeMenu(miOreSymbolSize)
                ConfigureLiveSymbolSizeMenu(miMinetrackSymbolSize)
                btnMinetrack.ToolTip = MinetrackText(If(_minetrackSession Is Nothing, "Toggle", "Stop"))
                ' The accessible name stays "Toggle" while the tooltip switches to "Stop" during a
                ' session.
                AutomationProperties.SetName(btnMinetrack, MinetrackText("Toggle"))
            Finally
                _syncingMinetrack = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until the session's catalog is loaded. Each call rebuilds the full marker list
    ''' from the fleet positions at the current UTC time and replaces the project's live machines
    ''' with it. Positions whose MachineryId is missing from the catalog are skipped. In OreControl
    ''' mode only machines in _oreControlMachines are shown, and _oreControlTrips are added to the
    ''' client trips.
    ''' </summary>
    Private Sub UpdateMinetrackDisplay()
        Dim session = _minetrackSession
        Dim markers As List(Of LiveMachineMarker)
        Dim connection As MinetrackConnectionState
        Dim liveText, stateText As String
        Dim button As ToggleButton
        If session IsNot Nothing AndAlso session.Catalog IsNot Nothing Then
            ' Also stops when the user has switched the active view to a different project.
            If session.Project.IsDisposed OrElse GetActiveWinFormsView()?.Proyecto IsNot session.Project Then
                StopMinetrack()
                Return
            End If
            Try
                markers = New List(Of LiveMachineMarker)()
                For Each position In session.Client.Fleet.Current(DateTimeOffset.UtcNow)
                    Dim machine As MinetrackMachine = Nothing
                    If session.Catalog.Machines.TryGetValue(position.MachineryId, machine) Then
                        If Not session.OreControl OrElse _oreControlMachines.Contains(machine.Id) Then
                            Dim symbol = MinetrackProduction.Symbol(machine.TypeId, CatalogName(session.Catalog.Types, machine.TypeId))
                            Dim materialName As String = position.MaterialName
                            ' A blank MaterialName falls back to the catalog name for MaterialId;
                            ' with no id it stays blank.
                            If String.IsNullOrWhiteSpace(materialName) Then
                                If position.MaterialId.HasValue Then
                                    materialName = CatalogName(session.Catalog.Materials, position.MaterialId.Value)
                                End If
                            End If
                            Dim state = MinetrackProduction.State(machine.Id, position, materialName, If(session.OreControl, _oreControlTrips.Concat(session.Client.Trips), session.Client.Trips))
                            Dim trail As Point3D()
                            ' Only machines with the Truck symbol get a trail. Their history
                            ' points go through the same projection as the current position.
                            If symbol <> MinetrackSymbol.Truck AndAlso symbol <> MinetrackSymbol.Truck Then
                                trail = Array.Empty(Of Point3D)()
                            Else
                                Dim history = session.Client.Fleet.Trail(machine.Id, DateTimeOffset.UtcNow)
                                trail = history.Select(Function(p) session.Projection.Project(p)).ToArray()
                            End If
                            markers.Add(New LiveMachineMarker With {
                                .MachineryId = machine.Id,
                                .Name = If(String.IsNullOrWhiteSpace(machine.ShortName), machine.Name, machine.ShortName),
                                .SymbolSize = My.Settings.LiveMachineSymbolSize,
                                .Symbol = symbol,
                                .MaterialState = state,
                                .Trail = trail,
                                .TypeId = machine.TypeId,
                                .Position = session.Projection.Project(position),
                                .Information = MinetrackInformation(session.Catalog, machine, position, session.Client.Trips)
                            })
                        End If
                    End If
                Next
                session.Project.SetLiveMachines(markers)
                ' FocusWhenAvailable is one-shot: the view is focused on the machines the first
                ' time at least one marker exists.
                If markers.Count > 0 AndAlso session.FocusWhenAvailable Then
                    session.FocusWhenAvailable = False
                    GetActiveWinFormsView()?.Frm?.FocusLiveMachines()
                End If
                connection = session.Client.ConnectionState
                liveText = MinetrackText("LiveStatus", markers.Count, session.Work.Name, MinetrackMapReference(session.Projection.Epsg))
                ' Live maps to "Listening", Connecting to "Connecting", and any other state to
                ' "Reconnecting".
                stateText = MinetrackText(If(connection = MinetrackConnectionState.Live, "Listening", If(connection = MinetrackConnectionState.Connecting, "Connecting", "Reconnecting")))
                ' The tooltip goes on whichever button matches the session's mode.
                button = If(session.OreControl, btnOreControl, btnMinetrack)
                button.ToolTip = liveText & Environment.NewLine & stateText & Environment.NewLine & MinetrackText("Legend") & Environment.NewLine & MinetrackText("Stop")
                If session.Catalog.UnavailableCatalogs.Count > 0 Then
                    button.ToolTip &= Environment.NewLine & MinetrackText("PartialCatalogs")
                End If
                ' The status bar is rewritten only when the connection state changes, not on every
                ' refresh.
                If connection <> session.LastState Then
                    session.LastState = connection
                    SetMinetrackStatus(session, liveText & " · " & stateText)
                End If
            Catch ex As Exception
                ' MapError is set before StopMinetrack, which clears the status only when it still
                ' equals the session's own text, so the error stays visible.
                SetStatus(MinetrackText("MapError"))
                StopMinetrack()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the multi-line marker information. trips defaults to an empty set, so LatestTrip can
    ''' return Nothing. Missing values show as "—" rather than being dropped, except altitude,
    ''' speed, material, load area and zone, which are omitted when absent.
    ''' </summary>
    Private Shared Function MinetrackInformation(catalog As MinetrackCatalog, machine As MinetrackMachine, position As MinetrackPosition, Optional trips As IEnumerable(Of MinetrackTrip) = Nothing) As String
        Dim latestTrip = MinetrackProduction.LatestTrip(machine.Id, position.Time, If(trips, Array.Empty(Of MinetrackTrip)()))
        Dim lines As New List(Of String) From {
            machine.Name,
            MinetrackText("Capacity", MinetrackNumber(machine.CapacityM3), MinetrackNumber(machine.CapacityTm))
        }
        Dim symbol = MinetrackProduction.Symbol(machine.TypeId, CatalogName(catalog.Types, machine.TypeId))
        ' The transported line appears for trucks, and for any machine with a latest trip.
        If symbol = MinetrackSymbol.Truck OrElse symbol = MinetrackSymbol.Truck OrElse latestTrip IsNot Nothing Then
            lines.Add(MinetrackText("Transported", MinetrackNumber(latestTrip?.Quantity), MinetrackMissingText(latestTrip?.QuantityUnit)))
        End If
        lines.Add(MinetrackText("Operator", MinetrackMissingText(latestTrip?.OperatorName)))
        lines.AddRange({
            MinetrackText("MachineType", CatalogName(catalog.Types, machine.TypeId)),
            MinetrackText("PositionTime", position.Time.ToLocalTime().ToString("G") & " " & position.Time.ToLocalTime().ToString("zzz")),
            MinetrackText("Coordinates", position.Longitude, position.Latitude)
        })
        If position.Altitude.HasValue Then
            lines.Add(MinetrackText("Altitude", position.Altitude.Value))
        End If
        If position.Speed.HasValue Then
            ' A speed that is present but not finite, such as NaN, is omitted.
            If IsFinite(position.Speed.Value) Then
                lines.Add(MinetrackText("Speed", position.Speed.Value))
            End If
        End If
        Dim materialName As String = position.MaterialName
        If String.IsNullOrWhiteSpace(materialName) Then
            If position.MaterialId.HasValue Then
                materialName = CatalogName(catalog.Materials, position.MaterialId.Value)
            End If
        End If
        If Not String.IsNullOrWhiteSpace(materialName) Then
            lines.Add(MinetrackText("Material", materialName))
        End If
        If position.LoadAreaId.HasValue Then
            lines.Add(MinetrackText("LoadArea", CatalogName(catalog.Areas, position.LoadAreaId.Value)))
        End If
        If position.ZoneId.HasValue Then
            lines.Add(MinetrackText("Zone", CatalogName(catalog.Zones, position.ZoneId.Value)))
        End If
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Returns the trimmed text, or "—" for Nothing, empty or whitespace-only input.
    ''' </summary>
    Private Shared Function MinetrackMissingText(value As String) As String
        If Not String.IsNullOrWhiteSpace(value) Then
            Return value.Trim()
        End If
        Return "—"
    End Function

    ''' <summary>
    ''' Nothing, NaN or infinity give "—"; 12.5 gives "12.5", or "12,5" in a culture with a decimal
    ''' comma.
    ''' </summary>
    Private Shared Function MinetrackNumber(value As Double?) As String
        If Not value.HasValue OrElse Not IsFinite(value.Value) Then
            Return "—"
        End If
        Return value.Value.ToString("G", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A missing id or a blank name gives "#" plus the id, e.g. 17 gives "#17", so the information
    ''' always shows something.
    ''' </summary>
    Private Shared Function CatalogName(catalog As Dictionary(Of Integer, String), id As Integer) As String
        Dim name As String = Nothing
        If Not catalog.TryGetValue(id, name) OrElse String.IsNullOrWhiteSpace(name) Then
            Return "#" & id.ToString(CultureInfo.InvariantCulture)
        End If
        Return name
    End Function

    Private Sub ShowMinetrackCompanyDenied()
        MessageBox.Show(Me, MinetrackText("CompanyDenied"), MinetrackText("Title"), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Removing before adding keeps a single subscription if Loaded fires more than once.
    ''' </summary>
    Private Sub InitializeMinetrackLicenseAccess() Handles Me.Loaded
        RemoveHandler LicenseSession.Service.InformationChanged, AddressOf MinetrackLicenseChanged
        AddHandler LicenseSession.Service.InformationChanged, AddressOf MinetrackLicenseChanged
    End Sub

    ''' <summary>
    ''' Unsubscribes on close so the license service no longer calls into this window.
    ''' </summary>
    Private Sub ReleaseMinetrackLicenseAccess() Handles Me.Closed
        RemoveHandler LicenseSession.Service.InformationChanged, AddressOf MinetrackLicenseChanged
    End Sub

    ''' <summary>
    ''' May be raised off the UI thread; it then re-enters itself through BeginInvoke. The session
    ''' stops only once verification has finished (not Checking), a session is active and the policy
    ''' result is anything other than Allowed.
    ''' </summary>
    Private Sub MinetrackLicenseChanged(sender As Object, e As EventArgs)
        If Not Dispatcher.HasShutdownStarted Then
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.BeginInvoke(New Action(Sub() MinetrackLicenseChanged(sender, e)))
                Return
            End If
            Dim information As LicenseInformation = LicenseSession.Service.Current
            If information.Verification <> LicenseVerification.Checking AndAlso _minetrackSession IsNot Nothing AndAlso PreviewLicensePolicy.Evaluate(information) <> PreviewLicenseDecision.Allowed Then
                StopMinetrack()
                ShowMinetrackCompanyDenied()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exposes the 3D view background colour as a packed ARGB integer.
    ''' </summary>
    Public ReadOnly Property ModelPreviewBackgroundArgb As Integer
        Get
            Return _view3DBackgroundArgb
        End Get
    End Property

    ''' <summary>
    ''' ToArray takes a snapshot of the owned parameter windows before each reapplies its theme.
    ''' </summary>
    Private Sub RefreshModelAppearance()
        For Each owned In OwnedWindows.OfType(Of ParameterWindow)().ToArray()
            owned.ApplyParameterTheme()
        Next
    End Sub

    ''' <summary>
    ''' With no active view nothing is toggled, but the view-type UI is still refreshed.
    ''' </summary>
    Private Sub FourViews_Click(sender As Object, e As RoutedEventArgs)
        GetActiveWinFormsView()?.ToggleFourViews()
        ActualizarUI_TipoVistaSeleccionado()
    End Sub

    Private Sub TwoViews_Click(sender As Object, e As RoutedEventArgs)
        GetActiveWinFormsView()?.ToggleTwoViews()
        ActualizarUI_TipoVistaSeleccionado()
    End Sub

    Private Sub StackedViews_Click(sender As Object, e As RoutedEventArgs)
        GetActiveWinFormsView()?.ToggleStackedViews()
        ActualizarUI_TipoVistaSeleccionado()
    End Sub

    ''' <summary>
    ''' The Minetrack and pan syncs run before the null check, so they still update when no view is
    ''' active.
    ''' </summary>
    Private Sub ActiveViewportChanged()
        SyncMinetrackToolbar()
        SyncPanToolbar()

        Dim v = GetActiveWinFormsView()
        If v Is Nothing Then Exit Sub

        Dim configured As Object = Nothing
        ' _configuredPaneForms acts as a set keyed by the pane form. Handlers for both the form
        ' and its View3D are attached once, on first activation, together with InicializarEdicion.
        If Not _configuredPaneForms.TryGetValue(v.Frm, configured) Then
            _configuredPaneForms.Add(v.Frm, New Object())
            AddHandler v.Frm.MeasurementStateChanged, AddressOf SyncMeasurementToolbar
            AddHandler v.View3D.MeasurementStateChanged, AddressOf SyncMeasurementToolbar
            AddHandler v.Frm.SectionToolStateChanged, AddressOf OnSectionToolStateChanged
            AddHandler v.View3D.SectionToolStateChanged, AddressOf OnSectionToolStateChanged
            AddHandler v.Frm.SectionMessage, Sub(message) SetStatus(message)
            AddHandler v.View3D.SectionMessage, Sub(message) SetStatus(message)
            InicializarEdicion(v)
        End If
        btnFourViews.ToolTip = DrawViewWinForms.MultiText("Title")
        btnFourViews.IsChecked = v.FourViewsEnabled
        btnTwoViews.ToolTip = DrawViewWinForms.MultiText("TwoViews")
        ' Shown unchecked whenever stacked views are on, so the two-view and stacked buttons are
        ' never both checked.
        btnTwoViews.IsChecked = v.TwoViewsEnabled AndAlso Not v.StackedViewsEnabled
        btnStackedViews.ToolTip = DrawViewWinForms.MultiText("StackedViews")
        btnStackedViews.IsChecked = v.StackedViewsEnabled

        ActualizarUI_TipoVistaSeleccionado()

        ' Drawing toggles are reset because drawing state does not carry over to another view.
        btnDraw.IsChecked = False
        btnDrawPoints.IsChecked = False
        ElementEditorChanged()
        SyncMeasurementToolbar()
        SyncSectionToolbar()
        SyncAutoOrbitToolbar()
    End Sub

    ''' <summary>
    ''' Builds a single-column grid of three note buttons sharing BlockNoteToolbar_Click as handler,
    ''' wrapped in a light-grey Border named "tbNotas".
    ''' </summary>
    Private Function CreateNotesToolbar() As Border
        Dim tb As New UniformGrid With {
            .Columns = 1,
            .Margin = New Thickness(1)
        }
        tb.Children.Add(Btn("notasave", TranslateMainWindow("NoteToolbarActions.Save"), "notasave", New RoutedEventHandler(AddressOf BlockNoteToolbar_Click), False))
        tb.Children.Add(Btn("notadelete", TranslateMainWindow("NoteToolbarActions.Delete"), "notaborra", New RoutedEventHandler(AddressOf BlockNoteToolbar_Click), False))
        tb.Children.Add(Btn("notacopy", TranslateMainWindow("NoteToolbarActions.Copy"), "notacopy", New RoutedEventHandler(AddressOf BlockNoteToolbar_Click), False))
        Dim br As New Border With {
            .Name = "tbNotas",
            .Child = tb,
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1)
        }
        Return br

    End Function

End Class
