' Runs the window's live Minetrack connection for a project: it checks the license, gets an API
' login if needed, opens a session, picks a work and map projection, loads the catalog, starts a
' one-second display timer and then listens until cancelled or failed. The fields
' _minetrackSession, _minetrackMapOptions and _minetrackTimer are shared by these methods and by
' StopMinetrack and UpdateMinetrackDisplay. Each project's chosen work and EPSG code are
' remembered, so the map dialog is skipped on later starts. A 401 error offers a new login and
' restarts the session, and the login button does the same on demand.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Licensing
Imports MelviLor

Partial Public Class MainWindow

    Private Async Function StartMinetrackAsync(
        ByVal project As ProyectoGeom,
        ByVal oreControlMode As Boolean
    ) As Task
        If Not Await EnsureMinetrackLicenseAccessAsync() Then
            Exit Function
        End If

        StopMinetrack()
        ConfigureApiIdentity()
        If OreControl.Services.ApiIdentity.Current Is Nothing Then
            Using login As New OreControl.FrmApiLogin
                If login.ShowDialog(New ApiWindowOwner(Me)) <> Forms.DialogResult.OK Then
                    SyncMinetrackToolbar()
                    Exit Function
                End If
            End Using
        End If
        ' The license is checked again after the login dialog, so access is judged on the license
        ' state as it is once that dialog has closed.
        If Not Await EnsureMinetrackLicenseAccessAsync() Then
            Exit Function
        End If

        ' FocusWhenAvailable is true only for projects without 3D geometry.
        Dim session As New MinetrackSession With {
            .Project = project,
            .OreControl = oreControlMode,
            .FocusWhenAvailable = Not project.TieneGeometria3D()
        }
        ' Later ReferenceEquals checks compare against this field, so a session that has since
        ' been replaced neither reports its errors nor stops its successor.
        _minetrackSession = session
        SyncMinetrackToolbar()
        SetMinetrackStatus(session, MinetrackText("Connecting"))

        Dim retryAuthentication = False
        Try
            session.Client = New MinetrackClient(MinetrackDefaults.Read(), Nothing, Nothing, Nothing) With {
                .CredentialProvider = AddressOf MinetrackDefaults.Read
            }
            Dim cancellationToken = session.Cancellation.Token
            Dim works = Await session.Client.ConnectAsync(cancellationToken)
            ' The marker message is matched in the catch block to show the "no works" text.
            If works.Count = 0 Then
                Throw New InvalidOperationException("MinetrackNoWorks")
            End If

            Dim defaultMapOptions As MinetrackMapOptions = Nothing
            _minetrackMapOptions.TryGetValue(project, defaultMapOptions)
            ' Uses the saved work for this project if it is still listed, else the first work;
            ' e.g. saved WorkId 7 missing from the list gives works(0).
            session.Work = If(works.FirstOrDefault(Function(candidate) defaultMapOptions IsNot Nothing AndAlso candidate.Id = defaultMapOptions.WorkId),
                              works(0))
            Await session.Client.RefreshPositionsAsync(session.Work.Id, cancellationToken)
            cancellationToken.ThrowIfCancellationRequested()

            'localizo la proyección del mapa 
            Dim epsg = If(defaultMapOptions Is Nothing, MinetrackMapProjection.SuggestedEpsg(project, session.Client.Fleet.Current(DateTimeOffset.UtcNow)), defaultMapOptions.Epsg)
            ' The dialog appears on first use or when the saved work was not found, because then
            ' session.Work.Id differs from the saved WorkId.
            If defaultMapOptions Is Nothing OrElse defaultMapOptions.WorkId <> session.Work.Id Then
                Dim mapDialog As New MinetrackMapDialog(works, session.Work.Id, epsg) With {
                    .Owner = Me
                }
                ' Exit still runs the Finally block, which stops and disposes the session.
                If Not mapDialog.ShowDialog() Then
                    Exit Function
                End If

                ' Positions are cleared and reloaded only when the user picked a different work.
                If session.Work.Id <> mapDialog.SelectedWork.Id Then
                    session.Work = mapDialog.SelectedWork
                    session.Client.Fleet.Clear()
                    Await session.Client.RefreshPositionsAsync(session.Work.Id, cancellationToken)
                End If
                epsg = mapDialog.Epsg
            End If

            cancellationToken.ThrowIfCancellationRequested()
            session.Projection = New MinetrackMapProjection(epsg)

            session.Catalog = Await session.Client.LoadCatalogAsync(session.Work.Id, cancellationToken)
            cancellationToken.ThrowIfCancellationRequested()
            ' Add throws if the key already exists, so the old entry is removed first; options are
            ' saved only after the catalog loaded.
            _minetrackMapOptions.Remove(project)
            _minetrackMapOptions.Add(project,
                                     New MinetrackMapOptions() With {
                                        .WorkId = session.Work.Id,
                                        .Epsg = epsg})

            ' The timer is built once and reused by later sessions, so Tick gets a single handler.
            If _minetrackTimer Is Nothing Then
                _minetrackTimer = New DispatcherTimer With {
                    .Interval = TimeSpan.FromSeconds(1)
                }
                AddHandler _minetrackTimer.Tick, AddressOf UpdateMinetrackDisplay
            End If

            Try
                ' An HTTP failure here is ignored and the session goes on without production data.
                Await session.Client.RefreshProductionAsync(session.Work.Id, cancellationToken)
            Catch ex As HttpRequestException
            End Try
            cancellationToken.ThrowIfCancellationRequested()

            If oreControlMode Then
                OpenOreControl(session)
            End If
            _minetrackTimer.Start()
            UpdateMinetrackDisplay()
            SetMinetrackStatus(session, MinetrackText("LiveStatus",
                                   project.LiveMachines.Count,
                                   session.Work.Name,
                                   MinetrackMapReference(epsg)))

            ' The method waits here while listening; a cancellation from this session's own token
            ' is swallowed by the filtered catch below.
            Await session.Client.ListenAsync(session.Work.Id, cancellationToken)
        Catch ex As OperationCanceledException When session.Cancellation.IsCancellationRequested
        Catch ex As Exception
            If ReferenceEquals(_minetrackSession, session) Then
                ' Order matters: credential errors win, then no works, then HTTP with a status
                ' code (e.g. 503 gives HttpError 503), then other HTTP errors, then a generic
                ' connection message.
                Dim message =
                    If(TypeOf ex Is System.Security.Cryptography.CryptographicException OrElse ex.Message = "MinetrackCredentials", MinetrackText("CredentialsUnavailable"),
                       If(ex.Message = "MinetrackNoWorks", MinetrackText("NoWorks"),
                          If(TypeOf ex Is HttpRequestException AndAlso HttpStatusCodeOf(ex).HasValue,
                             MinetrackText("HttpError", HttpStatusCodeOf(ex).Value),
                             If(TypeOf ex Is HttpRequestException, MinetrackText("NetworkError"), MinetrackText("ConnectionError")))))
                SetStatus(message)
                ' A 401 shows the login dialog instead of a message box; confirming it sets up a
                ' restart.
                If TypeOf ex Is HttpRequestException AndAlso HttpStatusCodeOf(ex) = CInt(HttpStatusCode.Unauthorized) Then
                    Using login As New OreControl.FrmApiLogin
                        retryAuthentication = login.ShowDialog(New ApiWindowOwner(Me)) = Forms.DialogResult.OK
                    End Using
                Else
                    MessageBox.Show(Me, message, MinetrackText("Title"),
                                    MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End If
        Finally
            If ReferenceEquals(_minetrackSession, session) Then
                StopMinetrack()
            End If
            session.Dispose()
        End Try

        ' The retry runs after Finally has disposed the old session, and only if the project is
        ' still open and still the active view's project.
        If retryAuthentication AndAlso Not project.IsDisposed AndAlso
           ReferenceEquals(GetActiveWinFormsView()?.Proyecto, project) Then
            Await StartMinetrackAsync(project, oreControlMode)
        End If
    End Function

    Private Async Function EnsureMinetrackLicenseAccessAsync() As Task(Of Boolean)
        Dim license = LicenseSession.Service.Current
        ' Only a confirmed license is checked again online; any other state is judged as it
        ' stands.
        If license.Verification = LicenseVerification.Confirmed Then
            license = Await LicenseSession.CheckAsync()
        End If

        If PreviewLicensePolicy.Evaluate(license) = PreviewLicenseDecision.Allowed Then
            Return True
        End If

        StopMinetrack()
        ShowMinetrackCompanyDenied()
        Return False
    End Function

    Private Async Sub ApiLoginClick(sender As Object, e As RoutedEventArgs)
        If Not Await EnsureMinetrackLicenseAccessAsync() Then
            Exit Sub
        End If

        ' The current session's mode is kept; with no session, the ore control mode is used.
        Dim oreControlMode = _minetrackSession Is Nothing OrElse _minetrackSession.OreControl
        ' The project is read before StopMinetrack runs, so it can be restarted after login.
        Dim currentProject = Me.GetActiveWinFormsView()?.Proyecto
        StopMinetrack()
        ConfigureApiIdentity()
        Using login As New OreControl.FrmApiLogin
            If login.ShowDialog(New ApiWindowOwner(Me)) <> Forms.DialogResult.OK Then
                Exit Sub
            End If
        End Using

        ' Without an active, undisposed project, the login is only stored and no session starts.
        If currentProject IsNot Nothing AndAlso Not currentProject.IsDisposed Then
            Await StartMinetrackAsync(currentProject, oreControlMode)
        End If
    End Sub

End Class
