' Records a draw-order change as two lists of entity keys, the order before and the order after.
' Execute and Undo each pass one of the lists to ApplyDrawOrder. For section replay it builds a
' copy with the Linea keys of the removed profile groups filtered out of both lists, so the change
' can be replayed once those groups are gone.
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Public Class DrawOrderChangeCommand
    Implements IEditCommand, ISectionPropertyCommand

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Both orders are copied with ToList at construction, so each call replaces the whole draw
    ''' order with a fixed list.
    ''' </summary>
    Private ReadOnly _oldOrder As List(Of EntityKey)
    Private ReadOnly _newOrder As List(Of EntityKey)
    Private ReadOnly _description As String

    Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
        Get
            Return True
        End Get
    End Property

    Public Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
        ' Profile groups are matched to their current positions in project.Lineas.Groups: with
        ' Groups [g0, g1, g2] and profiles {g1}, removedIndices is {1}.
        Dim removedIndices = _project.Lineas.Groups _
            .Select(Function(group, index) (group, index)) _
            .Where(Function(item) profiles.Contains(item.group)) _
            .Select(Function(item) item.index) _
            .ToHashSet()

        ' Keys of other entity types always pass; a Linea key passes only if its GroupIndex is not
        ' removed. In the example, a Linea key with GroupIndex 1 is dropped and one with
        ' GroupIndex 2 is kept.
        Dim filterKey As Func(Of EntityKey, Boolean) =
            Function(key) key.Tipo <> TipoEntidad.Linea OrElse Not removedIndices.Contains(key.GroupIndex)

        ' A new command is returned every time, never Nothing, even when filtering empties both
        ' lists.
        Return New DrawOrderChangeCommand(
            _project,
            _oldOrder.Where(filterKey),
            _newOrder.Where(filterKey),
            Description)
    End Function

    Public Sub New(project As ProyectoGeom, oldOrder As IEnumerable(Of EntityKey), newOrder As IEnumerable(Of EntityKey), description As String)
        If project Is Nothing Then
            Throw New ArgumentNullException(NameOf(project))
        End If

        If oldOrder Is Nothing Then
            Throw New ArgumentNullException(NameOf(oldOrder))
        End If

        If newOrder Is Nothing Then
            Throw New ArgumentNullException(NameOf(newOrder))
        End If

        _project = project
        _oldOrder = oldOrder.ToList()
        _newOrder = newOrder.ToList()
        _description = description
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        _project.ApplyDrawOrder(_newOrder)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        _project.ApplyDrawOrder(_oldOrder)
    End Sub
End Class
