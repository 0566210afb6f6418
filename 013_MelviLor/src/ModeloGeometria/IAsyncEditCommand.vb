' Extends the edit-command contract with asynchronous execute and undo, each taking a cancellation
' token and returning a Task.
Imports System.Threading
Imports System.Threading.Tasks

Namespace ModeloGeometria
Public Interface IAsyncEditCommand
    Inherits IEditCommand
    Function ExecuteAsync(cancellationToken As CancellationToken) As Task
    Function UndoAsync(cancellationToken As CancellationToken) As Task
End Interface
End Namespace
