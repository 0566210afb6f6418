' Wires several auxiliary features into the main window. A live machine symbol size menu stores
' its choice in settings. A WinForms OreControl dashboard pushes machine IDs and trips into the
' Minetrack display on each refresh. A single pan owner follows the active view, and
' single-instance pentahedral and point field filter dialogs are reused. A 3D PDF export builds
' its model in the background behind a modal progress window, and pit jobs lock input and close
' requests. Shared fields always point at the one live form, dialog or pan surface, and each
' handler first checks that the sender or dialog is still the current one before acting.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports QuavaRex.Labels
Imports MelviLor.Geometria
Imports GarmeRen
Imports RMFreeForms
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports DalleTo
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Integrations.Metasys
Imports System.Threading.Tasks
Imports OreControl
Imports OreControl.Models
Imports OreControl.Services

Partial Public Class MainWindow
    Inherits Window

#Region "OreControl"

    ' Live machine symbol size menu.
    Private Sub ConfigureLiveSymbolSizeMenu(ByVal menu As MenuItem)
        menu.Header = MinetrackText("SymbolSize")
        menu.Items.Clear()

        ' The stored size is clamped to 16..96 before it is compared, so a stored value that is
        ' not in the list (e.g. 30) leaves no item checked.
        Dim current = Clamp(My.Settings.LiveMachineSymbolSize, 16, 96)
        For Each size As Integer In New Integer() {20, 28, 40, 56, 72, 96}
            Dim item As New MenuItem()
            ' The percentage is relative to 40 px as 100 %, using integer division: 20 gives 50 %,
            ' 28 gives 70 %, 96 gives 240 %.
            item.Header = ((size * 100) \ 40).ToString() & " %"
            ' The Tag keeps the raw pixel size that LiveSymbolSizeClick writes back to settings.
            item.Tag = size
            item.IsCheckable = True
            item.IsChecked = (current = size)
            ' The old items were removed by Items.Clear above, so each rebuild attaches handlers
            ' only to the new items.
            AddHandler item.Click, AddressOf LiveSymbolSizeClick
            menu.Items.Add(item)
        Next
    End Sub

    Private Sub LiveSymbolSizeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item = CType(sender, MenuItem)
        ' The setting is saved at once so the size persists, then the display and toolbar are
        ' refreshed to use it.
        My.Settings.LiveMachineSymbolSize = CInt(item.Tag)
        My.Settings.Save()
        UpdateMinetrackDisplay()
        SyncMinetrackToolbar()
        ' Marking the click handled stops it routing further up the menu.
        e.Handled = True
    End Sub

    Private Sub ConfigureApiIdentity()
        ' When nothing is stored, Read yields Nothing; otherwise the stored Minetrack credentials
        ' are mapped to an AppUser.
        ApiIdentity.Read = Function()
            Dim c = MinetrackDefaults.TryRead()
            Return If(c Is Nothing, Nothing, New AppUser() With {.Email = c.Email, .Password = c.Password})
        End Function
        ApiIdentity.Save = Sub(user)
            MinetrackDefaults.Save(New MinetrackCredentials(user.Email, user.Password))
        End Sub
    End Sub

    Private Sub OpenOreControl(ByVal session As MinetrackSession)
        ' The machine set is emptied so no IDs from a previous session show until the first
        ' DataRefreshed arrives.
        _oreControlMachines.Clear()

        _oreControlForm = New DashboardForm With {
            .SelectedWorkId = session.Work.Id
        }

        AddHandler _oreControlForm.DataRefreshed, AddressOf OreControlDataRefreshed
        AddHandler _oreControlForm.FormClosed, AddressOf OreControlClosed

        ' Enables keyboard message interop so the WinForms dashboard receives keyboard input while
        ' running alongside WPF.
        System.Windows.Forms.Integration.WindowsFormsHost.EnableWindowsFormsInterop()
        _oreControlForm.Show(New ApiWindowOwner(Me))
    End Sub

    Private Sub OreControlDataRefreshed(ByVal sender As Object, ByVal e As EventArgs)
        ' Events from a form that has since been replaced are ignored, as are events that arrive
        ' when no session exists.
        If Not ReferenceEquals(sender, _oreControlForm) OrElse _minetrackSession Is Nothing Then Return

        Dim form = _oreControlForm
        ' Data for a work other than the one the session tracks is ignored.
        If Not form.WorkId = _minetrackSession.Work.Id Then Return
        Dim displayTrips = form.DisplayTrips

        ' The set holds every displayed trip's machine plus its paired machine, if any, and
        ' duplicates collapse: trips (5, paired 7) and (5, none) give {5, 7}.
        _oreControlMachines = New HashSet(Of Integer)(displayTrips.[Select](Function(t) t.machinery_id))
        For Each trip In displayTrips
            If trip.paired_up_machine_id.HasValue Then _oreControlMachines.Add(trip.paired_up_machine_id.Value)
        Next

        ' Trips come from the full Trips list, while the machine set above comes only from
        ' DisplayTrips.
        _oreControlTrips = form.Trips.
            Select(Function(t)
                       Dim start As DateTimeOffset
                       ' The TryParse result is ignored, so an unparseable date_start leaves start
                       ' at its default value; strings without an offset are read as UTC.
                       DateTimeOffset.TryParse(t.date_start, System.Globalization.CultureInfo.InvariantCulture,
                                               Globalization.DateTimeStyles.AssumeUniversal, start)
                       Return New MinetrackTrip(t.machinery_id, t.paired_up_machine_id, start, t.material, t.unload_point_name)
                   End Function).
            ToArray()

        UpdateMinetrackDisplay()
    End Sub

    ''' <summary>
    ''' Closing the dashboard from its own window stops Minetrack; a close from an older form is
    ''' ignored.
    ''' </summary>
    Private Sub OreControlClosed(ByVal sender As Object, ByVal e As Forms.FormClosedEventArgs)
        If Not ReferenceEquals(sender, _oreControlForm) Then Return
        StopMinetrack()
    End Sub

    Private Sub CloseOreControl()
        Dim form = _oreControlForm
        ' The field is cleared first, so any event that still arrives fails the ReferenceEquals
        ' checks in the handlers.
        _oreControlForm = Nothing

        If form IsNot Nothing Then
            ' Handlers are detached before Close, so a programmatic close does not run
            ' OreControlClosed and call StopMinetrack again.
            RemoveHandler form.DataRefreshed, AddressOf OreControlDataRefreshed
            RemoveHandler form.FormClosed, AddressOf OreControlClosed
            form.Close()
            form.Dispose()
        End If

        ' The state is reset even when no form was open.
        _oreControlMachines.Clear()
        _oreControlTrips = Array.Empty(Of MinetrackTrip)()
    End Sub

