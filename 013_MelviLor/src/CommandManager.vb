' Keeps bounded undo and redo stacks of edit commands and moves each command between them as it is
' executed, undone or redone. Commands that implement the async interface are awaited, and all
' others run synchronously. Every mutating call runs inside a recovery scope that raises a busy
' counter and advances an epoch on entry and on exit, so other code can see that history is
' changing or has changed. UndoSection rolls back the newest section command together with the
' property commands stacked above it, then pushes rewritten copies of those commands.
' HistoryChanged fires after each change to the stacks.
Imports System.Threading

Public Class CommandManager
    ''' <summary>
    ''' TrimStack caps both stacks at this count and drops the oldest entries beyond it.
    ''' </summary>
    Private Const MaxHistory As Integer = 50
    Private ReadOnly _undoStack As New Stack(Of ModeloGeometria.IEditCommand)()
    Private ReadOnly _redoStack As New Stack(Of ModeloGeometria.IEditCommand)()

    ''' <summary>
    ''' Incremented once when a mutation begins and once when it ends. Starting from zero with one
    ''' mutation at a time, it is odd during a mutation and even afterwards.
    ''' </summary>
    Private _recoveryEpoch As Long
    ''' <summary>
    ''' A counter rather than a flag, so overlapping scopes each add and remove one. History is busy
    ''' while the count is above zero.
    ''' </summary>
    Private _recoveryBusy As Integer
    ''' <summary>
    ''' UTC ticks of the latest start or finish of a transient-geometry mutation. It stays zero
    ''' until one occurs, so LastTransientEditUtc returns DateTime.MinValue until then.
    ''' </summary>
    Private _transientTicks As Long

    Public ReadOnly Property RecoveryEpoch As Long
        Get
            Return Interlocked.Read(_recoveryEpoch)
        End Get
    End Property

    Public ReadOnly Property RecoveryBusy As Boolean
        Get
            Return Volatile.Read(_recoveryBusy) > 0
        End Get
    End Property

    Public ReadOnly Property LastTransientEditUtc As DateTime
        Get
            Return New DateTime(Interlocked.Read(_transientTicks), DateTimeKind.Utc)
        End Get
    End Property

    ''' <summary>
    ''' A command is transient when it is a section command, its runtime type name contains "Clip"
    ''' in any letter case, or it is a composite that reports transient geometry inside it. Nothing
    ''' is never transient.
    ''' </summary>
    Friend Shared Function IsTransientGeometry(ByVal cmd As ModeloGeometria.IEditCommand) As Boolean
        Return cmd IsNot Nothing AndAlso
               (TypeOf cmd Is ModeloGeometria.ISectionHistoryCommand OrElse
                cmd.GetType().Name.IndexOf("Clip", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                (TypeOf cmd Is CompositeCommand AndAlso DirectCast(cmd, CompositeCommand).ContainsTransientGeometry))
    End Function

    ''' <summary>
    ''' Each call must be disposed exactly once, normally through Using. The returned scope lowers
    ''' the busy count and bumps the epoch again. The transient time is stamped at both ends, so it
    ''' reflects the finish of a long edit.
    ''' </summary>
    Private Function BeginRecoveryMutation(ByVal cmd As ModeloGeometria.IEditCommand) As IDisposable
        Interlocked.Increment(_recoveryBusy)
        Interlocked.Increment(_recoveryEpoch)
        Dim transient As Boolean = IsTransientGeometry(cmd)
        If transient Then Interlocked.Exchange(_transientTicks, Date.UtcNow.Ticks)
        Return New RecoveryScope(Sub()
                                     If transient Then Interlocked.Exchange(_transientTicks, Date.UtcNow.Ticks)
                                     Interlocked.Increment(_recoveryEpoch)
                                     Interlocked.Decrement(_recoveryBusy)
                                 End Sub)
    End Function

    Private NotInheritable Class RecoveryScope
        Implements IDisposable
        Private _finish As Action

        Public Sub New(ByVal finish As Action)
            _finish = finish
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The action is swapped out before it is invoked, so a second Dispose does nothing and
            ' the counters never drop twice.
            Interlocked.Exchange(Of Action)(_finish, Nothing)?.Invoke()
        End Sub
    End Class

    Public Event HistoryChanged()

    Public ReadOnly Property CanUndoSection As Boolean
        Get
            Return FindSection() IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Walks the undo stack from newest to oldest and returns the first section command found. The
    ''' search stops with Nothing at any command that is not a property command allowing replay
    ''' after the section.
    ''' </summary>
    Private Function FindSection() As ModeloGeometria.ISectionHistoryCommand
        For Each cmd As ModeloGeometria.IEditCommand In _undoStack
            If TypeOf cmd Is ModeloGeometria.ISectionHistoryCommand Then
                Return DirectCast(cmd, ModeloGeometria.ISectionHistoryCommand)
            End If

            Dim propertyCmd As ModeloGeometria.ISectionPropertyCommand = TryCast(cmd, ModeloGeometria.ISectionPropertyCommand)
            If propertyCmd Is Nothing OrElse Not propertyCmd.CanReplayAfterSection Then
                Return Nothing
            End If
        Next

        Return Nothing
    End Function

    Public Function UndoSection() As Boolean
        ' The scope is opened even when no section exists, so the epoch still advances on a call
        ' that returns False.
        Using BeginRecoveryMutation(FindSection())
            Dim section As ModeloGeometria.ISectionHistoryCommand = FindSection()
            If section Is Nothing Then
                Return False
            End If

            ' Because FindSection succeeded, every command taken here is a replayable property
            ' command, and the DirectCast below relies on that. Reverse puts the commands in
            ' oldest-first order.
            Dim replay() As ModeloGeometria.IEditCommand = _undoStack.TakeWhile(Function(cmd) Not Object.ReferenceEquals(cmd, section)).Reverse().ToArray()
            Dim removedProfiles As New HashSet(Of GarmeRen.IEntityGroup)(section.SectionProfiles)
            ' Each property command supplies a copy without the section's profiles. A Nothing
            ' result drops that command from the replay.
            Dim replayAfterSection() As ModeloGeometria.IEditCommand =
            (From cmd In replay
             Let propertyCmd = DirectCast(cmd, ModeloGeometria.ISectionPropertyCommand)
             Select propertyCmd.WithoutSectionProfiles(removedProfiles)).
            Where(Function(cmd) cmd IsNot Nothing).ToArray()
            Dim reapply As New SectionReapplyCommand(section, replay, replayAfterSection)
            reapply.Undo()

            ' Runs Length + 1 times, popping the replayed commands and the section itself. For
            ' example, two property commands above the section give three pops.
            For i As Integer = 0 To replay.Length
                _undoStack.Pop()
            Next

            ' The rewritten commands are pushed oldest first, so they keep their original relative
            ' order on top of the stack.
            For Each cmd As ModeloGeometria.IEditCommand In replayAfterSection
                _undoStack.Push(cmd)
            Next

            ' Unlike Execute, this path does not clear the redo stack. Redoing later runs the
            ' combined reapply command.
            _redoStack.Push(reapply)
            TrimStack(_redoStack)
            RaiseEvent HistoryChanged()
            Return True
        End Using
    End Function

    Public ReadOnly Property NextUndo As ModeloGeometria.IEditCommand
        Get
            Return If(_undoStack.Count > 0, _undoStack.Peek(), Nothing)
        End Get
    End Property

    Public Function IsNextUndo(ByVal command As ModeloGeometria.IEditCommand) As Boolean
        Return command IsNot Nothing AndAlso _undoStack.Count > 0 AndAlso Object.ReferenceEquals(_undoStack.Peek(), command)
    End Function

    Public Function IsNextRedo(ByVal command As ModeloGeometria.IEditCommand) As Boolean
        Return command IsNot Nothing AndAlso _redoStack.Count > 0 AndAlso Object.ReferenceEquals(_redoStack.Peek(), command)
    End Function

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property UndoDescription As String
        Get
            If Not CanUndo Then Return Nothing
            Return _undoStack.Peek().Description
        End Get
    End Property

    Public ReadOnly Property RedoDescription As String
        Get
            If Not CanRedo Then Return Nothing
            Return _redoStack.Peek().Description
        End Get
    End Property

    Public Sub Execute(cmd As ModeloGeometria.IEditCommand)
        Using BeginRecoveryMutation(cmd)
            If cmd Is Nothing Then Return
            cmd.Execute()
            _undoStack.Push(cmd)
            TrimStack(_undoStack)
            _redoStack.Clear()
            RaiseEvent HistoryChanged()
        End Using
    End Sub

    Public Function Undo() As Boolean
        ' FirstOrDefault on a Stack returns the top item, or Nothing when the stack is empty, so
        ' the transient check sees the command about to be undone.
        Using BeginRecoveryMutation(_undoStack.FirstOrDefault())
            If Not CanUndo Then Return False
            Dim cmds As ModeloGeometria.IEditCommand = _undoStack.Peek()
            ' The pop and push happen only after Undo returns. If Undo throws, both stacks stay as
            ' they were and the exception propagates once the scope closes.
            Try
                cmds.Undo()
            Catch
                Throw
            End Try
            _undoStack.Pop()
            _redoStack.Push(cmds)
            TrimStack(_redoStack)
            RaiseEvent HistoryChanged()
            Return True
        End Using
    End Function

    Public Function Redo() As Boolean
        Using BeginRecoveryMutation(_redoStack.FirstOrDefault())
            If Not CanRedo Then Return False
            Dim cmds As ModeloGeometria.IEditCommand = _redoStack.Peek()
            ' As in Undo, the command moves to the undo stack only if Execute completes without
            ' throwing.
            Try
                cmds.Execute()
            Catch
                Throw
            End Try
            _redoStack.Pop()
            _undoStack.Push(cmds)
            TrimStack(_undoStack)
            RaiseEvent HistoryChanged()
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Records a command the caller has already applied, without calling Execute. Like Execute, it
    ''' discards the redo history.
    ''' </summary>
    Public Sub RegisterExecuted(cmd As ModeloGeometria.IEditCommand)
        Using BeginRecoveryMutation(cmd)
            If cmd Is Nothing Then Return
            _undoStack.Push(cmd)
            TrimStack(_undoStack)
            _redoStack.Clear()
            RaiseEvent HistoryChanged()
        End Using
    End Sub

    ''' <summary>
    ''' Runs outside any recovery scope, so clearing leaves the epoch and busy count unchanged. The
    ''' event fires only if something was removed.
    ''' </summary>
    Public Sub Clear()
        Dim changed As Boolean = _undoStack.Count > 0 OrElse _redoStack.Count > 0
        _undoStack.Clear()
        _redoStack.Clear()
        If changed Then RaiseEvent HistoryChanged()
    End Sub

    Private Shared Sub TrimStack(ByVal stack As Stack(Of ModeloGeometria.IEditCommand))
        If stack Is Nothing OrElse stack.Count <= MaxHistory Then Return
        ' ToArray lists the stack from the top down, so pushing indices MaxHistory-1 down to 0
        ' rebuilds the stack with the newest entries. With 51 items, items(50), the oldest, is
        ' discarded.
        Dim items() As ModeloGeometria.IEditCommand = stack.ToArray()
        stack.Clear()
        For i As Integer = Math.Min(MaxHistory, items.Length) - 1 To 0 Step -1
            stack.Push(items(i))
        Next
    End Sub

    Public Async Function ExecuteAsync(ByVal command As ModeloGeometria.IEditCommand,
                                       Optional ByVal cancellationToken As System.Threading.CancellationToken = Nothing) As Task
        Using BeginRecoveryMutation(command)
            If command Is Nothing Then Return

            ' Cancellation is checked only before the command starts. If it throws here, nothing
            ' is pushed and the redo stack is kept.
            cancellationToken.ThrowIfCancellationRequested()

            Dim asyncCommand As ModeloGeometria.IAsyncEditCommand = TryCast(command, ModeloGeometria.IAsyncEditCommand)
            If asyncCommand IsNot Nothing Then
                Await asyncCommand.ExecuteAsync(cancellationToken)
            Else
                command.Execute()
            End If

            ' Recording happens only after the await completes, so a faulted or cancelled async
            ' execution leaves history unchanged.
            _undoStack.Push(command)
            TrimStack(_undoStack)
            _redoStack.Clear()
            RaiseEvent HistoryChanged()
        End Using
    End Function

    Public Async Function UndoAsync(Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of Boolean)
        Using BeginRecoveryMutation(_undoStack.FirstOrDefault())
            If Not CanUndo Then Return False

            cancellationToken.ThrowIfCancellationRequested()

            Dim command As ModeloGeometria.IEditCommand = _undoStack.Peek()
            Dim asyncCommand As ModeloGeometria.IAsyncEditCommand = TryCast(command, ModeloGeometria.IAsyncEditCommand)
            If asyncCommand IsNot Nothing Then
                Await asyncCommand.UndoAsync(cancellationToken)
            Else
                command.Undo()
            End If

            ' The command moves to the redo stack only after its undo has finished without
            ' throwing.
            _undoStack.Pop()
            _redoStack.Push(command)
            TrimStack(_redoStack)
            RaiseEvent HistoryChanged()
            Return True
        End Using
    End Function

    Public Async Function RedoAsync(Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of Boolean)
        Using BeginRecoveryMutation(_redoStack.FirstOrDefault())
            If Not CanRedo Then Return False

            cancellationToken.ThrowIfCancellationRequested()

            Dim command As ModeloGeometria.IEditCommand = _redoStack.Peek()
            Dim asyncCommand As ModeloGeometria.IAsyncEditCommand = TryCast(command, ModeloGeometria.IAsyncEditCommand)
            If asyncCommand IsNot Nothing Then
                Await asyncCommand.ExecuteAsync(cancellationToken)
            Else
                command.Execute()
            End If

            ' As in Redo, the stacks change only once execution has succeeded, and the undo stack
            ' is then trimmed back to MaxHistory.
            _redoStack.Pop()
            _undoStack.Push(command)
            TrimStack(_undoStack)
            RaiseEvent HistoryChanged()
            Return True
        End Using
    End Function
End Class
