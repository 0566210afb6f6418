' Builds an undoable appearance change for one point group. The constructor validates the new
' settings, recomputes each member point's colour and data value from the chosen field and the
' optional numeric legend, and stores the group and point states from before and after. Execute
' and Undo both go through Apply, which writes one of those states onto the live group object and
' into the project's point list at the recorded positions. WithoutSectionProfiles defers building
' an equivalent command until it is replayed.
Imports MelviLor.ModeloGeometria
Imports GarmeRen
Imports System.Collections.Generic
Imports System.Text.Json

Public NotInheritable Class PointAppearanceCommand
	Implements IEditCommand, ISectionPropertyCommand
	Private ReadOnly _project As ProyectoGeom
	''' <summary>
	''' _group is the live object that is edited in place, while _before and _after are JSON clones,
	''' so later edits to the caller's settings object do not reach them.
	''' </summary>
	Private ReadOnly _group As PointGroup, _before, _after As PointGroup
	''' <summary>
	''' _indices holds the absolute positions in project.Puntos.Points of the group's points, in
	''' list order, and both point lists below are parallel to it.
	''' </summary>
	Private ReadOnly _index As Integer, _legend As LegendDefinition, _indices As New List(Of Integer)
	Private ReadOnly _beforePoints As New List(Of PointEntity), _afterPoints As New List(Of PointEntity)
	Private _Description As String

	Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
		Get
			Return True
		End Get
	End Property

	Public Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
		' The profiles argument is not consulted; the factory builds a fresh command from the
		' stored after settings and legend copy, so points are rescanned against the project state
		' at replay time instead of reusing the lists captured here.
		Return New RebasedSectionPropertyCommand(Function() New PointAppearanceCommand(_project, _index, _after, Description, _legend), Description)
	End Function

	Public ReadOnly Property Description As String Implements IEditCommand.Description
		Get
			Return _Description
		End Get
	End Property

	Public Sub New(project As ProyectoGeom, index As Integer, settings As PointGroup,
				description As String, Optional legend As LegendDefinition = Nothing)
		_project = project
		_group = project.Puntos.Groups(index)
		_index = index
		' Round-tripping through JSON keeps a private copy of the legend for a later replay.
		If legend IsNot Nothing Then _legend = JsonSerializer.Deserialize(Of LegendDefinition)(JsonSerializer.Serialize(legend))
		_before = Clone(_group)
		_after = Clone(settings)
		_Description = description
		' A group with no fields accepts any colour field name. Otherwise the name must match a
		' field, ignoring case, or be empty (the group colour).
		If _after.Fields.Count > 0 AndAlso Not String.IsNullOrEmpty(_after.ColorFieldName) AndAlso Not _after.Fields.Any(
				Function(f) String.Equals(f.Name, _after.ColorFieldName, StringComparison.OrdinalIgnoreCase)) Then
			' For a group with fields Au and Cu, a name of "au" passes and "Ag" reaches this
			' throw.
			Throw New ArgumentException("InvalidField")
		End If
		If legend IsNot Nothing AndAlso Not legend.IsNumeric Then
			Throw New ArgumentException("NumericLegendRequired")
		End If
		Dim fieldIndex = PointDisplay.FieldIndex(_after)
		Dim colors As RMFreeCore.Models.LegendColorLookup = If(legend Is Nothing, Nothing, New RMFreeCore.Models.LegendColorLookup(legend))
		For i = 0 To project.Puntos.Points.Count - 1
			Dim point = project.Puntos.Points(i)
			If point.GroupIndex <> index Then Continue For
			_indices.Add(i)
			_beforePoints.Add(point)
			Dim value = PointDisplay.Value(point, fieldIndex)
			' Colour is only recomputed when a legend was given; otherwise the point keeps its
			' stored ColorArgb.
			If colors IsNot Nothing Then point.ColorArgb = If(value.HasValue, colors.Numeric(value.Value), legend.NullColor)
			point.HasData = value.HasValue
			' With no value, GetValueOrDefault gives 0 and HasData is False; clamping to Single's
			' range before CSng keeps very large doubles at the finite Single bounds.
			point.DataValue = CSng(Clamp(value.GetValueOrDefault(), Single.MinValue, Single.MaxValue))
			_afterPoints.Add(point)
		Next
		' Statistics receives the after settings and the recomputed points before Execute ever
		' applies them.
		PointDisplay.Statistics(_after, _afterPoints)
	End Sub

	''' <summary>
	''' Only what System.Text.Json serializes, which is public properties by default, survives the
	''' copy.
	''' </summary>
	Public Shared Function Clone(group As PointGroup) As PointGroup
		Return JsonSerializer.Deserialize(Of PointGroup)(JsonSerializer.Serialize(group))
	End Function

	Public Sub Execute() Implements IEditCommand.Execute
		Apply(_after, _afterPoints)
	End Sub

	Public Sub Undo() Implements IEditCommand.Undo
		Apply(_before, _beforePoints)
	End Sub

	Private Sub Apply(settings As PointGroup, points As List(Of PointEntity))
		_group.ColorFieldName = settings.ColorFieldName
		_group.ColorLegendName = settings.ColorLegendName
		_group.UseGroupColor = settings.UseGroupColor
		_group.PointSize = settings.PointSize
		_group.MinimumPointSize = settings.MinimumPointSize
		_group.MaximumPointSize = settings.MaximumPointSize
		_group.RenderAsSpheres = settings.RenderAsSpheres
		_group.ScaleSizeByValue = settings.ScaleSizeByValue
		_group.LabelMode = settings.LabelMode
		_group.LabelFontSize = settings.LabelFontSize
		_group.LabelEvery = settings.LabelEvery
		_group.LabelDecimals = settings.LabelDecimals
		_group.HasData = settings.HasData
		_group.DataMin = settings.DataMin
		_group.DataMax = settings.DataMax
		_group.ColorFieldHasStatistics = settings.ColorFieldHasStatistics
		_group.ColorFieldMinimum = settings.ColorFieldMinimum
		_group.ColorFieldMaximum = settings.ColorFieldMaximum
		' Writes by stored position, so this relies on the point list keeping the same order and
		' length as when the command was built.
		For i = 0 To _indices.Count - 1 : _project.Puntos.Points(_indices(i)) = points(i) : Next
	End Sub
End Class
