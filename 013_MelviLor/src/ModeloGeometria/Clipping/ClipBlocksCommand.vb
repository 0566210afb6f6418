' Swaps the project's whole block list between a before and an after snapshot for a clipping edit,
' optionally swapping one block group's field definitions as well. Execute and Undo follow the
' same path. If a field group was given, its fields are replaced and its colour-statistics flag
' cleared. The block list is then replaced, every group's start and count are rebuilt from each
' block's GroupIndex, and the project's 3D bounds are recalculated last.
Imports System.Text.Json
Imports GarmeRen

Namespace ModeloGeometria.Clipping
Public Class ClipBlocksCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _before As List(Of BlockEntity)
    Private ReadOnly _after As List(Of BlockEntity)
    Private ReadOnly _fieldGroup As BlockGroup  ' optional: group whose fields are replaced on execute and undo
    Private ReadOnly _beforeFields As List(Of BlockFieldDef)
    Private ReadOnly _afterFields As List(Of BlockFieldDef)

    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public Sub New(project As ProyectoGeom,
                   beforeBlocks As IEnumerable(Of BlockEntity),
                   afterBlocks As IEnumerable(Of BlockEntity),
                   description As String,
                   Optional fieldGroup As BlockGroup = Nothing,
                   Optional beforeFields As List(Of BlockFieldDef) = Nothing,
                   Optional afterFields As List(Of BlockFieldDef) = Nothing)
        _project = project
        ' ToList fixes the snapshots at construction, so later changes to the passed sequences do
        ' not reach the command, though the block objects are shared.
        _before = beforeBlocks.ToList()
        _after = afterBlocks.ToList()
        _Description = description
        _fieldGroup = fieldGroup
        _beforeFields = beforeFields
        _afterFields = afterFields
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        If _fieldGroup IsNot Nothing Then
            _fieldGroup.Fields = CloneFields(_afterFields)
            _fieldGroup.ColorFieldHasStatistics = False
        End If
        ApplyBlocks(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        If _fieldGroup IsNot Nothing Then
            _fieldGroup.Fields = CloneFields(_beforeFields)
            _fieldGroup.ColorFieldHasStatistics = False
        End If
        ApplyBlocks(_before)
    End Sub

    Private Shared Function CloneFields(fields As List(Of BlockFieldDef)) As List(Of BlockFieldDef)
        ' A JSON round trip gives the group freshly built field objects each time, so edits to the
        ' group's fields cannot alter the stored snapshot that a later Execute or Undo reapplies.
        Dim json = JsonSerializer.Serialize(fields)
        Return JsonSerializer.Deserialize(Of List(Of BlockFieldDef))(json)
    End Function

    Private Sub ApplyBlocks(source As List(Of BlockEntity))
        Dim mgr = _project.Bloques
        ' A copy of the snapshot is installed, so later edits to the manager's list leave the
        ' stored snapshot unchanged.
        mgr.Blocks = New List(Of BlockEntity)(source)

        ' Reset all group index ranges
        For Each g In mgr.Groups
            g.StartIndex = 0
            g.Count = 0
        Next

        ' Rebuild group index ranges from block-level GroupIndex values
        For i As Integer = 0 To mgr.Blocks.Count - 1
            Dim gi = mgr.Blocks(i).GroupIndex
            If gi >= 0 AndAlso gi < mgr.Groups.Count Then
                Dim g = mgr.Groups(gi)
                If g.Count = 0 Then g.StartIndex = i
                g.Count += 1
            End If
        Next

        _project.RecalcularLimites3D()
    End Sub


End Class
End Namespace
