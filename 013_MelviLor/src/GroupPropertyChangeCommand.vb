' Sets one property to a single new value across a chosen set of entity groups. The constructor
' captures each group's previous value through the getter, so Undo can restore a different value
' per group. Execute and Undo both write through the same setter delegate. For section replay it
' drops the changes aimed at profile groups and uses a private constructor that reuses the
' captured old values instead of reading them again.
Imports MelviLor.ModeloGeometria
Imports RMFreeCore.Localization
Imports GarmeRen

Public Class GroupPropertyChangeCommand(Of T)
    Implements IEditCommand, ISectionPropertyCommand

    ''' <summary>
    ''' Holds the group by reference, not by index, so each entry stays tied to that object even if
    ''' its position in the collection changes.
    ''' </summary>
    Private Class GroupChange
        Public Property Group As IEntityGroup
        Public Property OldValue As T
    End Class

    Private ReadOnly _changes As List(Of GroupChange)
    Private ReadOnly _setter As Action(Of IEntityGroup, T)
    Private ReadOnly _newValue As T
    Private ReadOnly _description As String

    Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Takes changes whose old values were already captured, so a filtered copy restores the values
    ''' from the original capture rather than the groups' current state.
    ''' </summary>
    Private Sub New(changes As IEnumerable(Of GroupChange), setter As Action(Of IEntityGroup, T), value As T, description As String)
        _changes = changes.ToList()
        _setter = setter
        _newValue = value
        _description = description
    End Sub

    Public Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
        ' Profile groups are matched by set membership; if every change targets a profile, Nothing
        ' is returned instead of an empty command.
        Dim filtered = _changes.Where(Function(change) Not profiles.Contains(change.Group)).ToList()
        If filtered.Count = 0 Then
            Return Nothing
        End If

        Return New GroupPropertyChangeCommand(Of T)(filtered, _setter, _newValue, Description)
    End Function

    Public Sub New(proj As ProyectoGeom,
                   groups As IList(Of IEntityGroup),
                   indices As IEnumerable(Of Integer),
                   getter As Func(Of IEntityGroup, T),
                   setter As Action(Of IEntityGroup, T),
                   newValue As T,
                   description As String)

        If proj Is Nothing Then
            Throw New ArgumentNullException(NameOf(proj))
        End If

        If groups Is Nothing Then
            Throw New ArgumentNullException(NameOf(groups))
        End If

        If indices Is Nothing Then
            Throw New ArgumentNullException(NameOf(indices))
        End If

        If getter Is Nothing Then
            Throw New ArgumentNullException(NameOf(getter))
        End If

        If setter Is Nothing Then
            Throw New ArgumentNullException(NameOf(setter))
        End If

        _setter = setter
        _newValue = newValue
        _description = description
        _changes = New List(Of GroupChange)()

        ' Distinct keeps repeated indices from creating duplicate entries, so indices {2, 2, 5}
        ' give entries for groups 2 and 5. An out-of-range index throws with a localized message,
        ' and a null slot is skipped without error.
        For Each index In indices.Distinct()
            If index < 0 OrElse index >= groups.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(indices), LocalizationService.T("EditCommands", "Error.InvalidGroupIndex", index))
            End If

            Dim group = groups(index)
            If group Is Nothing Then
                Continue For
            End If

            ' The old value is read here, so the command must be built before the property is
            ' changed, or Undo would restore the new value.
            _changes.Add(New GroupChange() With {
                .Group = group,
                .OldValue = getter(group)
            })
        Next
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        ' Each entry gets the same _newValue, in the order the distinct indices were first seen.
        For Each change In _changes
            _setter(change.Group, _newValue)
        Next
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        For Each change In _changes
            _setter(change.Group, change.OldValue)
        Next
    End Sub
End Class
