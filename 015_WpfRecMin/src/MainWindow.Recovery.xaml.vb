' Automatic crash-recovery snapshots of open projects, restoring saved snapshots, and the
' ore-control toolbar toggle are handled here. A periodic tick sends a heartbeat to the recovery
' store and drops state for disposed projects. When the workspace is idle, the tick picks the
' first open project tab whose backup is due and awaits BackupProjectAsync for it. Per-project
' RecoveryProjectState entries in _recoveryProjects carry the last saved revision, the last backup
' time and the earliest retry time, and _recoveryBusy keeps two snapshots from overlapping.
' ShowRecoveryVersions lists the stored versions and either deletes the selected ones or verifies
' each and imports it into a new project.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Common
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' _syncingMinetrack makes programmatic toolbar updates a no-op here. Unchecking stops the
    ''' session only if it was started with ore control. With no live project, the toolbar is
    ''' resynced, which presumably unchecks the button again.
    ''' </summary>
    Private Async Sub OreControlButtonChanged(sender As Object, e As RoutedEventArgs)
        If _syncingMinetrack Then Return
        If Not btnOreControl.IsChecked Then
            If _minetrackSession?.OreControl Then StopMinetrack()
            Return
        End If
        Dim project = GetActiveWinFormsView()?.Proyecto
        If project Is Nothing OrElse project.IsDisposed Then
            SyncMinetrackToolbar()
            Return
        End If
        Await StartMinetrackAsync(project, True)
    End Sub

    ''' <summary>
    ''' Each tick backs up at most one project, because the loop exits after the first backup it
    ''' awaits.
    ''' </summary>
    Private Async Sub RecoveryTick(sender As Object, e As EventArgs)
        Dim recovery = Common.RecoveryStore.Current
        If recovery Is Nothing OrElse _recoveryStopping Then Return
        recovery.Heartbeat()
        ' A status message stays visible until _recoveryMessageUntil. Status text is cleared after
        ' that only when no backup is running.
        If Not _recoveryBusy AndAlso DateTime.UtcNow >= _recoveryMessageUntil Then recoveryStatusText.Text = ""

        ' ToArray snapshots the keys so that ForgetRecoveryProject can change the dictionary
        ' during the loop.
        For Each project In _recoveryProjects.Keys.Where(Function(p) p.IsDisposed).ToArray()
            ForgetRecoveryProject(project)
        Next

        ' The whole tick is skipped while a snapshot, an import progress display, a document save
        ' or active memory-session work is in progress.
        If _recoveryBusy OrElse Not _recoveryOptions.Enabled OrElse Not IsEnabled OrElse _showImporterProgress OrElse _savingDocuments.Count > 0 OrElse If(_memorySession?.ActiveCount, 0) > 0 Then Return

        For Each view In tabProyectos.Items.OfType(Of TabItem)().Select(Function(t) TryCast(t.Content, DrawViewWinForms)).Where(Function(v) v IsNot Nothing)
            Dim proyecto = view.Proyecto
            If proyecto Is Nothing OrElse proyecto.IsDisposed Then Continue For
            Dim state As RecoveryProjectState = Nothing
            ' A project seen for the first time gets fresh state, so its first backup is gated
            ' only by the checks below.
            If Not _recoveryProjects.TryGetValue(proyecto, state) Then
                state = New RecoveryProjectState()
                _recoveryProjects.Add(proyecto, state)
            End If
            Dim now = DateTime.UtcNow
            ' A project is skipped unless every gate passes. For example, with IntervalMinutes =
            ' 5, a backup at 10:00 blocks another until 10:05. A transient edit at 10:06:58 with
            ' TransientDelaySeconds = 5 blocks it until 10:07:03. An unchanged DocumentRevision
            ' never triggers a second copy.
            If now < state.NextAttemptUtc OrElse Not proyecto.HasUnsavedChanges OrElse proyecto.DocumentRevision = state.Revision OrElse proyecto.CommandManager.RecoveryBusy OrElse PitJob.Locks(proyecto) OrElse BackgroundCalculation.Locks(proyecto) OrElse now - state.LastBackupUtc < TimeSpan.FromMinutes(_recoveryOptions.IntervalMinutes) OrElse now - proyecto.CommandManager.LastTransientEditUtc < TimeSpan.FromSeconds(_recoveryOptions.TransientDelaySeconds) Then Continue For
            ' When the mesh would not fit in available physical memory, the project is retried in
            ' one minute and a notice shows for eight seconds.
            If Not Common.RecoveryOptions.HasMemoryForMesh(_memorySession?.Current.SystemAvailablePhysicalBytes, proyecto.Triangulos.Vertices.Count, proyecto.Triangulos.Triangles.Count) Then
                state.NextAttemptUtc = now.AddMinutes(1)
                recoveryStatusText.Text = RecoveryText("MemoryDeferred")
                _recoveryMessageUntil = now.AddSeconds(8)
                recovery.Log("Recovery deferred: insufficient physical memory headroom", Nothing)
                Continue For
            End If
            Await BackupProjectAsync(proyecto, state)
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' The revision and recovery epoch are captured first. A candidate file is then written off the
    ''' UI thread, and it is committed only if the document still matches those captured values.
    ''' </summary>
    Private Async Function BackupProjectAsync(project As ProyectoGeom, state As RecoveryProjectState) As Task
        _recoveryBusy = True
        _recoveryCancel = New CancellationTokenSource()
        Dim cancel = _recoveryCancel
        Dim recovery = Common.RecoveryStore.Current
        Dim candidate As String = Nothing
        Dim revision = project.DocumentRevision
        Dim recoveryEpoch = project.CommandManager.RecoveryEpoch
        ' The handler cancels the token as soon as the document moves past the captured revision,
        ' which aborts the write early.
        Dim documentChanged As ProyectoGeom.DocumentStateChangedEventHandler =
            Sub()
                If project.DocumentRevision <> revision Then cancel.Cancel()
            End Sub
        AddHandler project.DocumentStateChanged, documentChanged
        Try
            For Each grupo In project.Sondeos.Groups
                ProyectoGeom.RememberSondeoTableSource(grupo)
            Next
            recoveryStatusText.Text = RecoveryText("Saving", DocumentDisplayName(project))
            recovery.Operation("Automatic recovery snapshot")
            recovery.Log("Recovery started: project=" & state.Id & "; revision=" & CStr(revision), Nothing)
            Dim timer = Stopwatch.StartNew()
            candidate = recovery.CandidatePath(state.Id)
            ' The write runs on the thread pool with the same token, so a cancellation can stop
            ' both the task start and the writer.
            Dim saved = Await Task.Run(Function() RecMinImporter.WriteRecoveryCandidate(project, candidate, cancel.Token), cancel.Token)
            ' Conditions are checked again after the await because edits, shutdown or option
            ' changes may have happened meanwhile. Throwing here sends the run to the deferred
            ' branch.
            If cancel.IsCancellationRequested OrElse _recoveryStopping OrElse project.IsDisposed OrElse _showImporterProgress OrElse Not _recoveryOptions.Enabled OrElse project.DocumentRevision <> revision OrElse project.CommandManager.RecoveryEpoch <> recoveryEpoch OrElse project.CommandManager.RecoveryBusy OrElse DateTime.UtcNow - project.CommandManager.LastTransientEditUtc < TimeSpan.FromSeconds(_recoveryOptions.TransientDelaySeconds) Then Throw New OperationCanceledException()
            Dim name = DocumentDisplayName(project), path = project.DocumentPath, keep = _recoveryOptions.Versions
            Await Task.Run(Function() recovery.Commit(candidate, name, path, state.Id, revision, keep, saved))
            ' The revision and time are recorded only after a successful commit, so a failed or
            ' cancelled run leaves the project due for backup.
            state.Revision = revision
            state.LastBackupUtc = DateTime.UtcNow
            recoveryStatusText.Text = RecoveryText("Saved")
            recovery.Log("Recovery finished: seconds=" & timer.Elapsed.TotalSeconds.ToString("F2", Globalization.CultureInfo.InvariantCulture), Nothing)
        Catch ex As OperationCanceledException
            ' A source change or closed workspace defers the retry by 30 seconds instead of
            ' waiting a full interval.
            state.NextAttemptUtc = DateTime.UtcNow.AddSeconds(30)
            recoveryStatusText.Text = RecoveryText("Deferred")
            recovery.Log("Recovery deferred: source changed or workspace closed", Nothing)
        Catch ex As Exception
            ' Setting LastBackupUtc on failure makes the next attempt wait a full interval rather
            ' than retry on every tick.
            state.LastBackupUtc = DateTime.UtcNow
            recoveryStatusText.Text = RecoveryText("Failed")
            recovery.Log("Recovery failed; previous versions retained", ex)
        Finally
            ' Cleanup always runs: the handler is detached, any leftover candidate file is
            ' deleted, and the busy flag is cleared.
            RemoveHandler project.DocumentStateChanged, documentChanged
            Try
                If candidate IsNot Nothing AndAlso File.Exists(candidate) Then File.Delete(candidate)
            Catch ex As Exception
                recovery.Log("Recovery temporary cleanup failed", ex)
            End Try
            cancel.Dispose()
            _recoveryCancel = Nothing
            _recoveryBusy = False
            _recoveryMessageUntil = DateTime.UtcNow.AddSeconds(8)
            ' The operation label returns to Workspace only when no memory-session work is active.
            If If(_memorySession?.ActiveCount, 0) = 0 Then recovery.Operation("Workspace")
        End Try
    End Function

    ''' <summary>
    ''' _recoveryDialogOpen prevents reentry. With automatic set, the dialog appears only after a
    ''' previous unexpected exit.
    ''' </summary>
    Private Async Sub ShowRecoveryVersions(Optional automatic As Boolean = False)
        Dim recovery = Common.RecoveryStore.Current
        If recovery Is Nothing OrElse _recoveryDialogOpen OrElse _recoveryStopping Then Return
        _recoveryDialogOpen = True
        Try
            Dim versions = Await Task.Run(Function() recovery.PreviousVersions())
            If _recoveryStopping OrElse (automatic AndAlso Not recovery.HasPreviousUnexpectedExit) Then Return
            Dim dialog As New RecoveryVersionsDialog(versions, recovery.HasPreviousUnexpectedExit, _darkMode) With {.Owner = Me}
            dialog.ShowDialog()
            ' The previous exit is acknowledged whatever the user chose in the dialog.
            recovery.AcknowledgePrevious()
            If dialog.Discard Then
                For Each version In dialog.SelectedVersions
                    recovery.DeleteVersion(version)
                Next
            ElseIf dialog.Recover Then
                For Each version In dialog.SelectedVersions
                    ' Each version is verified before import. A damaged copy logs an entry, shows
                    ' a warning and is skipped, and the remaining versions still proceed.
                    Dim ok = Await Task.Run(Function() recovery.VerifyVersion(version))
                    If Not ok Then
                        recovery.Log("Recovery copy failed integrity verification: project=" & version.ProjectId, Nothing)
                        MessageBox.Show(Me, RecoveryText("Damaged"), RecoveryText("Title"), MessageBoxButton.OK, MessageBoxImage.Warning)
                        Continue For
                    End If
                    ' Each recovered version opens in its own new empty project. The display name
                    ' is set again after the import, and a modification notice is raised.
                    Dim project = CrearProyectoNuevoVacio(RecoveryText("Recovered", version.Name))
                    Try
                        Dim imported = Await ImportarEnProyectoAsync(project, version.SnapshotPath, "RMRX", Nothing, Nothing, False, True)
                        If Not imported Then
                            recovery.Log("Recovery import failed: project=" & version.ProjectId, Nothing)
                            Continue For
                        End If
                        project.Proyecto.Nombre = RecoveryText("Recovered", version.Name)
                        project.Proyecto.NotifyProyectoModificado()
                    Catch ex As Exception
                        recovery.Log("Recovery open failed", ex)
                        MessageBox.Show(Me, RecoveryText("Error", ex.Message), RecoveryText("Title"))
                    End Try
                Next
            End If
        Catch ex As Exception
            recovery.Log("Recovery catalogue failed", ex)
            ' Catalogue errors are logged always but shown to the user only when the dialog was
            ' opened manually.
            If Not automatic Then MessageBox.Show(Me, RecoveryText("Error", ex.Message), RecoveryText("Title"))
        Finally
            _recoveryDialogOpen = False
        End Try
    End Sub

End Class