#End Region

#Region "Pan assistant"

    ' Ownership of the single global pan (invariant I5).

    Private Sub ReleasePanOwners()
        If _panOwner IsNot Nothing Then
            ' Unsubscribing before CancelPan means any state change that the cancel raises no
            ' longer reaches SyncPanToolbar.
            RemoveHandler _panOwner.PanStateChanged, AddressOf SyncPanToolbar
            _panOwner.CancelPan()
            _panOwner = Nothing
        End If
        If _panOwner3D IsNot Nothing Then
            RemoveHandler _panOwner3D.PanStateChanged, AddressOf SyncPanToolbar
            _panOwner3D.CancelPan()
            _panOwner3D = Nothing
        End If
    End Sub

    Private Sub btnPan_Checked(sender As Object, e As RoutedEventArgs)
        ' Setting btnPan.IsChecked inside SyncPanToolbar raises this event again; the flag stops
        ' that re-entry.
        If _syncingPan Then Return
        _syncingPan = True
        Try
            ' Checking Pan silently exits Draw, Draw points, Measure and Section.
            ' Pan acts on the view active at the moment (WinForms or 3D).
            ReleasePanOwners()
            ' Owners were released just above, so checking Pan again after the active view has
            ' changed moves ownership to the new view.
            Dim view = GetActiveWinFormsView()
            ' When the button is unchecked, or no view frame exists, the owners stay released and
            ' no pan is active.
            If btnPan.IsChecked AndAlso view?.Frm IsNot Nothing Then
                    btnDraw.IsChecked = False
                    btnDrawPoints.IsChecked = False
                    btnMeasure.IsChecked = False
                    btnSection.IsChecked = False
                    ' A view in 3D pans its View3D; otherwise its WinForms frame pans.
                    If view.EstaEnVista3D Then
                        _panOwner3D = view.View3D
                        _panOwner3D.BeginPan()
                        AddHandler _panOwner3D.PanStateChanged, AddressOf SyncPanToolbar
                    Else
                        _panOwner = view.Frm
                        _panOwner.BeginPan()
                        AddHandler _panOwner.PanStateChanged, AddressOf SyncPanToolbar
                    End If
                    MostrarMensajeTemporal(RMFreeCore.Localization.LocalizationService.T("Pan", "Hint"), 8)
            End If
        Finally
            _syncingPan = False
        End Try
        ' These syncs run after the flag is reset, so SyncPanToolbar is not skipped by its own
        ' guard.
        SyncPanToolbar()
        SyncMeasurementToolbar()
        SyncSectionToolbar()
        UpdateLeftToolbarsVisibilityFromProject()
        UpdateEncajesToolbarFromProject()
    End Sub

    Private Sub SyncPanToolbar()
        If _syncingPan OrElse btnPan Is Nothing Then Return
        _syncingPan = True
        Try
            ' Invariant I5: Pan only exists over the view active at the moment.
            Dim view = GetActiveWinFormsView()
            ' Pan is enabled only when an active view with a frame exists.
            Dim enable = view?.Frm IsNot Nothing
            Dim on3D = enable AndAlso view.EstaEnVista3D
            ' A stale owner is released: a 2D owner with no view, a 3D view or a different frame,
            ' or a 3D owner when the view is not in 3D or has a different View3D.
            If (_panOwner IsNot Nothing AndAlso (Not enable OrElse on3D OrElse _panOwner IsNot view.Frm)) _
               OrElse (_panOwner3D IsNot Nothing AndAlso (Not on3D OrElse _panOwner3D IsNot view.View3D)) Then
                ReleasePanOwners()
            End If
            btnPan.IsEnabled = enable
            ' The checked state mirrors the actual panning state of the active surface, so a pan
            ' that the surface ends unchecks the button through PanStateChanged.
            btnPan.IsChecked = enable AndAlso (If(on3D, view.View3D.IsPanning, view.Frm.IsPanning))
            btnPan.ToolTip = RMFreeCore.Localization.LocalizationService.T("Pan", "Title")
            ' The automation name copies the localized tooltip so accessibility tools announce the
            ' same text.
            System.Windows.Automation.AutomationProperties.SetName(btnPan, CStr(btnPan.ToolTip))
        Finally
            _syncingPan = False
        End Try
    End Sub

