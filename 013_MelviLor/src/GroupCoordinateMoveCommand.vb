' Undoable edit that applies a batch of coordinate changes through setter callbacks: Execute
' pushes each new point and Undo each old one, both walking the list in order.
Imports GarmeRen

Friend Class GroupCoordinateMoveCommand
    Implements ModeloGeometria.IEditCommand

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Each tuple is (setter, old point, new point).
    ''' </summary>
    Private ReadOnly _edits As List(Of (Action(Of Point3D), Point3D, Point3D))

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

    Public Sub New(project As ProyectoGeom,
                   edits As List(Of (Action(Of Point3D), Point3D, Point3D)),
                   description As String)
        _project = project
        _edits = edits
        _Description = description
    End Sub

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        For Each edit In _edits
            edit.Item1.Invoke(edit.Item3)
        Next
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        For Each edit In _edits
            edit.Item1.Invoke(edit.Item2)
        Next
    End Sub
End Class
