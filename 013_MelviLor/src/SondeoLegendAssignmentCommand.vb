' Undoable edit that switches the legend of one side's assay display in a group and recolours the
' assay values of the displayed field to match. TryCreate does all the work up front: it checks
' the input, finds the displayed field's index, walks every interval of every sondeo in the group,
' computes each value's colour with GetLegendColor and records only the values whose colour would
' change. Execute and Undo then replay the recorded legend names and colours on the same group and
' value objects. They also move overlay visibility between the two legend names through
' ProjectLegendUsageService, in opposite directions.
Imports GarmeRen

Public Class SondeoLegendAssignmentCommand
    Implements ModeloGeometria.IEditCommand

    ''' <summary>
    ''' One recorded value together with its colour before and after the assignment.
    ''' </summary>
    Private Class ColorChange
        Public Property Target As SondeoAssayValue
        Public Property OldColor As Integer
        Public Property NewColor As Integer
    End Class

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _group As SondeoGroup
    Private ReadOnly _useRightDisplay As Boolean
    Private ReadOnly _oldLegendName As String
    Private ReadOnly _newLegendName As String
    ''' <summary>
    ''' Kept apart from the old display legend name because Undo puts the legacy property back to
    ''' its own earlier value, while Execute writes the new name into both.
    ''' </summary>
    Private ReadOnly _oldLegacyLegendName As String
    Private ReadOnly _changes As List(Of ColorChange)
    Private ReadOnly _description As String

    ''' <summary>
    ''' Null names and descriptions become empty strings, and null changes or changes without a
    ''' target are dropped before the list is stored.
    ''' </summary>
    Private Sub New(project As ProyectoGeom, group As SondeoGroup,
                    useRightDisplay As Boolean,
                    oldLegendName As String, newLegendName As String,
                    oldLegacyLegendName As String,
                    changes As IEnumerable(Of ColorChange),
                    description As String)
        _project = project
        _group = group
        _useRightDisplay = useRightDisplay
        _oldLegendName = If(oldLegendName, "")
        _newLegendName = If(newLegendName, "")
        _oldLegacyLegendName = If(oldLegacyLegendName, "")
        _changes = (If(changes, Enumerable.Empty(Of ColorChange)()).
            Where(Function(change) change IsNot Nothing AndAlso change.Target IsNot Nothing).
            ToList())
        _description = If(description, "")
    End Sub

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        ' Called first so the display settings objects exist before their LegendName is set.
        _group.EnsureAssayDisplaySettings()

        ' The right display pairs with ColorLegendName1 and the left with ColorLegendName2, the
        ' same pairing TryCreate uses when it reads the old legacy name.
        If _useRightDisplay Then
            _group.RightAssayDisplay.LegendName = _newLegendName
            _group.ColorLegendName1 = _newLegendName
        Else
            _group.LeftAssayDisplay.LegendName = _newLegendName
            _group.ColorLegendName2 = _newLegendName
        End If

        For Each change In _changes
            change.Target.ColorArgb = change.NewColor
        Next

        ProjectLegendUsageService.TransferOverlayVisibility(_project, _oldLegendName, _newLegendName)
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        _group.EnsureAssayDisplaySettings()

        If _useRightDisplay Then
            _group.RightAssayDisplay.LegendName = _oldLegendName
            _group.ColorLegendName1 = _oldLegacyLegendName
        Else
            _group.LeftAssayDisplay.LegendName = _oldLegendName
            _group.ColorLegendName2 = _oldLegacyLegendName
        End If

        For Each change In _changes
            change.Target.ColorArgb = change.OldColor
        Next

        ProjectLegendUsageService.TransferOverlayVisibility(_project, _newLegendName, _oldLegendName)
    End Sub

    ''' <summary>
    ''' Returns False when the input is unusable, True with a command when something changes, and
    ''' True with command left Nothing when the legend name and all colours already match, so
    ''' callers must check command as well as the result.
    ''' </summary>
    Public Shared Function TryCreate(project As ProyectoGeom,
                                     groupIndex As Integer,
                                     useRightDisplay As Boolean,
                                     legendName As String,
                                     legend As LegendDefinition,
                                     description As String,
                                     ByRef command As SondeoLegendAssignmentCommand) As Boolean
        command = Nothing
        If project Is Nothing OrElse project.Sondeos Is Nothing OrElse legend Is Nothing Then
            Return False
        End If

        If groupIndex < 0 OrElse groupIndex >= project.Sondeos.Groups.Count Then
            Return False
        End If

        Dim group = project.Sondeos.Groups(groupIndex)
        group.EnsureAssayDisplaySettings()
        Dim display = If(useRightDisplay, group.RightAssayDisplay, group.LeftAssayDisplay)
        Dim oldLegacy = If(useRightDisplay, group.ColorLegendName1, group.ColorLegendName2)
        ' The display's field name is trimmed; a missing or blank name means there is no field to
        ' recolour.
        Dim fieldName = If(display.FieldName, "").Trim()
        If fieldName = "" Then Return False

        ' The field is matched by name ignoring case, and its position becomes the index used to
        ' pick values from each interval.
        Dim fieldIndex = group.AssayFields.FindIndex(Function(field) _
            field IsNot Nothing AndAlso
            String.Equals(field.Name, fieldName, StringComparison.OrdinalIgnoreCase))
        If fieldIndex < 0 Then Return False

        Dim normalizedLegendName = If(legendName, "").Trim()
        Dim changes As New List(Of ColorChange)()

        For Each sondeo In project.Sondeos.GetSondeosOfGroup(groupIndex)
            If sondeo Is Nothing OrElse sondeo.Assays Is Nothing Then
                Continue For
            End If

            For Each interval In sondeo.Assays
                If interval Is Nothing OrElse interval.Valores Is Nothing Then
                    Continue For
                End If

                ' Only the first value carrying that field index is taken from each interval;
                ' intervals with none are skipped.
                Dim value = interval.Valores.FirstOrDefault(
                    Function(candidate) candidate IsNot Nothing AndAlso
                                        candidate.FieldIndex = fieldIndex)
                If value Is Nothing Then
                    Continue For
                End If

                Dim newColor = GetLegendColor(value.Value, legend)
                ' Values whose colour is already right are left out, so Execute and Undo touch
                ' only what changed.
                If value.ColorArgb <> newColor Then
                    changes.Add(New ColorChange() With {
                        .Target = value,
                        .OldColor = value.ColorArgb,
                        .NewColor = newColor
                    })
                End If
            Next
        Next

        Dim oldLegendName = If(display.LegendName, "")
        ' The stored name is compared ordinally and untrimmed against the trimmed new name, so a
        ' stored "Cu " versus "Cu" still produces a command.
        If String.Equals(oldLegendName, normalizedLegendName, StringComparison.Ordinal) AndAlso
           changes.Count = 0 Then
            Return True
        End If

        command = New SondeoLegendAssignmentCommand(
            project, group, useRightDisplay,
            oldLegendName, normalizedLegendName, oldLegacy,
            changes, description)
        Return True
    End Function

    ''' <summary>
    ''' Null and DBNull map to NullColor. For a non-numeric legend the value's invariant string must
    ''' equal an item's ExactValue, and the first such item wins; no match also gives NullColor.
    ''' </summary>
    Private Shared Function GetLegendColor(value As Object, legend As LegendDefinition) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return legend.NullColor
        End If

        If Not legend.IsNumeric Then
            Dim exactValue = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Dim item = legend.Items.FirstOrDefault(
                Function(candidate) candidate.ExactValue = exactValue)
            Return If(item IsNot Nothing, item.ColorArgb, legend.NullColor)
        End If

        Dim numericValue As Double
        ' Three parses are tried in turn: invariant Float, current-culture Float, then invariant
        ' with thousands separators, so "1,234.5" fails the first and is read as 1234.5 by the
        ' last. Text none of them accept gets NullColor.
        If Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numericValue) AndAlso
           Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, numericValue) AndAlso
           Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture),
                               Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands,
                               Globalization.CultureInfo.InvariantCulture,
                               numericValue) Then
            Return legend.NullColor
        End If

        ' Takes the first item whose MinValue is at or below the value, so the result follows item
        ' order; with thresholds 10, 5 and 0 in that order, 7 matches the 5 item. A value below
        ' every threshold, or NaN, gets NullColor.
        Dim matchedItem = legend.Items.FirstOrDefault(
            Function(candidate) numericValue >= candidate.MinValue)
        Return If(matchedItem IsNot Nothing, matchedItem.ColorArgb, legend.NullColor)
    End Function

End Class
