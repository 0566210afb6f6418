' Replays a section step together with the edits made around it, as one undoable command whose
' description and profiles come from the wrapped section. Execute undoes the retained edits newest
' first, runs the section, then re-executes the original edits. Undo undoes the original edits
' newest first, reverses the section and re-executes the retained edits. Both paths build a fresh
' composite through Transition, and InverseCommand swaps a command's Execute and Undo so an undo
' step can sit inside that sequence.
Imports MelviLor.ModeloGeometria
Imports GarmeRen

''' <summary>
''' Rehace cualquier transformación topológica, posicional o geométrica sufrida por un grupo de
''' perfiles cuando se aplica una sección.
''' </summary>
Friend NotInheritable Class SectionReapplyCommand
    Implements ISectionHistoryCommand

    Private ReadOnly _section As ISectionHistoryCommand
    ''' <summary>
    ''' Materialised once with ToArray so every Execute and Undo walks the same sequence, even when
    ''' the source enumerable is lazy.
    ''' </summary>
    Private ReadOnly _original As IEditCommand()
    Private ReadOnly _retained As IEditCommand()

    Public Sub New(ByVal section As ISectionHistoryCommand,
                   ByVal original As IEnumerable(Of IEditCommand),
                   ByVal retained As IEnumerable(Of IEditCommand))
        _section = section
        _original = original.ToArray()
        _retained = retained.ToArray()
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _section.Description
        End Get
    End Property

    Public ReadOnly Property SectionProfiles As IReadOnlyCollection(Of IEntityGroup) Implements ISectionHistoryCommand.SectionProfiles
        Get
            Return _section.SectionProfiles
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        Transition(_retained, _section, _original).Execute()
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Transition(_original, New InverseCommand(_section), _retained).Execute()
    End Sub

    Private Shared Function Transition(ByVal before As IEnumerable(Of IEditCommand),
                                       ByVal section As IEditCommand,
                                       ByVal after As IEnumerable(Of IEditCommand)) As CompositeCommand
        ' For before = {A, B}, section S and after = {C}, the list is Inverse(B), Inverse(A), S,
        ' C. The earlier edits are unwound in reverse order ahead of the section, and the later
        ' ones follow it.
        Return New CompositeCommand(before.Reverse().Select(Function(cmd) DirectCast(New InverseCommand(cmd), IEditCommand)).Concat(
                                   New IEditCommand() {section}).Concat(
                                   after), section.Description)
    End Function

    Private NotInheritable Class InverseCommand
        Implements IEditCommand

        Private ReadOnly _command As IEditCommand

        Public Sub New(ByVal command As IEditCommand)
            _command = command
        End Sub

        Public ReadOnly Property Description As String Implements IEditCommand.Description
            Get
                Return _command.Description
            End Get
        End Property

        Public Sub Execute() Implements IEditCommand.Execute
            ' Running this wrapper undoes the wrapped command, so Transition can put an undo step
            ' in the same list as ordinary executes.
            _command.Undo()
        End Sub

        Public Sub Undo() Implements IEditCommand.Undo
            _command.Execute()
        End Sub
    End Class
End Class
