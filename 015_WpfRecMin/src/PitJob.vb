' Runs one pit optimization for a block group in the background and tracks its state for the UI.
' RunAsync reads a snapshot of the block data on the thread pool, runs PitEngine with progress
' reporting, writes a history record, then calls SaveCoreAsync to write the result. SaveCoreAsync
' re-reads the source, requires its fingerprint to match the snapshot, builds a legend and writes
' the result values into a database field. The shared Jobs list and the shared Changed event let
' the UI observe every job, and each state change calls Signal. A job leaves the list through
' ApplyAndDismiss, through Discard, or when a run ends without a result.
Imports System.Text.Json
Imports System.Threading.Tasks
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports GarmeRen
#Disable Warning CA1716
Public Class PitJob
    ''' <summary>
    ''' Shared by all jobs. RunAsync adds a job when it starts, and ReleaseLargeData removes it.
    ''' </summary>
    Public Shared ReadOnly Jobs As New List(Of PitJob)
    ''' <summary>
    ''' Carries no arguments, so listeners must re-read the state of every job in Jobs.
    ''' </summary>
    Public Shared Event Changed()

    Public ReadOnly Property Project As ProyectoGeom
    Public ReadOnly Property Group As BlockGroup
    Public ReadOnly Property GroupIndex As Integer
    Public ReadOnly Property Configuration As PitConfiguration
    Public ReadOnly Property Started As Date = Date.Now

    Public ReadOnly Property Id As String = Guid.NewGuid.ToString("N")
    Public Property Status As String = PitText.T("Preparing")
    Public Property Percent As Double
    Public Property Indeterminate As Boolean = True
    Public Property Running As Boolean
    Public Property Saved As Boolean
    Public Property Dismissed As Boolean

    Public Property Result As PitResult
    Public Property Snapshot As PitSnapshot
    Public Property ErrorMessage As String
    Public Property HistoryPath As String
    Public Property HistoryWarning As String
    Public Property LegendName As String
    Public Property Window As PitResultWindow

    Private ReadOnly _source As String
    Private ReadOnly _lockSource As String
    ''' <summary>
    ''' Not ReadOnly because RetrySaveAsync disposes this source and replaces it with a fresh one.
    ''' </summary>
    Private _cancellation As New Threading.CancellationTokenSource
    ''' <summary>
    ''' Keeps a column created by an earlier save attempt. A retry then writes into that column and
    ''' turns off CreateField, so no second field is created.
    ''' </summary>
    Private _createdColumn As RMFreeCore.Data.Infrastructure.DbColumnInfo
    Private ReadOnly _legendDirectory As String
    Private ReadOnly _storageFolder As String

    Public Sub New(project As ProyectoGeom, group As BlockGroup, index As Integer, config As PitConfiguration,
                   Optional legendDirectory As String = Nothing, Optional storageFolder As String = Nothing)
        _Project = project
        _Group = group
        _GroupIndex = index
        ' The JSON round trip gives this job its own copy of the configuration, so later edits to
        ' the caller's object cannot change a running job. Only the copy's MarketPrice is then
        ' replaced.
        _Configuration = JsonSerializer.Deserialize(Of PitConfiguration)(JsonSerializer.Serialize(config))
        Configuration.MarketPrice = Configuration.AutomaticMarketPrice
        ' Captured at construction. SaveCoreAsync compares it with the group's current key and
        ' refuses to save if the key differs.
        _source = PitModelData.SourceKey(group)
        _lockSource = PitModelData.LockKey(group)
        _legendDirectory = legendDirectory
        _storageFolder = If(storageFolder, PitConfiguration.Folder)
    End Sub
    ''' <summary>
    ''' Returns True when a job that is not dismissed, and is either running or holding a result,
    ''' belongs to this same project. It also returns True when any non-deleted group in the project
    ''' has a lock key equal to the job's key. A job with an empty lock key matches only by project
    ''' identity.
    ''' </summary>
    Public Shared Function Locks(project As ProyectoGeom) As Boolean
        If project Is Nothing Then Return False
        Return Jobs.Any(Function(j) Not j.Dismissed AndAlso (j.Running OrElse j.Result IsNot Nothing) AndAlso
            (ReferenceEquals(project, j.Project) OrElse
             j._lockSource <> "" AndAlso project.Bloques.Groups.Any(Function(g) Not g.Deleted AndAlso PitModelData.LockKey(g) = j._lockSource)))
    End Function
    Public Shared Function HasRunning() As Boolean
        Return Jobs.Any(Function(j) j.Running)
    End Function
    ''' <summary>
    ''' Cancel only sets the token. The tasks that observe it stop, and RunAsync's handler sets the
    ''' final status.
    ''' </summary>
    Public Sub Cancel()
        If Running Then
            _cancellation.Cancel()
            Status = PitText.T("Canceling")
            Signal()
        End If
    End Sub
    Public Sub Signal()
        RaiseEvent Changed()
    End Sub
    Private Sub WriteHistory()
        Try
            ' The file name is the start time as yyyyMMdd-HHmmss followed by the job Id. Names
            ' therefore sort by start time and stay unique per job.
            HistoryPath = IO.Path.Combine(_storageFolder, "History", $"{Started:yyyyMMdd-HHmmss}-{Id}.json")
            ' Called once after the calculation, with Saved False, and again after a successful
            ' save, with Saved True. Both calls use the same path, so the second record overwrites
            ' the first.
            PitConfiguration.WriteAtomic(HistoryPath, New With {.Version = 1, .Project = Project.Nombre, .Node = Group.Name, .StartedUtc = Started.ToUniversalTime, .Engine = "Pseudoflow .NET", .Configuration = Configuration, .SourceFingerprint = Snapshot.Fingerprint, .Keys = Snapshot.Keys, .Saved = Saved, .Result = Result})
        Catch ex As IO.IOException
            ' A failed history write is not fatal; it is only reported through HistoryWarning.
            ' Exception types other than these two propagate to the caller.
            HistoryWarning = PitText.T("HistoryError") & ex.Message
        Catch ex As UnauthorizedAccessException
            HistoryWarning = PitText.T("HistoryError") & ex.Message
        End Try
    End Sub
    Public Sub ShowResult()
        ' An existing window is brought forward rather than opening a second one for the same job.
        If Result Is Nothing OrElse Project.IsDisposed Then Return
        If Window IsNot Nothing Then
            Window.Show()
            Window.Activate()
            Return
        End If
        Window = New PitResultWindow(Me)
        ' The ReferenceEquals check keeps a window from being made its own owner.
        If System.Windows.Application.Current?.MainWindow IsNot Nothing AndAlso Not ReferenceEquals(Window, System.Windows.Application.Current.MainWindow) Then
            Window.Owner = System.Windows.Application.Current.MainWindow
        End If
        Window.Show()
    End Sub
    Public Sub ApplyAndDismiss()
        ' Applying requires a completed save, so Apply never runs on results that are not yet
        ' written.
        If Not Saved Then Throw New InvalidOperationException(PitText.T("NotSaved"))
        PitModelData.Apply(Project, Group, GroupIndex, Configuration, Snapshot, Result, LegendName, _legendDirectory)
        Dismissed = True
        ReleaseLargeData()
        Signal()
    End Sub
    Public Sub Discard()
        ' A running job cannot be discarded; it must be canceled first and allowed to finish.
        If Not Running Then
            Dismissed = True
            ReleaseLargeData()
            Signal()
        End If
    End Sub
    ''' <summary>
    ''' Callers set Dismissed first. This then frees the snapshot and result and removes the job
    ''' from Jobs.
    ''' </summary>
    Private Sub ReleaseLargeData()
        _cancellation.Dispose()
        Snapshot = Nothing
        Result = Nothing
        Jobs.Remove(Me)
    End Sub
    ''' <summary>
    ''' IO messages pass through unchanged. Any other error is matched by its base exception's
    ''' message against known texts and mapped to localized text; unrecognized messages are returned
    ''' as they are.
    ''' </summary>
    Private Shared Function ReadableError(ex As Exception) As String
        If TypeOf ex Is IO.IOException Then Return ex.Message
        Select Case ex.GetBaseException.Message
            Case "La malla es demasiado extensa para el cálculo en memoria."
                Return PitText.T("GridTooLarge")
            Case "Hay bloques con índices duplicados."
                Return PitText.T("DuplicateBlocks")
            Case "Valor económico no finito."
                Return PitText.T("NonFinite")
            Case "DatabaseChanged"
                Return PitText.T("DatabaseChanged")
            Case "FieldChanged"
                Return PitText.T("FieldChanged")
            Case "AmbiguousKeys", "InvalidKeyFields"
                Return PitText.T("AmbiguousKeys")
            Case "UnknownOutcome"
                Return PitText.T("UnknownOutcome")
            Case Else
                Return ex.GetBaseException.Message
        End Select
    End Function
    Public Async Function RunAsync() As Task
        ' Only one job may run at a time across all jobs, and none may run while another
        ' background calculation locks the project.
        If HasRunning() OrElse BackgroundCalculation.Locks(Project) Then Throw New InvalidOperationException(PitText.T("OtherRunning"))
        Running = True
        Jobs.Add(Me)
        Signal()
        Dim token = _cancellation.Token
        ' Progress posts its callbacks asynchronously, so late reports can arrive after the engine
        ' returns. This flag drops them so they cannot overwrite the Saving status.
        Dim calculating = True
        Dim progress As New Progress(Of PitProgress)(
            Sub(p)
                If token.IsCancellationRequested OrElse Not calculating OrElse Not Running Then Return
                Status = (If(p.Stage = "Cones", PitText.T("Cones"), If(p.Stage = "Vertical", PitText.T("Vertical"), PitText.T("Calculating"))) & " · " & p.Completed.ToString("N0") & "/" & p.Total.ToString("N0"))
                ' For example, Completed 250 of Total 1000 gives 25. A Total of 0 gives 0 instead
                ' of dividing by zero.
                Percent = If(p.Total = 0, 0, 100.0 * p.Completed / p.Total)
                Indeterminate = False
                Signal()
            End Sub)
        Try
            Dim reading = Task.Run(Function() PitModelData.Read(Project, Group, GroupIndex, Configuration, token), token)
            Snapshot = Await reading
            ' The angle is passed as a Single. A second flag tells the engine whether the angle is
            ' bound to a field, which is true when Field is not empty.
            Dim optimizing = Task.Run(Function() New PitEngine().Calculate(Snapshot.Blocks, Snapshot.SizeX, Snapshot.SizeY, Snapshot.SizeZ,
                Configuration.PriceValues, CSng(Configuration.Parameter("Angle").Value), Configuration.Parameter("Angle").Field <> "", token, progress, Configuration.Workers), token)
            Result = Await optimizing
            ' A cancel that arrives after the engine returns still skips the history and the save.
            ' Because Result is already set, the status becomes SaveCanceled.
            token.ThrowIfCancellationRequested()
            calculating = False
            Await Task.Run(AddressOf WriteHistory, token)
            Status = PitText.T("Saving")
            Signal()
            Await SaveCoreAsync(token)
            Status = PitText.T("Saved")
        Catch ex As OperationCanceledException
            ErrorMessage = Nothing
            ' Result tells whether the failure happened during the calculation or afterwards,
            ' during saving.
            Status = If(Result Is Nothing, PitText.T("CalculationCanceled"), PitText.T("SaveCanceled"))
        Catch ex As Exception
            ErrorMessage = ReadableError(ex)
            Status = If(Result Is Nothing, PitText.T("CalculationError"), PitText.T("ResultPending")) & ErrorMessage
        Finally
            calculating = False
            Running = False
            Indeterminate = False
            ' Jobs without a result are removed at once. Jobs with a result stay listed so the
            ' user can retry the save, apply or discard.
            If Result Is Nothing Then
                Dismissed = True
                ReleaseLargeData()
            End If
            Signal()
        End Try
        ' Runs after the Finally block, so the window opens only once Running is False and
        ' listeners have been signalled.
        If Result IsNot Nothing Then ShowResult()
    End Function
    Private Async Function SaveCoreAsync(token As Threading.CancellationToken) As Task
        Status = PitText.T("CheckingSource")
        Indeterminate = True
        Signal()
        If PitModelData.SourceKey(Group) <> _source Then Throw New InvalidOperationException(PitText.T("SourceChanged"))
        ' Works on a fresh copy so that changing CreateField here never alters the job's own
        ' configuration.
        Dim config = JsonSerializer.Deserialize(Of PitConfiguration)(JsonSerializer.Serialize(Configuration))
        If _createdColumn IsNot Nothing Then config.CreateField = False
        Dim reading = Task.Run(Function() PitModelData.Read(Project, Group, GroupIndex, config, token), token)
        Dim current = Await reading
        ' The data must be unchanged since the calculation; otherwise the positional keys and
        ' values might not line up.
        If current.Fingerprint <> Snapshot.Fingerprint Then Throw New InvalidOperationException(PitText.T("DataChanged"))
        Snapshot.AllOutput = current.AllOutput
        token.ThrowIfCancellationRequested()
        Dim stored = Snapshot.Keys.ToHashSet
        ' Collects the numeric outputs of blocks outside the computed key set, skipping Nothing
        ' and DBNull. They are converted with the invariant culture and passed to EnsureLegend.
        Dim values = Snapshot.AllOutput.
            Where(Function(p) Not stored.Contains(p.Key) AndAlso p.Value IsNot Nothing AndAlso p.Value IsNot DBNull.Value).
            Select(Function(p) Convert.ToDouble(p.Value, Globalization.CultureInfo.InvariantCulture))
        LegendName = PitModelData.EnsureLegend(Configuration, values, _legendDirectory)
        ' The database is written only for a BlockDataSourceContext. Other contexts skip the write
        ' but are still marked Saved.
        Dim context = TryCast(Group.DataSourceContext, RMFreeCore.Models.BlockDataSourceContext)
        If context IsNot Nothing Then
            Status = PitText.T("SavingDatabase")
            Signal()
            Dim progress As New Progress(Of Integer)(Sub(value)
                                                         Percent = value
                                                         Indeterminate = False
                                                         Signal()
                                                     End Sub)
            Dim writing = Task.Run(Sub()
                                       Dim updater As New RMFreeCore.Data.Blocks.BlockDatabaseUpdater(Nothing)
                                       ' The column is chosen in order: the one created by an
                                       ' earlier attempt, then the existing output column, then a
                                       ' newly created field that is remembered for retries.
                                       Dim output = If(_createdColumn, current.OutputColumn)
                                       If output Is Nothing Then
                                           output = updater.CreateNumericField(context, Configuration.Output, token)
                                           _createdColumn = output
                                       End If
                                       ' Keys and Result.Values are paired by position, so index i
                                       ' of one belongs with index i of the other.
                                       Dim points = Snapshot.Keys.Select(Function(key, i) New RMFreeCore.Data.Blocks.BlockDatabaseFieldRow(key, CDbl(Result.Values(i)))).ToArray
                                       updater.UpdateFieldValuesRequired(context, points, output, token, progress, Snapshot.ExpectedRows)
                                   End Sub, token)
            Await writing
        End If
        Saved = True
        ErrorMessage = Nothing
        Percent = 100
        Status = PitText.T("Saved")
        ' Rewrites the history with Saved True. No token is passed, so this step cannot be
        ' canceled.
        Await Task.Run(AddressOf WriteHistory)
        Signal()
    End Function
    Public Async Function RetrySaveAsync() As Task
        ' A retry is allowed only for a job that is idle, unsaved and holding a result.
        If Running OrElse Saved OrElse Result Is Nothing Then Return
        If HasRunning() Then Throw New InvalidOperationException(PitText.T("WaitOther"))
        ' The old source may already be canceled, so a new one gives the retry a live token.
        _cancellation.Dispose()
        _cancellation = New Threading.CancellationTokenSource
        Running = True
        Signal()
        Try
            Await SaveCoreAsync(_cancellation.Token)
        Catch ex As Exception
            ErrorMessage = ReadableError(ex)
            Status = PitText.T("SavePending") & ErrorMessage
        Finally
            Running = False
            Indeterminate = False
            Signal()
        End Try
    End Function
End Class
#Enable Warning CA1716
