' Records an addition of entity groups as an undoable edit: the groups already sit in the project,
' and Execute and Undo only toggle each group's Deleted flag. The AddedEntityGeometry snapshot is
' built from the project and the groups on the first Undo, before the flags are set. Every later
' Execute restores it before clearing the flags, so an Execute before any Undo only clears them.
' The second constructor maps positions in a group list to groups and hands them to the first.
Imports System.Linq
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Public Class AddEntitiesCommand
    Implements IEditCommand

    Private ReadOnly _groups As List(Of IEntityGroup)
    Private ReadOnly _description As String
    Private ReadOnly _project As ProyectoGeom
    Private _geometry As AddedEntityGeometry

    Public Sub New(proj As ProyectoGeom, groups As IEnumerable(Of IEntityGroup), description As String)
        If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))
        If groups Is Nothing Then Throw New ArgumentNullException(NameOf(groups))

        ' Null entries are dropped and repeats removed, keeping first-occurrence order, so each
        ' group is toggled once.
        _groups = groups.Where(Function(group) group IsNot Nothing).Distinct().ToList()
        _description = description
        _project = proj
    End Sub

    Public Sub New(proj As ProyectoGeom, groups As IList(Of IEntityGroup), indices As IEnumerable(Of Integer), description As String)
        Me.New(proj, ResolveGroups(groups, indices), description)
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        If _geometry IsNot Nothing Then
            _geometry.Restore()
        End If

        SetDeleted(False)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        If _geometry Is Nothing Then
            ' Built once, before the first flagging, and reused by every later Execute and Undo.
            _geometry = New AddedEntityGeometry(_project, _groups)
        End If

        SetDeleted(True)
    End Sub

    Private Sub SetDeleted(deleted As Boolean)
        For Each group As IEntityGroup In _groups
            group.Deleted = deleted
        Next
    End Sub

    Private Shared Function ResolveGroups(groups As IList(Of IEntityGroup), indices As IEnumerable(Of Integer)) As IEnumerable(Of IEntityGroup)
        If groups Is Nothing Then Throw New ArgumentNullException(NameOf(groups))
        If indices Is Nothing Then Throw New ArgumentNullException(NameOf(indices))

        Dim result As New List(Of IEntityGroup)()
        ' A repeated index is taken once, and any index outside 0 to Count-1 throws. A valid index
        ' holding Nothing is skipped. For example, with three groups, indices {2, 2, 0} give
        ' groups 2 then 0, and {3} throws.
        For Each index As Integer In indices.Distinct()
            If index < 0 OrElse index >= groups.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(indices), $"El índice de grupo {index} no es válido.")
            End If

            Dim group As IEntityGroup = groups(index)
            If group IsNot Nothing Then
                result.Add(group)
            End If
        Next

        Return result
    End Function
End Class
