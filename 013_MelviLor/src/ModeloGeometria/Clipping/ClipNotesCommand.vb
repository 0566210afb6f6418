' Swaps the project's notes between before and after snapshots for a clipping edit; Execute passes
' the after list and Undo the before list to ApplyNotes. ApplyNotes installs a copy of the list
' and rebuilds each note group's range from the notes' GroupIndex. It recalculates the 3D bounds
' only once every group has its new range.
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipNotesCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of NoteEntity)
    Private ReadOnly _after As List(Of NoteEntity)

    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeNotes As IEnumerable(Of NoteEntity),
                   afterNotes As IEnumerable(Of NoteEntity),
                   description As String)
        _project = project
        ' The snapshots are taken once here, so later changes to the passed sequences do not
        ' affect what Execute and Undo install.
        _before = beforeNotes.ToList()
        _after = afterNotes.ToList()
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        ApplyNotes(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        ApplyNotes(_before)
    End Sub

    Private Sub ApplyNotes(source As List(Of NoteEntity))
        Dim mgr = _project.Notas
        mgr.Notes = New List(Of NoteEntity)(source)

        For g = 0 To mgr.Groups.Count - 1
            Dim grp = mgr.Groups(g)

            ' For group g, StartIndex is the first position holding a note with that GroupIndex
            ' and Count the total number of such notes. Notes at GroupIndex [2, 0, 2] give group 0
            ' start 1, count 1 and group 2 start 0, count 2.
            Dim indices = mgr.Notes _
            .Select(Function(p, i) New With {.Point = p, .Index = i}) _
            .Where(Function(x) x.Point.GroupIndex = g) _
            .Select(Function(x) x.Index) _
            .ToList()

            ' No matching notes resets the group to 0/0.
            If indices.Count = 0 Then
                grp.StartIndex = 0
                grp.Count = 0
            Else
                grp.StartIndex = indices(0)
                grp.Count = indices.Count
            End If

        Next

        _project.RecalcularLimites3D()
    End Sub

End Class
End Namespace
