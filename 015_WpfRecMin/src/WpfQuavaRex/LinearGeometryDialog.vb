' Builds a parameter window for track geometry: numeric boxes, a section choice, generation
' options, slope direction and mode, colour swatches and a scaled preview of the cross-section.
' Every edit goes through InputChanged, which adjusts which controls are enabled, reads and
' validates the whole form with TryReadParameters, redraws the preview and raises
' ParametersChanged. The last accepted parameter set is kept in _lastValid and is used as the
' fallback for fields the current section ignores. It is also saved to the preferences when the
' window closes. A host can lock the form with SetBusy, show results with ShowDrawingInformation
' and react to DrawRequested.
Imports WpfRecMin
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports OreControl
Imports GalvaRo.Lines
Imports RMFreeCore.Localization


Namespace Global.WpfQuavaRex
''' <summary>
''' Dialog used to generate the useful lines and surfaces for tracks (geometry parameterization)
''' </summary>
Public Class LinearGeometryDialog
	Inherits ParameterWindow

	''' <summary>
	''' it is triggered everytime any parameter is changed and new values are produced.
	''' </summary>
	Public Event ParametersChanged(parameters As LinearGeometryParameters)
	''' <summary>
	''' it is triggered everyTime a draw is requested.
	''' </summary>
	Public Event DrawRequested()

	''' <summary>
	''' Looks up a localized text in the "LinearGeometry" group, formatting it with the given
	''' arguments.
	''' </summary>
	Public Shared Function T(ByVal key As String, ParamArray args() As Object) As String
		Return LocalizationService.T("LinearGeometry", key, args)
	End Function

	''' <summary>
	''' Numeric text boxes keyed by the same names used as localization keys and as keys in
	''' TryReadParameters.
	''' </summary>
	Private ReadOnly _inputs As New Dictionary(Of String, TextBox)
	''' <summary>
	''' Labels and boxes of Height and RoofRadius, which are shown only for the Gallery section
	''' (index 3).
	''' </summary>
	Private ReadOnly _galleryFields As New List(Of UIElement)
	Private ReadOnly _section As New ComboBox With {
		.Foreground = Brushes.Black,
		.Background = Brushes.White
	}
	Private ReadOnly _axis As New CheckBox
	Private ReadOnly _surface As New CheckBox
	Private ReadOnly _triangles As New CheckBox
	Private ReadOnly _vertical As New CheckBox
	Private ReadOnly _closeEnds As New CheckBox
	Private ReadOnly _up As New RadioButton With {.GroupName = "Direction"}
	Private ReadOnly _down As New RadioButton With {.GroupName = "Direction"}
	Private ReadOnly _modes As RadioButton() =
		{New RadioButton With {.GroupName = "SlopeMode"},
		 New RadioButton With {.GroupName = "SlopeMode"},
		 New RadioButton With {.GroupName = "SlopeMode"}}
	Private ReadOnly _preview As New Canvas With {
		.Width = 300,
		.Height = 180,
		.Background = New SolidColorBrush(Color.FromRgb(15, 30, 55)),
		.Margin = New Thickness(0, 8, 0, 8)
	}
	Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
	Private ReadOnly _drawingInformation As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 12, .LineHeight = 22}
	Private ReadOnly _drawingInformationPanel As New Border With {
		.Visibility = Visibility.Collapsed,
		.BorderBrush = Brushes.DodgerBlue,
		.BorderThickness = New Thickness(3, 1, 1, 1),
		.CornerRadius = New CornerRadius(4),
		.Padding = New Thickness(10, 6, 10, 6),
		.Margin = New Thickness(12, 10, 12, 0)
	}
	Private ReadOnly _draw As New Button With {.Padding = New Thickness(6), .Margin = New Thickness(3)}
	Private ReadOnly _close As New Button With {.Padding = New Thickness(6), .Margin = New Thickness(3)}
	Private ReadOnly _preferences As LinearGeometryPreferences
	''' <summary>
	''' Most recent parameters that passed Validate; seeds the form, fills ignored fields and is
	''' what Remember saves.
	''' </summary>
	Private _lastValid As LinearGeometryParameters
	''' <summary>
	''' True while the constructor builds the form, so handlers fired by initial assignments do not
	''' read or draw a half-built form.
	''' </summary>
	Private _loading As Boolean = True
	''' <summary>
	''' Set by SetBusy; while true, the file and colour actions do nothing and InputChanged keeps
	''' controls disabled.
	''' </summary>
	Private _busy As Boolean
	Private ReadOnly _customFile As New Button With {.Margin = New Thickness(0, 6, 0, 0), .Padding = New Thickness(4)}
	Private ReadOnly _surfaceColor As New Button With {.Width = 22, .Height = 22, .Margin = New Thickness(8, 4, 0, 0)}
	Private ReadOnly _triangleColor As New Button With {.Width = 22, .Height = 22, .Margin = New Thickness(8, 4, 0, 0)}
	''' <summary>
	''' Colours as packed ARGB integers; only the RGB part reaches the swatches and the preview.
	''' </summary>
	Private _surfaceArgb As Integer
	Private _triangleArgb As Integer
	''' <summary>
	''' Points, closed flag, file path and name of the custom profile currently in use, copied into
	''' every parameter set.
	''' </summary>
	Private _customPoints As List(Of SectionPoint)
	Private _customClosed As Boolean
	Private _customPath As String
	Private _customName As String
	Private ReadOnly _customChoice As New ComboBox With {
		.Foreground = Brushes.Black,
		.Background = Brushes.White,
		.Margin = New Thickness(0, 4, 0, 0),
		.DisplayMemberPath = NameOf(LinearSectionProfile.Name)
	}
	''' <summary>
	''' Profiles offered by _customChoice; replaced as a whole when a new section file is opened.
	''' </summary>
	Private _customProfiles As New List(Of LinearSectionProfile)

	Public Sub New(Optional preferences As LinearGeometryPreferences = Nothing)
		_preferences = If(preferences, New LinearGeometryPreferences(Nothing))
		_lastValid = _preferences.GetParameters
		' Colours saved by ChooseColor under "Surface" and "Triangles" are read here, with the
		' preferred parameters as the fallback.
		_surfaceArgb = ModelColors.Read("Surface", _lastValid.SurfaceColorArgb)
		_triangleArgb = ModelColors.Read("Triangles", _lastValid.TriangleColorArgb)
		_customPoints = If(_lastValid.CustomProfile, New List(Of SectionPoint))
		_customClosed = _lastValid.CustomProfileClosed
		_customPath = _lastValid.CustomProfileFile
		_customName = _lastValid.CustomProfileName
		Localize(Me, TitleProperty, "LinearGeometry", "Title")
		Width = 370
		MinWidth = 340
        SizeToContent = SizeToContent.Height
        ''We should limit the height and the width to the WorkingArea adjusting to windows screens
        Dim workArea = System.Windows.SystemParameters.WorkArea
		' Caps the height so a tall form scrolls inside the ScrollViewer instead of growing past
		' the screen.
		MaxHeight = workArea.Height - 40  '' 40 = screen margin
		ResizeMode = ResizeMode.CanResizeWithGrip
		WindowStartupLocation = WindowStartupLocation.CenterOwner
		ShowInTaskbar = False
		Resources("AppBackgroundBrush") = Brushes.White
		Resources("AppForegroundBrush") = Brushes.Black
		SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
		SetResourceReference(ForegroundProperty, "AppForegroundBrush")

		Dim form As New StackPanel With {.Margin = New Thickness(12)}
		Dim data As New Grid
		data.ColumnDefinitions.Add(New ColumnDefinition)
		data.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(95)})
		' Order must match the values array below; each name is the label key, the dictionary key
		' in _inputs and the key TryReadParameters reads.
		Dim names = {"StraightSlope", "CurveSlope", "MinimumSlope", "Width", "TurnRadius", "CurveQuality", "Height", "RoofRadius", "AxisToFloor"}
		Dim values = {
			_lastValid.StraightSlope,
			_lastValid.CurveSlope,
			_lastValid.MinimumSlope,
			_lastValid.Width,
			_lastValid.TurnRadius,
			_lastValid.CurveQuality,
			_lastValid.Height,
			_lastValid.RoofRadius,
			_lastValid.AxisToFloor
		}
		For i = 0 To names.Length - 1
			data.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
			Dim label = Localized(New TextBlock With {.Text = T(names(i)), .Margin = New Thickness(0, 4, 5, 4), .VerticalAlignment = VerticalAlignment.Center}, TextBlock.TextProperty, "LinearGeometry", names(i))
			label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
			Dim box As New TextBox With {
				.Text = values(i).ToString("G", CultureInfo.CurrentCulture),
				.Foreground = Brushes.Black,
				.Background = Brushes.White,
				.Padding = New Thickness(3),
				.Margin = New Thickness(0, 3, 0, 3)
			}
			Grid.SetRow(label, i)
			Grid.SetRow(box, i)
			Grid.SetColumn(box, 1)
			data.Children.Add(label)
			data.Children.Add(box)
			_inputs.Add(names(i), box)
			If names(i) = "Height" OrElse names(i) = "RoofRadius" Then
				_galleryFields.Add(label)
				_galleryFields.Add(box)
			End If
			' Every box reacts to typing, so the preview and ParametersChanged follow each
			' keystroke that yields valid values.
			AddHandler box.TextChanged, AddressOf InputChanged
		Next
        form.Children.Add(data)

		Dim sectionLabel = Localized(New TextBlock With {.Text = T("Section"), .Margin = New Thickness(0, 8, 0, 4)}, TextBlock.TextProperty, "LinearGeometry", "Section")
		sectionLabel.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        form.Children.Add(sectionLabel)
		' Item order defines the section index used everywhere: 0 Plane, 1 Circular, 2 Square, 3
		' Gallery, 4 Custom.
		For Each itemName In {"Plane", "Circular", "Square", "Gallery", "Custom"}
			_section.Items.Add(LocalizedChoice("LinearGeometry", itemName))
		Next
		' Set before SectionChanged is attached further down, so restoring the saved section does
		' not open the file dialog.
		_section.SelectedIndex = _lastValid.Section
        form.Children.Add(_section)

		_customFile.Content = If(String.IsNullOrEmpty(_customPath), T("OpenSection"), IO.Path.GetFileName(_customPath))
		If String.IsNullOrEmpty(_customPath) Then Localize(_customFile, ContentProperty, "LinearGeometry", "OpenSection")
		form.Children.Add(_customFile)
		AddHandler _customFile.Click, AddressOf OpenCustomSection
		form.Children.Add(_customChoice)
		Localize(_customChoice, ToolTipProperty, "LinearGeometry", "ChooseProfile")
		' A saved custom profile is restored as a single entry, named by its saved name or else by
		' its file name.
		If _customPoints.Count > 0 Then
			_customProfiles.Add(New LinearSectionProfile(If(String.IsNullOrWhiteSpace(_customName), IO.Path.GetFileName(_customPath), _customName), _customPoints, _customClosed))
			_customChoice.ItemsSource = _customProfiles
			_customChoice.SelectedIndex = 0
		End If
		AddHandler _customChoice.SelectionChanged, AddressOf CustomProfileChanged

		' Order pairs each check box with its label key and saved value; index 1 gets the surface
		' swatch and index 2 the triangle swatch.
		Dim opciones = {_axis, _surface, _triangles, _vertical, _closeEnds}
		Dim etiquetas = {"DrawAxis", "GenerateSurface", "GenerateTriangles", "Vertical", "CloseEnds"}
		Dim valores = {
			_lastValid.DrawAxis,
			_lastValid.GenerateSurface,
			_lastValid.GenerateTriangles,
			_lastValid.VerticalSections,
			_lastValid.CloseEnds
		}
		For i = 0 To opciones.Length - 1
			Localize(opciones(i), ContentProperty, "LinearGeometry", etiquetas(i))
			opciones(i).IsChecked = valores(i)
			opciones(i).Margin = New Thickness(0, 6, 0, 0)
			opciones(i).SetResourceReference(ForegroundProperty, "AppForegroundBrush")
			Dim row As New StackPanel With {.Orientation = Orientation.Horizontal}
			row.Children.Add(opciones(i))
			If i = 1 Then row.Children.Add(_surfaceColor)
			If i = 2 Then row.Children.Add(_triangleColor)
			form.Children.Add(row)
			AddHandler opciones(i).Checked, AddressOf InputChanged
			AddHandler opciones(i).Unchecked, AddressOf InputChanged
		Next
        Localize(_surfaceColor, ToolTipProperty, "LinearGeometry", "SurfaceColor")
		Localize(_triangleColor, ToolTipProperty, "LinearGeometry", "TriangleColor")
		UpdateColorSwatches()
		AddHandler _surfaceColor.Click, AddressOf ChooseSurfaceColor
		AddHandler _triangleColor.Click, AddressOf ChooseTriangleColor
		AddHandler _section.SelectionChanged, AddressOf SectionChanged
        form.Children.Add(_preview)
		_preview.SetResourceReference(Panel.BackgroundProperty, "ModelPreviewBackgroundBrush")
		' Redraws the preview when the appearance changes, using the last valid parameters without
		' rereading the form.
		AddHandler AppearanceChanged, Sub()
										  If Not _loading Then DrawProfile(_lastValid)
									  End Sub
		_status.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
		form.Children.Add(_status)

		Dim direction As New StackPanel With {.Orientation = Orientation.Horizontal}
		Localize(_up, ContentProperty, "LinearGeometry", "Ascending")
		Localize(_down, ContentProperty, "LinearGeometry", "Descending")
		_up.IsChecked = _lastValid.Ascending
		_down.IsChecked = Not _lastValid.Ascending
		For Each choice In {_up, _down}
			choice.Margin = New Thickness(0, 4, 18, 4)
			choice.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
			direction.Children.Add(choice)
			' Only Checked is handled, because checking one button in the group raises Checked on
			' it and unchecks the other.
			AddHandler choice.Checked, AddressOf InputChanged
		Next
        form.Children.Add(direction)

		Dim sloping = {"MaximumMode", "MinimumMode", "UniformMode"}
		For i = 0 To _modes.Length - 1
			Localize(_modes(i), ContentProperty, "LinearGeometry", sloping(i))
			' The button whose index equals the saved slope mode is checked; the order Maximum,
			' Minimum, Uniform must match how TryReadParameters converts the index back.
			_modes(i).IsChecked = i = CInt(_lastValid.SlopeMode)
			_modes(i).Margin = New Thickness(0, 4, 0, 4)
			_modes(i).SetResourceReference(ForegroundProperty, "AppForegroundBrush")
			form.Children.Add(_modes(i))
			AddHandler _modes(i).Checked, AddressOf InputChanged
		Next
        Dim actions As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
		Localize(_draw, ContentProperty, "LinearGeometry", "Draw")
		Localize(_close, ContentProperty, "LinearGeometry", "Close")
        actions.Children.Add(_draw)
        actions.Children.Add(_close)
        form.Children.Add(actions)

		Dim layout As New DockPanel
		_drawingInformation.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
		_drawingInformationPanel.Child = _drawingInformation
		DockPanel.SetDock(_drawingInformationPanel, Dock.Top)
		layout.Children.Add(_drawingInformationPanel)
		layout.Children.Add(New ScrollViewer With {.Content = form, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
		Content = layout
		AddHandler _draw.Click, AddressOf DrawRequestedFromDialog
		AddHandler _close.Click, AddressOf CloseDialog
		' Closing the window by any route saves the current or last valid values through Remember.
		AddHandler Closed, AddressOf RememberCurrentValues
		' Construction is finished; this first InputChanged sets visibility and enablement and
		' draws the initial preview.
		_loading = False
		InputChanged()
	End Sub

	''' <summary>
	''' read the data return True when the numbers are valid
	''' </summary>
	Public Function TryReadParameters(ByRef parameters As LinearGeometryParameters) As Boolean
		' On success parameters holds a new set and _lastValid is replaced; on failure parameters
		' is Nothing, the status shows the error and _lastValid is kept.
		Try
			Dim values As New Dictionary(Of String, Double)
			For Each entrada In _inputs
				' For the Custom section Width and AxisToFloor are disabled, so their box text is
				' ignored and the last valid values are carried over.
				If _section.SelectedIndex = 4 AndAlso (entrada.Key = "Width" OrElse entrada.Key = "AxisToFloor") Then
					values(entrada.Key) = If(entrada.Key = "Width", _lastValid.Width, _lastValid.AxisToFloor)
					Continue For
				End If
				' Height and RoofRadius only matter for Gallery; for other sections their last
				' valid values are kept, even if the hidden boxes hold text that does not parse.
				If _section.SelectedIndex <> 3 AndAlso
				   (entrada.Key = "Height" OrElse entrada.Key = "RoofRadius") Then
					values(entrada.Key) = If(entrada.Key = "Height",
											 _lastValid.Height, _lastValid.RoofRadius)
					Continue For
				End If
				Dim value As Double
				' Both "1,5" and "1.5" parse as 1.5 because commas become dots before
				' invariant-culture parsing.
				If Not Double.TryParse(entrada.Value.Text.Trim.Replace(",", "."),
									   NumberStyles.Float,
									   CultureInfo.InvariantCulture,
									   value) Then
					' The message is a localization key, shown through T in the Catch block.
					Throw New ArgumentException("InvalidNumber")
				End If
				values(entrada.Key) = value
			Next
			parameters = New LinearGeometryParameters With {
				.StraightSlope = values("StraightSlope"),
				.CurveSlope = values("CurveSlope"),
				.Width = values("Width"),
				.MinimumSlope = values("MinimumSlope"),
				.Ascending = _up.IsChecked,
				.SlopeMode = CType(Array.FindIndex(_modes, Function(m) m.IsChecked), LinearSlopeMode),
				.TurnRadius = values("TurnRadius"),
				.CurveQuality = values("CurveQuality"),
				.Height = values("Height"),
                .RoofRadius = values("RoofRadius"),
                .AxisToFloor = values("AxisToFloor"),
				.Section = CType(_section.SelectedIndex, LinearSectionKind),
				.DrawAxis = _axis.IsChecked,
				.GenerateSurface = _surface.IsChecked,
				.GenerateTriangles = _triangles.IsChecked,
				.VerticalSections = _vertical.IsChecked,
				.SurfaceColorArgb = _surfaceArgb,
				.TriangleColorArgb = _triangleArgb,
				.CloseEnds = _closeEnds.IsChecked,
				.CustomProfile = _customPoints.ToList,
				.CustomProfileClosed = _customClosed,
				.CustomProfileFile = _customPath,
				.CustomProfileName = _customName
			}
			' Any ArgumentException thrown here is caught below like a parse error, with its
			' message used as the localization key.
			parameters.Validate()
			_lastValid = parameters
			Return True
		Catch ex As ArgumentException
			ShowMessage(T(ex.Message))
			parameters = Nothing
			Return False
		End Try
	End Function

	''' <summary>
	''' Central refresh for every change: enablement first, then read, draw, hint text and the
	''' ParametersChanged event.
	''' </summary>
	Private Sub InputChanged()
		If _loading Then Return
		Dim custom = _section.SelectedIndex = 4
		_customFile.Visibility = If(custom, Visibility.Visible, Visibility.Collapsed)
		_customFile.IsEnabled = Not _busy
		_customChoice.Visibility = If(custom AndAlso _customProfiles.Count > 0, Visibility.Visible, Visibility.Collapsed)
		' The profile list is shown once a file supplied profiles, but can be changed only when it
		' holds more than one.
		_customChoice.IsEnabled = Not _busy AndAlso _customProfiles.Count > 1
		' Close ends is offered for any section except Plane; for Custom only when the profile is
		' closed, and in every case only with triangles checked.
		Dim canCloseEnds = _section.SelectedIndex > 0 AndAlso (Not custom OrElse _customClosed)
		_closeEnds.IsEnabled = Not _busy AndAlso canCloseEnds AndAlso (_triangles.IsChecked)
		For Each fieldName In {"Width", "AxisToFloor"}
			_inputs(fieldName).IsEnabled = Not _busy AndAlso Not custom
		Next
		Dim values As LinearGeometryParameters = Nothing
		For Each entry In _galleryFields
			entry.Visibility = If(_section.SelectedIndex = 3, Visibility.Visible, Visibility.Collapsed)
		Next
		_inputs("Height").IsEnabled = Not _busy AndAlso _section.SelectedIndex = 3
		_inputs("RoofRadius").IsEnabled = _inputs("Height").IsEnabled
		' Invalid input empties the preview, so no outdated drawing is left next to the error
		' message.
		If Not TryReadParameters(values) Then
			_preview.Children.Clear()
			Return
		End If
		DrawProfile(values)
		Localize(_status, TextBlock.TextProperty, "LinearGeometry", If(values.SlopeMode = LinearSlopeMode.Uniform, "UniformHint", "Hint"))
		RaiseEvent ParametersChanged(values)
	End Sub

	''' <summary>
	''' Fits the profile into a 260 by 140 area of the 300 by 180 canvas, keeping the axis point
	''' (0,0) inside the range.
	''' </summary>
	Private Sub DrawProfile(parameters As LinearGeometryParameters)
		_preview.Children.Clear()
		Dim points = LinearGeometryGenerator.Profile(parameters)
		Dim xfrom = Math.Min(0, points.Min(Function(p) p.Lateral))
		Dim xto = Math.Max(0, points.Max(Function(p) p.Lateral))
		Dim profileHeight = Math.Max(0, points.Max(Function(p) p.Vertical))
		Dim elevation = Math.Min(0, points.Min(Function(p) p.Vertical))
		' Example: lateral −2 to 2 and vertical 0 to 3 give min(260/4, 140/3) ≈ 46.67; the 0.1
		' floor keeps a flat or zero-width profile from dividing by zero.
		Dim scale = Math.Min(260 / Math.Max(0.1, xto - xfrom), 140 / Math.Max(0.1, profileHeight - elevation))
		' Centres the lateral range on x 150 and puts the lowest point on y 160; vertical is
		' subtracted because canvas y grows downward, so with the scale above (2,3) maps to about
		' (243.3, 20).
		Dim map = Function(p As SectionPoint) _
		New Point(150 + (p.Lateral - (xfrom + xto) / 2) * scale,
				  160 - (p.Vertical - elevation) * scale)
		' Uses the surface swatch brush, so the outline shows the chosen surface colour.
		Dim outline As New Polyline With {.Stroke = _surfaceColor.Background, .StrokeThickness = 2}
		For Each punto In points
			outline.Points.Add(map(punto))
		Next
		' Closed sections repeat the first point so the polyline returns to its start.
		If parameters.IsClosedSection Then outline.Points.Add(map(points(0)))
		_preview.Children.Add(outline)
		' Draws a 12-pixel cross at the axis point (0,0) in the accent brush.
		Dim axis = map(New SectionPoint(0, 0))
		For Each mark In {New Line With {.X1 = axis.X - 6, .X2 = axis.X + 6, .Y1 = axis.Y, .Y2 = axis.Y},
						  New Line With {.X1 = axis.X, .X2 = axis.X, .Y1 = axis.Y - 6, .Y2 = axis.Y + 6}}
			mark.Stroke = PreviewBrush("Accent")
			mark.StrokeThickness = 2
			_preview.Children.Add(mark)
		Next
	End Sub

	Public Sub ShowMessage(message As String)
		_status.Text = message
	End Sub

	''' <summary>
	''' Passing Nothing hides the information panel; otherwise it shows total length, last segment
	''' length and elevation on three lines.
	''' </summary>
	Public Sub ShowDrawingInformation(information As LinearGeometryDrawingInformation)
		_drawingInformationPanel.Visibility = If(information Is Nothing, Visibility.Collapsed, Visibility.Visible)
		If information Is Nothing Then
			_drawingInformation.Text = ""
			Return
		End If
		_drawingInformation.Text = String.Join(Environment.NewLine,
											   T("DrawingTotal", information.TotalLength),
											   T("DrawingSegment", information.LastSegmentLength),
											   T("DrawingElevation", information.Elevation))
	End Sub

	''' <summary>
	''' Locks or unlocks every input while a drawing runs and turns the Close button into Cancel.
	''' </summary>
	Public Sub SetBusy(busy As Boolean)
		_busy = busy
		For Each boton In _modes.Concat({_up, _down})
			boton.IsEnabled = Not busy
		Next
		For Each caja In _inputs.Values
			caja.IsEnabled = Not busy
		Next
		For Each element As Control In {_section, _axis, _surface, _triangles, _vertical, _closeEnds,
										_draw, _customFile, _customChoice, _surfaceColor, _triangleColor}
			element.IsEnabled = Not busy
		Next
		Localize(_close, ContentProperty, "LinearGeometry", If(busy, "Cancel", "Close"))
		' Unlocking sets every control to enabled, so InputChanged runs again to disable the
		' fields the current section ignores.
		If Not busy Then InputChanged()
	End Sub

	''' <summary>
	''' A valid form replaces _lastValid before saving; an invalid one leaves the previous valid set
	''' to be saved.
	''' </summary>
	Public Sub Remember()
		Dim values As LinearGeometryParameters = Nothing
		TryReadParameters(values)
		Try
			_preferences.Save(_lastValid)
		Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
			ShowMessage(T("SaveFailed", ex.Message))
		End Try
	End Sub

	Private Sub OpenCustomSection()
		If _busy Then Return
		Dim selector As New Microsoft.Win32.OpenFileDialog With {
			.Filter = T("SectionFilter"),
			.DefaultExt = ".lin",
			.Title = T("OpenSection")
		}
		' Returns when the dialog is cancelled, leaving the current profile unchanged.
		If Not selector.ShowDialog(Me) Then Return
		Try
			Dim profiles = LinearSectionFile.ReadProfiles(selector.FileName)
			' The path and profile list are replaced only after ReadProfiles succeeds, so a failed
			' read keeps the previous profile.
			_customPath = selector.FileName
			_customProfiles = profiles
			_customChoice.ItemsSource = _customProfiles
			' Selecting the first entry raises SelectionChanged, which loads that profile's points
			' through CustomProfileChanged before the InputChanged below.
			_customChoice.SelectedIndex = 0
			_customFile.Content = IO.Path.GetFileName(_customPath)
			_customFile.ToolTip = _customPath
			InputChanged()
		Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is FileIO.MalformedLineException OrElse TypeOf ex Is Xml.XmlException
			' Any read failure shows one generic message instead of the exception text.
			ShowMessage(T("SectionReadFailed", T("InvalidCustomSection")))
		End Try
	End Sub

	''' <summary>
	''' Drops the alpha channel so the swatch buttons always show the colour as opaque.
	''' </summary>
	Private Sub UpdateColorSwatches()
		Dim surface = System.Drawing.Color.FromArgb(_surfaceArgb)
		Dim triangles = System.Drawing.Color.FromArgb(_triangleArgb)
		_surfaceColor.Background = New SolidColorBrush(Color.FromRgb(surface.R, surface.G, surface.B))
		_triangleColor.Background = New SolidColorBrush(Color.FromRgb(triangles.R, triangles.G, triangles.B))
	End Sub

	Private Sub ChooseColor(triangles As Boolean)
		If _busy Then Return
		' Opens the Windows Forms colour dialog in a light or dark style, starting from the
		' current colour of the chosen target.
		Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {
			.Color = System.Drawing.Color.FromArgb(If(triangles, _triangleArgb, _surfaceArgb))
		}
			' Wraps this WPF window's handle so the Forms dialog is modal to it; ReleaseHandle
			' detaches the wrapper without closing the window.
			Dim ownerWindow As New Forms.NativeWindow
			ownerWindow.AssignHandle(New Interop.WindowInteropHelper(Me).Handle)
			Try
				' Returning on cancel inside Using still disposes the dialog and releases the
				' handle, and skips the swatch and preview refresh.
				If dialog.ShowDialog(ownerWindow) <> Forms.DialogResult.OK Then Return
				' Stores the choice under the same key the constructor reads, so the next dialog
				' starts with this colour.
				ModelColors.Save(If(triangles, "Triangles", "Surface"), dialog.Color.ToArgb)
				If triangles Then
					_triangleArgb = dialog.Color.ToArgb
				Else
					_surfaceArgb = dialog.Color.ToArgb
				End If
			Finally
				ownerWindow.ReleaseHandle()
			End Try
		End Using
		UpdateColorSwatches()
		InputChanged()
	End Sub

	Private Sub ChooseSurfaceColor()
		ChooseColor(False)
	End Sub

	Private Sub ChooseTriangleColor()
		ChooseColor(True)
	End Sub

	''' <summary>
	''' Ignores a Nothing selection, which occurs while the item list is being replaced.
	''' </summary>
	Private Sub CustomProfileChanged()
		Dim selected = TryCast(_customChoice.SelectedItem, LinearSectionProfile)
		If selected Is Nothing Then Return
		_customPoints = selected.Points
		_customClosed = selected.Closed
		_customName = selected.Name
		InputChanged()
	End Sub

	Private Sub SectionChanged()
		InputChanged()
		' Choosing Custom while no profile is loaded opens the file dialog at once.
		If Not _loading AndAlso _section.SelectedIndex = 4 AndAlso _customPoints.Count = 0 Then OpenCustomSection()
	End Sub

	Private Sub DrawRequestedFromDialog()
		RaiseEvent DrawRequested()
	End Sub

	Private Sub CloseDialog()
		Close()
	End Sub

	Private Sub RememberCurrentValues()
		Remember()
	End Sub

End Class
End Namespace
