' Wraps another edit command and, after running or reverting it, sets the Closed flag of one line
' group in the project, so a single undo step restores both the inner edit and that group's open
' or closed state.
Imports MelviLor.ModeloGeometria

Friend Class ElementLineEditCommand
    Implements MelviLor.ModeloGeometria.IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _inner As IEditCommand
    Private ReadOnly _group As Integer
    Private ReadOnly _before As Boolean
    Private ReadOnly _after As Boolean

    Public ReadOnly Property Description As String Implements MelviLor.ModeloGeometria.IEditCommand.Description

    Public Sub New(project As ProyectoGeom, inner As IEditCommand, group As Integer, before As Boolean, after As Boolean, description As String)
        _project = project
        _inner = inner
        _group = group
        _before = before
        _after = after
        _Description = description
    End Sub

    Public Sub Execute() Implements MelviLor.ModeloGeometria.IEditCommand.Execute
        _inner.Execute()
        ' Runs after the inner command, so this value wins even if the inner edit changed the
        ' flag.
        _project.Lineas.Groups(_group).Closed = _after
    End Sub

    Public Sub Undo() Implements MelviLor.ModeloGeometria.IEditCommand.Undo
        _inner.Undo()
        _project.Lineas.Groups(_group).Closed = _before
    End Sub
End Class
