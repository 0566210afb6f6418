' Swaps the geometry of clipped groups between the before and after states held in each
' CapaClipResult. Execute applies the after state and Undo the before state, both through Apply,
' which by default ends by recalculating the project's 3D bounds.
Imports GarmeRen

Namespace ModeloGeometria.Clipping
''' <summary>
''' Atomic operation: replaces the vertices and units of one or more groups.
''' </summary>
Public NotInheritable Class ClipCapasCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _changes As List(Of GeometryClipService.CapaClipResult)

    Private Name As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return Name
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   changes As List(Of GeometryClipService.CapaClipResult),
                   description As String)
        _project = project
        _changes = changes
        Name = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        Apply(after:=True)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Apply(after:=False)
    End Sub

    Friend Sub Apply(after As Boolean, Optional updateBounds As Boolean = True)
        For Each change In _changes
            ' New lists are installed, so later edits to a group never alter the stored before or
            ' after lists.
            change.Group.Vertices = New List(Of CapaVertex)(If(after, change.AfterVertices, change.BeforeVertices))
            change.Group.Units = New List(Of CapaEntity)(If(after, change.AfterUnits, change.BeforeUnits))
        Next
        ' With updateBounds False, the project's 3D bounds are left as they were and recalculating
        ' them falls to the caller.
        If updateBounds Then _project.RecalcularLimites3D()
    End Sub

End Class
End Namespace
