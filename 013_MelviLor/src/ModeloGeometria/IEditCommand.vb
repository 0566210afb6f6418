' Defines the undoable edit contract: Execute, Undo and a readable Description.
Namespace ModeloGeometria
Public Interface IEditCommand
    Sub Execute()
    Sub Undo()
    ReadOnly Property Description As String
End Interface
End Namespace
