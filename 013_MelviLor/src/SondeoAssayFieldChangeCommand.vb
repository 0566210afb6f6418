' Undoable change of which assay field colours one side of a sondeo group's display, with the
' resulting per-value colours worked out once in the constructor. The constructor snapshots that
' side's current settings and legacy field name, keeps the new settings, and records a ColorChange
' for each assay value whose legend colour differs from its stored one. Execute writes the new
' settings, legacy name and colours. Undo writes back the snapshots and old colours. Both only
' assign stored values and recompute nothing.
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Public Class SondeoAssayFieldChangeCommand
    Implements IEditCommand

    Private ReadOnly _group As SondeoGroup
    Private ReadOnly _useRightDisplay As Boolean
    Private ReadOnly _oldSettings As SondeoAssayDisplaySettings
    Private ReadOnly _newSettings As SondeoAssayDisplaySettings
    Private ReadOnly _oldLegacyFieldName As String
    Private ReadOnly _newLegacyFieldName As String

    ''' <summary>
    ''' Filled only in the constructor, with just the values whose colour actually changes, so
    ''' Execute and Undo leave every other value untouched.
    ''' </summary>
    Private ReadOnly _changes As New List(Of ColorChange)()
    Private ReadOnly _description As String

    Public Sub New(ByVal project As ProyectoGeom,
                   ByVal groupIndex As Integer,
                   ByVal useRightDisplay As Boolean,
                   ByVal newSettings As SondeoAssayDisplaySettings,
                   ByVal legend As LegendDefinition,
                   ByVal description As String)
        If project Is Nothing Then Throw New ArgumentNullException("project")
        If project.Sondeos Is Nothing Then
            Throw New InvalidOperationException("El proyecto no contiene un administrador de sondeos.")
        End If

        ' The same index is later passed to GetSondeosOfGroup to find this group's sondeos, so it
        ' must address an existing group.
        If groupIndex < 0 OrElse groupIndex >= project.Sondeos.Groups.Count Then
            Throw New ArgumentOutOfRangeException("groupIndex")
        End If
        If newSettings Is Nothing Then Throw New ArgumentNullException("newSettings")

        _group = project.Sondeos.Groups(groupIndex)
        ' Called before RightAssayDisplay or LeftAssayDisplay is read and cloned below; Execute
        ' and Undo repeat it before they use those settings.
        _group.EnsureAssayDisplaySettings()

        _useRightDisplay = useRightDisplay
        _description = If(description, "")

        ' The right display pairs with ColorFieldName1 and the left with ColorFieldName2. Execute
        ' and Undo use the same pairing, so a change here must be made in all three places.
        If useRightDisplay Then
            _oldSettings = _group.RightAssayDisplay.Clone()
            _oldLegacyFieldName = If(_group.ColorFieldName1, "")
        Else
            _oldSettings = _group.LeftAssayDisplay.Clone()
            _oldLegacyFieldName = If(_group.ColorFieldName2, "")
        End If

        _newSettings = newSettings.Clone()
        _newLegacyFieldName = If(_newSettings.FieldName, "")

        ' Construir cambios de color si hay leyenda válida y campo definido
        If _newSettings.Enabled AndAlso Not String.IsNullOrWhiteSpace(_newSettings.FieldName) AndAlso legend IsNot Nothing Then
            ' Field names match case-insensitively. The index found is compared with each value's
            ' FieldIndex, so it is a position in AssayFields.
            Dim fieldIndex = _group.AssayFields.FindIndex(Function([field]) [field] IsNot Nothing AndAlso
                                                         String.Equals([field].Name, _newSettings.FieldName, StringComparison.OrdinalIgnoreCase))
            If fieldIndex >= 0 Then
                For Each sondeo In project.Sondeos.GetSondeosOfGroup(groupIndex)
                    If sondeo Is Nothing OrElse sondeo.Assays Is Nothing Then Continue For
                    For Each multiInterval In sondeo.Assays
                        If multiInterval Is Nothing OrElse multiInterval.Valores Is Nothing Then Continue For
                        ' In each interval, only the first value carrying that field index is
                        ' recoloured, and null entries are skipped.
                        Dim value = multiInterval.Valores.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso
                                                                    candidate.FieldIndex = fieldIndex)
                        If value Is Nothing Then Continue For
                        ' The colour is computed now from the legend passed in; the command does
                        ' not keep the legend, so later edits to it have no effect here.
                        Dim newColor = GetLegendColor(value.Value, legend)
                        ' Equal colours stay out of the change list. If nothing differs, Execute
                        ' still applies the settings and the legacy name.
                        If value.ColorArgb = newColor Then Continue For
                        _changes.Add(New ColorChange() With {
                            .Target = value,
                            .OldColor = value.ColorArgb,
                            .NewColor = newColor
                        })
                    Next
                Next
            End If
        End If
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _description
        End Get
    End Property

    Public Sub Execute() Implements IEditCommand.Execute
        _group.EnsureAssayDisplaySettings()

        If _useRightDisplay Then
            _group.RightAssayDisplay.CopyFrom(_newSettings)
            _group.ColorFieldName1 = _newLegacyFieldName
        Else
            _group.LeftAssayDisplay.CopyFrom(_newSettings)
            _group.ColorFieldName2 = _newLegacyFieldName
        End If

        For Each change In _changes
            change.Target.ColorArgb = change.NewColor
        Next
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        _group.EnsureAssayDisplaySettings()

        If _useRightDisplay Then
            _group.RightAssayDisplay.CopyFrom(_oldSettings)
            _group.ColorFieldName1 = _oldLegacyFieldName
        Else
            _group.LeftAssayDisplay.CopyFrom(_oldSettings)
            _group.ColorFieldName2 = _oldLegacyFieldName
        End If

        ' Restores the colour each target had when the command was built, not the colour it had
        ' when Execute last ran.
        For Each change In _changes
            change.Target.ColorArgb = change.OldColor
        Next
    End Sub

    ''' <summary>
    ''' Applies the legend directly. A categorical legend matches by case-insensitive text, and a
    ''' numeric legend uses the first item whose MinValue is at or below the parsed value.
    ''' </summary>
    Private Shared Function GetLegendColor(ByVal value As Object, ByVal legend As LegendDefinition) As Integer
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return legend.NullColor
        End If

        ' Same lookup as SondeoAssayColorResolver: numeric text is parsed with the invariant
        ' culture, then the current one, then with invariant thousands separators. Text that does
        ' not parse gives NullColor.
        If Not legend.IsNumeric Then
            Dim svalue = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Dim item = legend.Items.FirstOrDefault(Function(candidate) String.Equals(candidate.ExactValue, svalue, StringComparison.OrdinalIgnoreCase))
            Return If(item Is Nothing, legend.NullColor, item.ColorArgb)
        End If

        Dim numericValue As Double
        ' For "1,234", the two Float passes reject the comma unless the current culture uses it as
        ' the decimal separator, which gives 1.234. Otherwise the last pass, which adds
        ' AllowThousands, gives 1234.
        If Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numericValue) AndAlso
           Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, numericValue) AndAlso
           Not Double.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture),
                               Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or
                               Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint Or
                               Globalization.NumberStyles.AllowThousands Or Globalization.NumberStyles.AllowExponent,
                               Globalization.CultureInfo.InvariantCulture, numericValue) Then
            Return legend.NullColor
        End If

        ' With items ordered 100, 50, 0, a value of 75 takes the 50 item; a value below every
        ' MinValue gives NullColor.
        Dim numericItem = legend.Items.FirstOrDefault(Function(candidate) numericValue >= candidate.MinValue)
        Return If(numericItem Is Nothing, legend.NullColor, numericItem.ColorArgb)
    End Function

    Private Class ColorChange
        Public Property Target As SondeoAssayValue
        Public Property OldColor As Integer
        Public Property NewColor As Integer
    End Class
End Class
