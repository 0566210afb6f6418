Option Strict On
Option Explicit On
Option Infer On

Imports GarmeRen

''' <summary>
''' Adds and updates notes which may belong to a note group.
''' </summary>
Public NotInheritable Class NoteOperations
    ''' <summary>
    ''' Adds a note to <paramref name="project"/> in a new note group.
    ''' </summary>
    ''' <param name="project">The host RMDrawNet project.</param>
    ''' <param name="name">The name of the note group.</param>
    ''' <param name="note">The note.</param>
    ''' <param name="description">The name of the command.</param>
    ''' <returns>The index of the resulting group.</returns>
    Public Shared Function Add(project As ProyectoGeom, name As String, note As NoteEntity, description As String) As Integer
        ' Validation runs before anything touches the project, so a rejected note leaves the
        ' groups and the history unchanged.
        Validate(note)
        Dim index As Integer = project.Notas.AddGroup(name)
        Dim group As NoteGroup = project.Notas.Groups(index)
        ' The new group takes its colour from the note.
        group.ColorArgb = (note.ColorArgb)
        project.Notas.AddNoteToGroup(index, note)
        project.EnsureDrawItem(TipoEntidad.Nota, index)
        Dim command As New AddEntitiesCommand(project, New IEntityGroup() {group}, description)
        command.Execute()
        ' The command has already run on the line above, so it is only recorded here for undo and
        ' redo, not executed a second time.
        project.RegistrarComandoEjecutado(command)

        project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Nota, .GroupIndex = index}})

        ' Bounds are recalculated after the note is in place so that its position is included.
        project.RecalcularLimites3D()
        project.NotifyProyectoModificado()
        Return index
    End Function
    ''' <summary>
    ''' Updates the note in the project.
    ''' </summary>
    ''' <param name="project">The host RMDrawNet project.</param>
    ''' <param name="groupIndex">The index of the group to which the note belongs.</param>
    ''' <param name="noteIndex">The index of the note in said group.</param>
    ''' <param name="name">The new name of the note group.</param>
    ''' <param name="note">The new note's properties.</param>
    ''' <param name="description">The name of the command.</param>
    ''' <remarks>
    ''' <paramref name="note"/>.<see cref="NoteEntity.GroupIndex"/> is ignored in favour of
    ''' <paramref name="groupIndex"/>.
    ''' </remarks>
    Public Shared Sub Update(project As ProyectoGeom, groupIndex As Integer, noteIndex As Integer, name As String, note As NoteEntity, description As String)
        ' Validate action
        Validate(note)
        ' Create action
        Dim command As New UpdateNoteCommand(project, groupIndex, noteIndex, name, note, description)
        project.EjecutarComando(command)
    End Sub
    ''' <summary>
    ''' Updates the note in the project using the information of <paramref name="note"/>.
    ''' </summary>
    ''' <param name="project">The host RMDrawNet project.</param>
    ''' <param name="groupIndex">The index of the group to which the note belongs.</param>
    ''' <param name="noteIndex">The index of the note in said group.</param>
    ''' <param name="note">The note with the new properties.</param>
    ''' <param name="changes">Prescribed changes.</param>
    ''' <param name="description">The name of the command.</param>
    ''' <remarks>
    ''' <paramref name="note"/>.<see cref="NoteEntity.GroupIndex"/> is ignored in favour of
    ''' <paramref name="groupIndex"/>.<br/>
    ''' Note that only the text and position are retained from <paramref name="note"/>. The
    ''' anchor point, font size and outline type are discarded.
    ''' </remarks>
    Public Shared Sub UpdateAll(project As ProyectoGeom, groupIndex As Integer, noteIndex As Integer, note As NoteEntity, changes As NoteCommonChanges, description As String)
        ' When changes is Nothing, the null-conditional gives Nothing, which If treats as False,
        ' so the call does nothing.
        If changes?.HasChanges Then
            ' Validate action
            With project.Notas.Groups(groupIndex)
                ' A deleted or inactive group is skipped without an exception and without
                ' recording a command.
                If Not .Deleted AndAlso .Active Then
                    ' A group's notes are contiguous, for example StartIndex 4 and Count 3 give
                    ' indices 4, 5 and 6. Count 0 gives an empty array, so every noteIndex is
                    ' rejected.
                    Dim indices = Enumerable.Range(.StartIndex, .Count).ToArray
                    If Not indices.Contains(noteIndex) Then Throw New ArgumentException("Invalid note")
                    Dim olds = indices.Select(Function(i) project.Notas.Notes(i)).ToArray
                    ' The common changes go to every note in the group, and only the edited note
                    ' then takes its text and position from note.
                    Dim news = olds.Select(Function(e) changes.ApplyTo(e)).ToArray
                    ' j is the position within the group, so 5 in the example above gives 1.
                    Dim j = Array.IndexOf(indices, noteIndex)
                    With news(j)
                        .Text = note.Text
                        .Position = note.Position
                    End With
                    ' Validate
                    For Each e In news
                        ' Every changed note is checked before the command is built, so one bad
                        ' note cancels the whole update.
                        Validate(e)
                    Next
                    ' Perform action
                    Dim command As New UpdateNotesCommand(project, groupIndex, indices, olds, news, If(changes.Name, .Name), changes.ColorArgb.GetValueOrDefault(.ColorArgb), description)
                    project.EjecutarComando(command)
                End If
            End With
        End If
    End Sub

    ' Validates the note
    Private Shared Sub Validate(note As NoteEntity)
        If String.IsNullOrWhiteSpace(note.Text) OrElse
            Not IsFinite(note.FontSize) OrElse note.FontSize < 1 OrElse note.FontSize > 512 OrElse
            Not IsFinite(note.Position.X) OrElse Not IsFinite(note.Position.Y) OrElse Not IsFinite(note.Position.Z) OrElse
            Not [Enum].IsDefined(GetType(NoteOutline), note.Outline) Then
            ' Font size must lie between 1 and 512 inclusive. NaN and infinite values in the size
            ' or position, and text that is empty or only whitespace, are rejected.
            Throw New ArgumentException("Invalid note")
        End If
    End Sub

    ' An action for updating a note
    Private Class UpdateNoteCommand
        Implements ModeloGeometria.IEditCommand

        Private ReadOnly project As ProyectoGeom ' The host project
        Private ReadOnly groupIndex As Integer ' Group index
        Private ReadOnly index As Integer ' Note index
        Private ReadOnly before As NoteEntity ' Old note properties
        Private ReadOnly after As NoteEntity ' New note properties
        Private ReadOnly oldName, newName As String ' Old and new group names
        Private ReadOnly oldColour As Integer ' Old colour

        Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

        Public Sub New(p As ProyectoGeom, gi As Integer, ni As Integer,
                       name As String, note As NoteEntity, description As String)
            project = p
            groupIndex = gi
            index = ni
            ' The old note and the group's name and colour are captured when the command is
            ' constructed, so Undo restores the state at that moment.
            before = p.Notas.Notes(ni)
            ' The group index is forced to gi, which is why the caller's GroupIndex has no effect.
            note.GroupIndex = gi
            after = note
            oldName = p.Notas.Groups(gi).Name
            newName = name
            oldColour = p.Notas.Groups(gi).ColorArgb
            Me.Description = description
        End Sub

        Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
            ' The group colour follows the colour of the updated note.
            Apply(after, newName, after.ColorArgb)
        End Sub

        Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
            Apply(before, oldName, oldColour)
        End Sub

        ' Applies the action
        Private Sub Apply(note As NoteEntity, name As String, colour As Integer)
            project.Notas.Notes(index) = note
            project.Notas.Groups(groupIndex).Name = name
            project.Notas.Groups(groupIndex).ColorArgb = colour
            project.RecalcularLimites3D()
        End Sub

    End Class

    ' An action for updating a set of notes
    Private Class UpdateNotesCommand
        Implements ModeloGeometria.IEditCommand

        Private ReadOnly project As ProyectoGeom ' The host project
        Private ReadOnly groupIndex As Integer ' Group index
        Private ReadOnly indices() As Integer ' Notes index
        Private ReadOnly before() As NoteEntity ' Old note properties
        Private ReadOnly after() As NoteEntity ' New note properties
        Private ReadOnly oldName As String ' Old name
        Private ReadOnly newName As String ' New name
        Private ReadOnly oldColour As Integer ' Old colour
        Private ReadOnly newColour As Integer ' New colour

        Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

        Public Sub New(p As ProyectoGeom, gi As Integer, ids() As Integer,
                       oldNotes() As NoteEntity, newNotes() As NoteEntity, name As String, colour As Integer, description As String)
            project = p
            groupIndex = gi
            indices = ids
            before = oldNotes
            after = newNotes
            oldName = p.Notas.Groups(gi).Name
            newName = name
            oldColour = p.Notas.Groups(gi).ColorArgb
            newColour = colour
            Me.Description = description
        End Sub

        Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
            Apply(after, newName, newColour)
        End Sub

        Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
            Apply(before, oldName, oldColour)
        End Sub

        ' Applies the action
        Private Sub Apply(notes() As NoteEntity, name As String, colour As Integer)
            For i As Integer = 0 To indices.Length - 1
                ' before and after must run parallel to indices, with the same length and order.
                project.Notas.Notes(indices(i)) = notes(i)
            Next
            project.Notas.Groups(groupIndex).Name = name
            project.Notas.Groups(groupIndex).ColorArgb = colour
            project.RecalcularLimites3D()
        End Sub

    End Class

End Class
