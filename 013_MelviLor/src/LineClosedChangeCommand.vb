' Changes whether a line group is closed. It stores the group's segments and closed flag for both
' states, so Execute and Undo each replace the segments and set the flag together. Instances come
' only from TryCreate, which checks the group, snapshots its current segments and asks the line
' collection to build segments for the new state. A failure is reported through a validation error
' rather than an exception. The command finds the group by index each time it is applied.
Imports GarmeRen

Public NotInheritable Class LineClosedChangeCommand
    Implements Global.MelviLor.ModeloGeometria.IEditCommand

    Private ReadOnly _project As MelviLor.ProyectoGeom
    ''' <summary>
    ''' Because the group is found by index, ApplyState checks the range and null slot again each
    ''' time it runs.
    ''' </summary>
    Private ReadOnly _groupIndex As Integer
    Private ReadOnly _oldClosed As Boolean
    Private ReadOnly _newClosed As Boolean
    Private ReadOnly _oldSegments As List(Of LineSegment)
    Private ReadOnly _newSegments As List(Of LineSegment)
    Private ReadOnly _description As String

    Private Sub New(project As MelviLor.ProyectoGeom,
                    groupIndex As Integer,
                    oldClosed As Boolean,
                    newClosed As Boolean,
                    oldSegments As IEnumerable(Of LineSegment),
                    newSegments As IEnumerable(Of LineSegment),
                    description As String)

        _project = project
        _groupIndex = groupIndex
        _oldClosed = oldClosed
        _newClosed = newClosed
        ' New List copies both sequences, so later changes to the caller's collections do not
        ' alter the stored states.
        _oldSegments = New List(Of LineSegment)(oldSegments)
        _newSegments = New List(Of LineSegment)(newSegments)
        _description = description
    End Sub

    Public ReadOnly Property Description As String Implements Global.MelviLor.ModeloGeometria.IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    ''' <summary>
    ''' Returns True with command left as Nothing when the group already has the requested state, so
    ''' callers must check command as well as the result.
    ''' </summary>
    Public Shared Function TryCreate(project As MelviLor.ProyectoGeom,
                                     groupIndex As Integer,
                                     newClosed As Boolean,
                                     description As String,
                                     ByRef command As LineClosedChangeCommand,
                                     ByRef validationError As LineGeometryValidationError) As Boolean

        ' Both outputs are reset first, so every return path leaves them with defined values.
        command = Nothing
        validationError = LineGeometryValidationError.None

        If project Is Nothing Then
            Throw New ArgumentNullException(NameOf(project))
        End If

        ' A bad index or a null slot returns False with Discontinuous; only a null project throws.
        If groupIndex < 0 OrElse groupIndex >= project.Lineas.Groups.Count Then
            validationError = LineGeometryValidationError.Discontinuous
            Return False
        End If

        Dim group = project.Lineas.Groups(groupIndex)
        If group Is Nothing Then
            validationError = LineGeometryValidationError.Discontinuous
            Return False
        End If

        Dim oldClosed = group.Closed
        If oldClosed = newClosed Then
            Return True
        End If

        ' The current segments are captured before the new ones are built, so Undo restores the
        ' exact previous geometry.
        Dim oldSegments = project.Lineas.GetSegmentsSnapshot(groupIndex)

        Dim newSegments As List(Of LineSegment) = Nothing
        ' On failure, validationError holds whatever this call reported and command is still
        ' Nothing.
        If Not project.Lineas.TryBuildSegmentsForClosedState(
            groupIndex,
            newClosed,
            newSegments,
            validationError,
            0.000001) Then
            Return False
        End If

        command = New LineClosedChangeCommand(
            project,
            groupIndex,
            oldClosed,
            newClosed,
            oldSegments,
            newSegments,
            description)

        Return True
    End Function

    Public Sub Execute() Implements Global.MelviLor.ModeloGeometria.IEditCommand.Execute
        ApplyState(_newSegments, _newClosed)
    End Sub

    Public Sub Undo() Implements Global.MelviLor.ModeloGeometria.IEditCommand.Undo
        ApplyState(_oldSegments, _oldClosed)
    End Sub

    Private Sub ApplyState(segments As IEnumerable(Of LineSegment), closed As Boolean)
        ' The group may have been removed since creation, so applying to a missing index or a null
        ' slot throws instead of writing.
        If _groupIndex < 0 OrElse _groupIndex >= _project.Lineas.Groups.Count Then
            Throw New InvalidOperationException("El grupo de líneas ya no existe.")
        End If

        Dim group = _project.Lineas.Groups(_groupIndex)
        If group Is Nothing Then
            Throw New InvalidOperationException("El grupo de líneas ya no existe.")
        End If

        ' The segments and the Closed flag are always written together, so the group never ends up
        ' with one state's geometry and the other state's flag.
        _project.Lineas.ReplaceSegmentsOfGroup(_groupIndex, segments)
        group.Closed = closed
    End Sub
End Class
