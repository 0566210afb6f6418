' Undoable edit that applies a prepared list of colour changes to assay values and restores the
' old colours on Undo. The constructor copies every entry into a new ColorChange, so later edits
' to the caller's objects do not alter the command. Entries that are null or have no target are
' dropped, and a null list throws.
Imports GarmeRen

Public Class SondeoLegendColorCommand
    Implements ModeloGeometria.IEditCommand

    'Cambios de color individuales
    Public Class ColorChange
        Public Property Target As SondeoAssayValue
        Public Property OldColor As Integer
        Public Property NewColor As Integer
    End Class

    Private ReadOnly _changes As List(Of ColorChange)
    Private ReadOnly _description As String

    Public Sub New(changes As IEnumerable(Of ColorChange), description As String)
        If changes Is Nothing Then Throw New ArgumentNullException("changes")

        _changes = changes.
            Where(Function(change) change IsNot Nothing AndAlso
                                   change.Target IsNot Nothing).
            Select(Function(change) New ColorChange() With {
            .Target = change.Target,
            .OldColor = change.OldColor,
            .NewColor = change.NewColor
        }).ToList()

        _description = description
    End Sub

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        ' If the same target appears twice, the later entry's colour is the one left in place, in
        ' Execute and Undo alike.
        For Each change In _changes
            change.Target.ColorArgb = change.NewColor
        Next
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        For Each change In _changes
            change.Target.ColorArgb = change.OldColor
        Next
    End Sub

End Class
