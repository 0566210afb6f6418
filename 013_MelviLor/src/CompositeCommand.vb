' Groups several edit commands into one undoable unit. Execute runs the children in list order and
' Undo runs them in reverse. If a child throws partway, the work already done is rolled back
' before the exception is rethrown. For section replay it calls each child's
' ISectionPropertyCommand implementation and rebuilds a composite from the children that remain.
' Null children are dropped at construction, so the internal list holds only real commands.
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Public Class CompositeCommand
    Implements IEditCommand, ISectionPropertyCommand

    Private ReadOnly _commands As List(Of IEditCommand)
    Private ReadOnly _description As String

    ''' <summary>
    ''' True when at least one child is reported transient by CommandManager.IsTransientGeometry; an
    ''' empty composite yields False.
    ''' </summary>
    Friend ReadOnly Property ContainsTransientGeometry As Boolean
        Get
            Return _commands.Any(Function(cmd) CommandManager.IsTransientGeometry(cmd))
        End Get
    End Property

    Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
        Get
            ' Every child must implement ISectionPropertyCommand and allow replay; an empty
            ' composite yields True, because All over no elements is True.
            Return _commands.All(Function(cmd) TypeOf cmd Is ISectionPropertyCommand AndAlso DirectCast(cmd, ISectionPropertyCommand).CanReplayAfterSection)
        End Get
    End Property

    Public Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
        ' This guard is required because the cast below assumes every child implements
        ' ISectionPropertyCommand.
        If Not CanReplayAfterSection Then
            Throw New InvalidOperationException()
        End If

        Dim replayable = _commands _
            .Select(Function(cmd) DirectCast(cmd, ISectionPropertyCommand).WithoutSectionProfiles(profiles)) _
            .Where(Function(cmd) cmd IsNot Nothing) _
            .ToList()

        ' Children that return Nothing are dropped, so three children with two returning Nothing
        ' give a composite of one; if all drop out, Nothing means there is nothing left to replay.
        If replayable.Count = 0 Then
            Return Nothing
        End If

        Return New CompositeCommand(replayable, Description)
    End Function

    Public Sub New(commands As IEnumerable(Of IEditCommand), description As String)
        If commands Is Nothing Then
            Throw New ArgumentNullException(NameOf(commands))
        End If

        ' ToList copies the sequence, so later changes to the caller's enumerable do not reach the
        ' command.
        _commands = commands.Where(Function(cmd) cmd IsNot Nothing).ToList()
        _description = description
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        ' Only children whose Execute finished are tracked, so the rollback touches exactly those:
        ' with A, B, C where C throws, B.Undo runs, then A.Undo, then the original exception is
        ' rethrown.
        Dim executed As New List(Of IEditCommand)()

        Try
            For Each cmd In _commands
                cmd.Execute()
                executed.Add(cmd)
            Next
        Catch
            For i = executed.Count - 1 To 0 Step -1
                ' Rollback failures are swallowed so that the bare Throw below rethrows the
                ' child's original exception, not one from the cleanup.
                Try
                    executed(i).Undo()
                Catch
                End Try
            Next

            Throw
        End Try
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Dim undone As New List(Of IEditCommand)()

        Try
            ' State is restored in the reverse of the order Execute applied it.
            For i = _commands.Count - 1 To 0 Step -1
                Dim cmd = _commands(i)
                cmd.Undo()
                undone.Add(cmd)
            Next
        Catch
            ' If a child's Undo throws, the children already undone are re-executed, last undone
            ' first (the original forward order), to return to the executed state before
            ' rethrowing.
            For i = undone.Count - 1 To 0 Step -1
                Try
                    undone(i).Execute()
                Catch
                End Try
            Next

            Throw
        End Try
    End Sub
End Class
