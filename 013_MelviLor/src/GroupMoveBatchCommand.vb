' Wraps several edit commands into one undoable step whose children run through a CompositeCommand
' built with the same description.
Imports GarmeRen

Friend Class GroupMoveBatchCommand
    Implements ModeloGeometria.IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _commands As CompositeCommand

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

    Public Sub New(project As ProyectoGeom,
                   commands As IEnumerable(Of ModeloGeometria.IEditCommand),
                   description As String)
        _project = project
        _commands = New CompositeCommand(commands, description)
        _Description = description
    End Sub

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        _commands.Execute()
        ' Bounds are recalculated after both Execute and Undo, so they follow the geometry
        ' whichever way it moved.
        _project.RecalcularLimites3D()
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        _commands.Undo()
        _project.RecalcularLimites3D()
    End Sub
End Class