#End Region

#Region "Pentahedral dimensions"

    ' Pentahedral recorder. Only one is open at a time, tied to the active project.

    Private Sub CancelPentahedral()
        Dim dialog = _pentahedralDialog
        ' The field is cleared before DeactivateProject, so a Closed event raised meanwhile finds
        ' nothing to reset.
        _pentahedralDialog = Nothing
        If dialog IsNot Nothing Then dialog.DeactivateProject()
    End Sub

    ''' <summary>
    ''' Opens the recorder for a GUIDE entry, nonmodal. A second call retargets
    ''' the one open, and a call for another project closes it first.
    ''' </summary>
    Public Sub OpenPentahedral(ByVal source As EntityRef, Optional ByVal startStep As Integer = -1)
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        ' Without a live active project, the request is dropped.
        If proyecto Is Nothing OrElse proyecto.IsDisposed Then Return

        If _pentahedralDialog IsNot Nothing Then
            ' For the same project, the open dialog is retargeted and brought forward instead of
            ' opening a second one.
            If ReferenceEquals(_pentahedralDialog.Project, proyecto) Then
                _pentahedralDialog.SelectEntry(source, startStep)
                _pentahedralDialog.Activate()
                Return
            End If
            ' A dialog bound to another project is deactivated and forgotten before the new one is
            ' created.
            _pentahedralDialog.DeactivateProject()
            _pentahedralDialog = Nothing
        End If

        ' The callback captures the view that was active at open time, so converted entries are
        ' shown as a new group there.
        Dim onConvert As Action(Of TipoEntidad, Integer) =
            Sub(tipo, index) ShowNewGroup(view, tipo, index)
        Dim dialog = New PentahedralDialog(proyecto, source, onConvert, startStep) With {.Owner = Me}
        For Each key As String In {"AppBackgroundBrush", "AppForegroundBrush"}
            ' FindResource throws if a key is missing, unlike the TryFindResource loop used for
            ' the PDF progress window.
            dialog.Resources(key) = FindResource(key)
        Next
        _pentahedralDialog = dialog
        AddHandler dialog.Closed, Sub(s, args)
                                      ' The field is cleared only if it still refers to this
                                      ' dialog, so a late close of a replaced dialog does not drop
                                      ' the newer one.
                                      If ReferenceEquals(_pentahedralDialog, dialog) Then _pentahedralDialog = Nothing
                                  End Sub
        dialog.Show()
    End Sub
