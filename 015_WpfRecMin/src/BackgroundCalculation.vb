' Keeps a shared registry of calculation controllers, one per parameter window. Each controller
' tracks a job's running flag, start time and outcome string, and reads the window's status text
' and progress bar for display. A window registers through Attach, calls Begin before its work and
' Complete when the work ends. Closing the window invokes its cancel action and drops the
' controller from the registry. Shared methods query the registry by project to list, find,
' cancel, hide or close jobs, and the shared Changed event fires on state changes so listeners can
' refresh.
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports RMFreeCore.Localization

''' <summary>
''' Owns one parameter window and a background progress button. The window is
''' visual only; the job survives while the window is hidden, and its cancel
''' action runs when the window is closed.
''' </summary>
Public NotInheritable Class BackgroundCalculation
    ''' <summary>
    ''' Shared by every instance. Entries are added in the constructor and removed only when the
    ''' owning window raises Closed, so the job of a hidden window stays listed.
    ''' </summary>
    Private Shared ReadOnly Controllers As New List(Of BackgroundCalculation)

    Private ReadOnly _Project As ProyectoGeom
    Private ReadOnly _Window As ParameterWindow
    Private ReadOnly _Kind As String
    Private _running As Boolean
    Private _started As DateTime?
    ''' <summary>
    ''' Holds one of the plain, unlocalized strings "Ready", "Running", "Canceling", "Canceled",
    ''' "Completed" or "Failed".
    ''' </summary>
    Private _outcome As String = "Ready"
    Private ReadOnly _status As TextBlock
    Private ReadOnly _progress As ProgressBar
    Private ReadOnly _cancel As Action
    Private ReadOnly _background As Button

    Private Sub New(owner As ParameterWindow, project As ProyectoGeom, kind As String,
                    buttons As Panel, status As TextBlock, progress As ProgressBar,
                    cancel As Action)
        _Window = owner
        _Project = project
        _Kind = kind
        _status = status
        _progress = progress
        _cancel = cancel

        ' Starts disabled and is enabled only between Begin and Complete. A click hides the window
        ' only while the job runs, so the job continues off screen.
        _background = New Button With {
            .Name = "CalculationBackgroundButton",
            .Content = T("Background"),
            .IsEnabled = False,
            .Margin = New Thickness(4),
            .Padding = New Thickness(10, 6, 10, 6),
            .ToolTip = T("Hint")}
        AddHandler _background.Click, Sub()
                                          If Running Then Window.Hide()
                                      End Sub
        buttons.Children.Add(_background)

        Controllers.Add(Me)
        ' On close the cancel action is invoked whether or not a job is running, then the
        ' controller leaves the registry and Changed fires.
        AddHandler owner.Closed, Sub()
                                     cancel.Invoke()
                                     Controllers.Remove(Me)
                                     RaiseEvent Changed()
                                 End Sub
    End Sub

    Public Shared Function Attach(owner As ParameterWindow, project As ProyectoGeom,
                                  kind As String, buttons As Panel, status As TextBlock,
                                  progress As ProgressBar, cancel As Action) As BackgroundCalculation
        Return New BackgroundCalculation(owner, project, kind, buttons, status, progress, cancel)
    End Function

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BackgroundCalculation", key, args)
    End Function

    Public Shared Event Changed()
    Public Shared Event Finished(job As BackgroundCalculation)

    Public ReadOnly Property Project As ProyectoGeom
        Get
            Return _Project
        End Get
    End Property

    Public ReadOnly Property Window As ParameterWindow
        Get
            Return _Window
        End Get
    End Property

    Public ReadOnly Property Kind As String
        Get
            Return _Kind
        End Get
    End Property

    Public ReadOnly Property Running As Boolean
        Get
            Return _running
        End Get
    End Property

    Public ReadOnly Property Started As DateTime?
        Get
            Return _started
        End Get
    End Property

    Public ReadOnly Property Outcome As String
        Get
            Return _outcome
        End Get
    End Property

    ''' <summary>
    ''' Lists only jobs that have a start time, which Begin sets and Dismiss clears, so a finished
    ''' but undismissed job stays listed with its outcome. A null project lists jobs of all
    ''' projects.
    ''' </summary>
    Public Shared Function Jobs(Optional project As ProyectoGeom = Nothing) As BackgroundCalculation()
        Return Controllers.
            Where(Function(j) j.Started.HasValue AndAlso
                  (project Is Nothing OrElse Object.ReferenceEquals(j.Project, project))).ToArray
    End Function

    ''' <summary>
    ''' Returns the most recently attached controller for that project and kind, running or not, or
    ''' Nothing when there is none.
    ''' </summary>
    Public Shared Function Find(project As ProyectoGeom, kind As String) As BackgroundCalculation
        Return Controllers.LastOrDefault(
            Function(j) Object.ReferenceEquals(j.Project, project) AndAlso j.Kind = kind)
    End Function

    ''' <summary>Whether the project has a running calculation.</summary>
    Public Shared Function Locks(project As ProyectoGeom) As Boolean
        Return project IsNot Nothing AndAlso
            Controllers.Any(Function(j) Object.ReferenceEquals(j.Project, project) AndAlso j.Running)
    End Function

    ''' <summary>Shared start/lock rule for calculation windows.</summary>
    Public Shared Function CanStart(project As ProyectoGeom) As Boolean
        ' Blocks a null or disposed project, or one with a running job here or a lock from PitJob.
        ' At most one calculation per project runs at a time across both registries.
        Return project IsNot Nothing AndAlso
            Not project.IsDisposed AndAlso
            Not Locks(project) AndAlso
            Not PitJob.Locks(project)
    End Function

    ''' <summary>Marks the calculation as started and hides only the entry window.</summary>
    Public Function Begin() As Boolean
        Window.Dispatcher.VerifyAccess()
        ' On refusal only the status text changes and the flags stay as they were.
        If Not CanStart(Project) Then
            _status.Text = T("OtherRunning")
            Return False
        End If
        _running = True
        _started = DateTime.Now
        _outcome = "Running"
        _background.IsEnabled = True
        RaiseEvent Changed()
        If Window.IsVisible Then Window.Hide()
        Return True
    End Function

    ''' <summary>Stores the outcome of the finished calculation.</summary>
    Public Sub Complete(success As Boolean, canceled As Boolean)
        Window.Dispatcher.VerifyAccess()
        ' This guard makes repeated or late calls do nothing, so only the first Complete after
        ' Begin records an outcome. With canceled True and success True, the outcome is
        ' "Canceled", because cancellation is checked first.
        If Not Running Then Return
        _running = False
        _outcome = If(canceled, "Canceled", If(success, "Completed", "Failed"))
        _background.IsEnabled = False
        RaiseEvent Changed()
        RaiseEvent Finished(Me)
    End Sub

    ''' <summary>Last visible status text, including partial optimization results.</summary>
    Public ReadOnly Property Detail As String
        Get
            Return _status.Text
        End Get
    End Property

    ''' <summary>Current progress percentage from 0 to 100.</summary>
    Public ReadOnly Property Percent As Double
        Get
            Return _progress.Value
        End Get
    End Property

    ''' <summary>Whether the visible progress bar has no exact total yet.</summary>
    Public ReadOnly Property Indeterminate As Boolean
        Get
            Return _progress.IsIndeterminate
        End Get
    End Property

    ''' <summary>Brings a live calculation window back on screen.</summary>
    Public Sub ShowWindow()
        ' Does nothing for a disposed project, so a window cannot be reshown for a closed project.
        If Project.IsDisposed Then Return
        Window.Show()
        Window.Activate()
    End Sub

    ''' <summary>Hides a calculation window, keeping its current values.</summary>
    Public Sub LeaveProject()
        If Window.IsVisible Then Window.Hide()
    End Sub

    ''' <summary>Requests task cancellation while leaving the window shut.</summary>
    Public Sub Cancel()
        ' Only requests cancellation. The running flag stays True and the outcome reads
        ' "Canceling" until Complete reports the final result.
        If Not Running Then Return
        _cancel.Invoke()
        _outcome = "Canceling"
        RaiseEvent Changed()
    End Sub

    ''' <summary>Dismisses the saved summary without reopening the entry form.</summary>
    Public Sub Dismiss()
        ' Clearing the start time drops the job from Jobs. The window is closed only when hidden,
        ' which runs its Closed handler and removes the controller; a visible window stays open
        ' and registered.
        If Running Then Return
        _started = Nothing
        RaiseEvent Changed()
        If Not Window.IsVisible Then Window.Close()
    End Sub

    ''' <summary>Cancels every running calculation for the given or all projects.</summary>
    Public Shared Sub CancelProject(Optional project As ProyectoGeom = Nothing)
        For Each job In Jobs(project).Where(Function(j) j.Running)
            job.Cancel()
        Next
    End Sub

    ''' <summary>Hides the project's calculation windows, preserving their values.</summary>
    Public Shared Sub LeaveProjectWindows(project As ProyectoGeom)
        For Each job In Controllers.Where(
            Function(j) Object.ReferenceEquals(j.Project, project)).ToArray
            job.LeaveProject()
        Next
    End Sub

    ''' <summary>Asks before closing running calculations; true when close may proceed.</summary>
    Public Shared Function ConfirmClose(owner As System.Windows.Window,
                                        Optional project As ProyectoGeom = Nothing) As Boolean
        ' Returns False whenever any job is running, even after the user agrees to cancel.
        ' Cancellation only requests a stop, so the caller must ask again after the jobs complete.
        Dim runningJobs() = Jobs(project).Where(Function(j) j.Running).ToArray
        If runningJobs.Length > 0 Then
            If MessageBox.Show(owner, T("CancelBeforeClose"), T("Title"),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                CancelProject(project)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>Closes calculation windows that are not running.</summary>
    Public Shared Sub CloseProjectWindows(Optional project As ProyectoGeom = Nothing)
        ' ToArray takes a snapshot because closing a window runs its Closed handler, which removes
        ' the controller from the same list being iterated.
        For Each job In Controllers.Where(
            Function(j) Not j.Running AndAlso (project Is Nothing OrElse Object.ReferenceEquals(j.Project, project))).ToArray
            job.Window.Close()
        Next
    End Sub

End Class
