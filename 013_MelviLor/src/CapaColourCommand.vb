' Recolours every unit of a CapaGroup from one of its fields through a legend, as an undoable
' edit. The constructor computes both the current and the new colouring up front, with the colour
' field name, legend name and one ARGB value per unit. Execute and Undo then only write one of
' those two snapshots back, so no legend lookup happens at execution time.
Imports System.Globalization
Imports System.Text.Json
Imports GarmeRen
Imports MelviLor.ModeloGeometria

Public NotInheritable Class CapaColourCommand
    Implements IEditCommand, ISectionPropertyCommand

    Private ReadOnly _group As CapaGroup
    ''' <summary>
    ''' Snapshot of field name, legend name and per-unit colours taken at construction; Undo
    ''' restores it.
    ''' </summary>
    Private ReadOnly _before As (String, String, Integer())
    Private ReadOnly _after As (String, String, Integer())
    Private ReadOnly _legend As LegendDefinition

    Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
        Get
            Return True
        End Get
    End Property

    Public Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
        ' Ignores the profile set and hands over a factory that builds a new command from the
        ' stored field name, legend copy and description, so the colours are recomputed from the
        ' group as it is when the factory runs.
        Return New RebasedSectionPropertyCommand(Function() New CapaColourCommand(_group, _after.Item1, _legend, Description), Description)
    End Function

    Public Sub New(group As CapaGroup, fieldName As String, legend As LegendDefinition, description As String)
        _group = group
        _Description = description
        If legend IsNot Nothing Then
            ' A JSON round-trip yields a separate LegendDefinition instance, so later changes to
            ' the caller's legend object do not alter this command.
            _legend = JsonSerializer.Deserialize(Of LegendDefinition)(JsonSerializer.Serialize(legend))
        End If
        _before = (group.ColorFieldName, group.ColorLegendName, group.Units.Select(Function(u) u.ColorArgb).ToArray())
        Dim fieldIndex As Integer = group.GetFieldIndex(fieldName)
        ' An empty or null field name is accepted and means no colour field; only a non-empty name
        ' the group does not know is rejected.
        If Not String.IsNullOrEmpty(fieldName) AndAlso fieldIndex < 0 Then
            Throw New ArgumentException(NameOf(fieldName))
        End If
        ' Every unit starts with the group's ColorArgb; this stays the result when there is no
        ' legend or no field.
        Dim colours As Integer() = group.Units.Select(Function(u) group.ColorArgb).ToArray()
        If legend IsNot Nothing AndAlso fieldIndex >= 0 Then
            Dim numeric As Boolean = group.Fields(fieldIndex).DataType = BlockFieldType.Integer OrElse
                                     group.Fields(fieldIndex).DataType = BlockFieldType.Integer OrElse
                                     group.Fields(fieldIndex).DataType = BlockFieldType.[Double]
            If legend.IsNumeric AndAlso Not numeric Then
                Throw New ArgumentException("Numeric legend requires a numeric field.")
            End If
            Dim lookup As New RMFreeCore.Models.LegendColorLookup(legend)
            For i As Integer = 0 To group.Units.Count - 1
                Dim unit As CapaEntity = group.Units(i)
                ' A unit with fewer values than the field index counts as missing and gets the
                ' legend's NullColor.
                Dim value As Object = If(fieldIndex < unit.Values.Length, unit.Values(fieldIndex), Nothing)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    colours(i) = legend.NullColor
                ElseIf numeric Then
                    colours(i) = lookup.Numeric(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                Else
                    colours(i) = lookup.Text(Convert.ToString(value, CultureInfo.InvariantCulture))
                End If
            Next
        End If
        ' With no legend the stored legend name is the empty string.
        _after = (fieldName, If(legend?.Name, ""), colours)
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description

    Public Sub Execute() Implements IEditCommand.Execute
        Apply(_after)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Apply(_before)
    End Sub

    ''' <summary>
    ''' Indexes state.Item3 by unit position, so the group's unit count must match the count
    ''' captured at construction.
    ''' </summary>
    Private Sub Apply(state As (String, String, Integer()))
        _group.ColorFieldName = state.Item1
        _group.ColorLegendName = state.Item2
        For i As Integer = 0 To _group.Units.Count - 1
            _group.Units(i).ColorArgb = state.Item3(i)
        Next
    End Sub
End Class