#End Region

#Region "3D PDF"

    ' 3D PDF export: the preview is captured from the active view and the
    ' model is built in the background.

    Private Sub AddPdf3DMenu(ByVal parent As MenuItem)
        ' When the module is not available, no menu item is added at all.
        If Not Pdf3DModule.Available(Nothing) Then Return
        Dim item As New MenuItem With {
            .Header = Pdf3DModule.T("Menu"),
            .Tag = "exportPdf3D"
        }
        RequireActiveProject(item)
        AddHandler item.Click, AddressOf ExportPdf3D_Click
        parent.Items.Add(item)
    End Sub

    Private Sub ExportPdf3D_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        e.Handled = True
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then
            MostrarMensajeTemporal(Pdf3DModule.T("NoProject"), 5)
            Return
        End If

        ' An empty or blank project name falls back to "RecMin", and invalid file name characters
        ' become '_': "Pit:A" gives "Pit_A.pdf".
        Dim defaultName = If(String.IsNullOrWhiteSpace(proyecto.Nombre), "RecMin", proyecto.Nombre)
        For Each invalid As Char In Path.GetInvalidFileNameChars()
            defaultName = defaultName.Replace(invalid, "_"c)
        Next

        Dim file As New SaveFileDialog With {
            .Title = Pdf3DModule.T("Menu"),
            .Filter = "PDF 3D (*.pdf)|*.pdf",
            .DefaultExt = ".pdf",
            .AddExtension = True,
            .FileName = defaultName & ".pdf"
        }
        ' Cancelling the save dialog ends the export.
        If file.ShowDialog(Me) <> True Then Return

        Dim preview As Byte()
        Try
            ' The preview is captured on the UI thread before the background build; an empty
            ' capture is treated like an exception and shows the same message.
            preview = view.CapturePdf3DPreview()
            If preview Is Nothing OrElse preview.Length = 0 _
               Then Throw New InvalidOperationException(Pdf3DModule.T("PreviewFailed"))
        Catch ex As Exception
            MessageBox.Show(Me, Pdf3DModule.T("PreviewFailed") & vbCrLf & ex.Message,
                            Pdf3DModule.T("Menu"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try

        ' Warnings are written by the background task and read only after the modal progress
        ' window has returned.
        Dim warnings As IEnumerable(Of String) = Enumerable.Empty(Of String)()
        ' Visibility is read here on the UI thread, because the worker thread cannot touch WPF
        ' objects.
        Dim view3DVisible As Boolean = view.View3D.Visibility = Visibility.Visible

        ' The progress window receives a factory taking a reporter and a cancellation token; ct is
        ' passed through to BuildPdf.
        Dim progress As New Pdf3DProgressWindow(
            Function(report, ct) Task.Run(
                Sub()
                    warnings = U3DBuilder.BuildPdf(proyecto, file.FileName, preview, view3DVisible,
                        Sub(p)
                            ' A progress reporter may not be supplied. The backend reports its steps already translated.
                            If report IsNot Nothing Then report.Report(p)
                        End Sub, ct)
                End Sub)) With {.Owner = Me}
        ' The dialog does not inherit the application resource brushes: this
        ' sets them before displaying it.
        For Each key As String In {"AppBackgroundBrush", "AppForegroundBrush"}
            Dim res = TryFindResource(key)
            If res IsNot Nothing Then progress.Resources(key) = res
        Next

        ' This call blocks until the progress window closes, after which Failure and Succeeded
        ' describe the outcome.
        progress.ShowDialog()

        If progress.Failure IsNot Nothing Then
            Dim ex = progress.Failure
            ' A reflection wrapper is unwrapped so the message shown is that of the inner
            ' exception.
            If TypeOf ex Is Reflection.TargetInvocationException AndAlso
               ex.InnerException IsNot Nothing Then ex = ex.InnerException
            MessageBox.Show(Me, ex.Message, Pdf3DModule.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf progress.Succeeded Then
            MostrarMensajeTemporal(Pdf3DModule.T("Saved") & " " & file.FileName, 7)
            ' Warnings are listed only after a successful export and only when there are any.
            If warnings.Any() Then
                Dim summary = Pdf3DModule.T("Saved") & vbCrLf & vbCrLf & String.Join(vbCrLf, warnings)
                MessageBox.Show(Me, summary, Pdf3DModule.T("Menu"),
                                MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub

#End Region

#Region "Pit optimization"

    ' Pit jobs and background calculations lock the project while they run.
    Private Sub InitializePitProtection()
        ' Preview events tunnel from the window down, so handling them here stops the input before
        ' any child control sees it.
        AddHandler Me.PreviewMouseDown, AddressOf ProtectPitMouse
        AddHandler Me.PreviewKeyDown, AddressOf ProtectPitKeyboard
        AddHandler BackgroundCalculation.Finished, AddressOf BackgroundCalculationFinished
        AddHandler Closed, Sub() DetachBackgroundCalculation()
    End Sub

    Private Sub BackgroundCalculationFinished(ByVal job As BackgroundCalculation)
        ' A job may end after the window is closed.
        If Not IsLoaded Then Return
        ' The notification names the project, the job window title and the translated outcome.
        MostrarMensajeTemporal(BackgroundCalculation.T("Notification", job.Project.Nombre, job.Window.Title,
                                                       BackgroundCalculation.T(job.Outcome)), 10)
    End Sub

    ' Invariant I3: while a job locks the active project, mouse clicks do not
    ' pass, except on tabs and on the actions independent of the pit.
    Private Sub ProtectPitMouse(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' When neither pit jobs nor background calculations lock the active project, input passes
        ' untouched.
        If Not PitJob.Locks(GetActiveProyecto()) AndAlso Not BackgroundCalculation.Locks(GetActiveProyecto()) Then Return
        ' The walk climbs from the clicked element, using the visual parent for visuals and the
        ' logical parent otherwise, such as for text elements inside a document.
        Dim current = TryCast(e.OriginalSource, DependencyObject)
        While current IsNot Nothing
            If TypeOf current Is TabItem OrElse IsPitIndependentAction(TryCast(current, FrameworkElement)) _
               Then Return
            current = If(TypeOf current Is Media.Visual OrElse TypeOf current Is Media3D.Visual3D,
                         Media.VisualTreeHelper.GetParent(current), LogicalTreeHelper.GetParent(current))
        End While
        ' No exempt ancestor was found, so the click is swallowed.
        e.Handled = True
    End Sub

    ' Invariant I3: keys are blocked the same way; Ctrl+Tab, Ctrl+PageUp and
    ' Ctrl+PageDown pass.
    Private Sub ProtectPitKeyboard(ByVal sender As Object, ByVal e As KeyEventArgs)
        If Not PitJob.Locks(GetActiveProyecto()) AndAlso Not BackgroundCalculation.Locks(GetActiveProyecto()) Then Return
        ' The modifiers must be exactly Control, so Ctrl+Shift+Tab is still blocked.
        If Keyboard.Modifiers = ModifierKeys.Control AndAlso
           (e.Key = Key.Tab OrElse e.Key = Key.PageUp OrElse e.Key = Key.PageDown) Then Return
        Dim current = TryCast(e.OriginalSource, DependencyObject)
        While current IsNot Nothing
            ' Unlike the mouse filter, tabs are not exempt here; only pit-independent actions let
            ' a key through.
            If IsPitIndependentAction(TryCast(current, FrameworkElement)) Then Return
            current = If(TypeOf current Is Media.Visual OrElse TypeOf current Is Media3D.Visual3D,
                         Media.VisualTreeHelper.GetParent(current), LogicalTreeHelper.GetParent(current))
        End While
        e.Handled = True
    End Sub

    ' Controls that stay usable while a pit job runs: the tracking panels and
    ' the file actions, recognized by their command or their tag.
    Private Shared Function IsPitIndependentAction(ByVal element As FrameworkElement) As Boolean
        If element Is Nothing Then Return False
        ' Tracking panels are recognized by their element name.
        If element.Name = "pitTracking" OrElse element.Name = "calculationTracking" Then Return True

        Dim menuItem = TryCast(element, MenuItem)
        If menuItem IsNot Nothing AndAlso (menuItem.Command Is ApplicationCommands.[New] OrElse
                                           menuItem.Command Is ApplicationCommands.Open) Then Return True

        ' A non-string Tag becomes Nothing and falls to Case Else.
        Select Case TryCast(element.Tag, String)
            Case "new_document", "open_document", "open_new", "open_add", "abrtot", "abrrmrx",
                 "abrson", "abrblk", "abrcapa", "abrt3", "abrsup", "abrlinf", "abrlin", "abrpts",
                 "abrtxt", "abrshape", "abrdxf", "abrima"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Applies and dismisses the pit jobs of a project before closing it; a job
    ''' that still locks the project prevents closing.
    ''' </summary>
    Private Function CanClosePitProject(ByVal project As ProyectoGeom) As Boolean
        ' Declining the background calculation prompt keeps the project open.
        If Not BackgroundCalculation.ConfirmClose(Me, project) Then Return False
        ' The job list is snapshotted, so the loop is unaffected if applying a job changes
        ' PitJob.Jobs.
        For Each job In PitJob.Jobs.Where(Function(current) current.Project Is project).ToArray()
            Try
                job.ApplyAndDismiss()
                If job.Window IsNot Nothing Then job.Window.Close()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, PitText.T("Title"))
                ' The first failure cancels the close, and later jobs are left untouched.
                Return False
            End Try
        Next
        ' After applying, any job that still locks the project blocks the close.
        If PitJob.Locks(project) Then
            MessageBox.Show(Me, PitText.T("CloseProject"), PitText.T("Title"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Return True
    End Function

    Private Function CanCloseWithPitJobs() As Boolean
        If Not BackgroundCalculation.ConfirmClose(Me, Nothing) Then Return False
        ' Saved jobs that are no longer running are applied and dismissed first.
        For Each job In PitJob.Jobs.Where(Function(j) j.Saved AndAlso Not j.Running).ToArray()
            Try
                ' A failure stops the loop and refuses the close, and the remaining saved jobs
                ' stay as they were.
                job.ApplyAndDismiss()
                If job.Window IsNot Nothing Then job.Window.Close()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, PitText.T("Title"))
                Return False
            End Try
        Next
        ' Only the first undismissed job that is running or holds an unsaved result is handled;
        ' finding one always refuses this close.
        Dim pending = PitJob.Jobs.FirstOrDefault(Function(j) Not j.Dismissed AndAlso (j.Running OrElse
                                                                                      (j.Result IsNot Nothing AndAlso Not j.Saved)))
        If pending Is Nothing Then Return True

        If pending.Running Then
            ' A running job locks the drawing; the user may cancel it.
            If MessageBox.Show(Me, PitText.T("CancelBeforeClose"), PitText.T("Title"),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' Cancelling still returns False, so the user has to ask to close again.
                pending.Cancel()
            End If
        Else
            ' An unsaved result is shown so that it can be saved first.
            pending.ShowResult()
            MessageBox.Show(Me, PitText.T("SaveBeforeClose"), PitText.T("Title"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        Return False
    End Function

#End Region

#Region "Point field filtering"

    ' Point field filter dialog; only one is open at a time.

    Public Sub StartPointFieldFilter(ByVal view As DrawViewWinForms, ByVal index As Integer)
        ' A second request only reactivates the open dialog, even for another view or index.
        If _pointFieldFilterDialog IsNot Nothing Then
            _pointFieldFilterDialog.Activate()
            Return
        End If

        Dim proyecto = view?.Proyecto
        If Not PointFieldFilterOperations.Available(proyecto, index) Then Return
        Dim dialog = New PointFieldFilterDialog(proyecto, index,
            Sub() ShowNewGroup(view, TipoEntidad.Punto, index)) With {.Owner = Me}
        _pointFieldFilterDialog = dialog
        AddHandler dialog.Closed, Sub(s, args)
                                      If ReferenceEquals(_pointFieldFilterDialog, dialog) Then _pointFieldFilterDialog = Nothing
                                  End Sub
        dialog.Show()
    End Sub

    Private Sub CancelPointFieldFilter()
        Dim dialog = _pointFieldFilterDialog
        ' The field is cleared before Close, so the Closed handler's ReferenceEquals check fails
        ' and leaves it untouched.
        _pointFieldFilterDialog = Nothing
        If dialog IsNot Nothing Then dialog.Close()
    End Sub

#End Region

End Class
