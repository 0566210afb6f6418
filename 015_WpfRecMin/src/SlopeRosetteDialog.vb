' Edits a slope rosette: an ordered list of azimuth sectors, each with an end azimuth, mean slope
' and bench width, whose start azimuths are kept chained from 0 so each sector begins where the
' previous one ends. The sectors live in _rows, which is bound to a DataGrid, and edits, additions
' and removals all go through Rechain, which restores the chain and redraws the preview. The
' preview builds a separate draft, raises GuideChanged with it, or with Nothing when the input is
' invalid, and draws a bench diagram for the selected sector at the fixed bench height. Named
' rosettes can be opened, saved and deleted through the preferences, and Apply stores the
' validated result in Rosette before closing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Markup
Imports GalvaRo.Earthworks.BenchedSurface
Imports RMFreeCore.Localization

Public NotInheritable Class SlopeRosetteDialog
	Inherits ParameterWindow

	''' <summary>
	''' Prefixes every key with "Rosette.". Exception messages in this class use the same prefix,
	''' which is how ShowError and the preview tell a text key from any other error message.
	''' </summary>
	Private Shared Function T(ByVal key As String, ParamArray args() As Object) As String
		Return BenchedSurfaceDialog.Text("Rosette." & key, args)
	End Function

	''' <summary>
	''' Raised with a chained, validated draft whenever the preview succeeds. It is raised with
	''' Nothing when no sector is selected or the current input fails, so listeners can clear what
	''' they show.
	''' </summary>
	Public Event GuideChanged(ByVal draft As SlopeRosette)

	''' <summary>
	''' Set only by Apply after a successful ReadRosette, so it stays Nothing when the dialog is
	''' cancelled.
	''' </summary>
	Private _Rosette As SlopeRosette

	Public ReadOnly Property Rosette As SlopeRosette
		Get
			Return _Rosette
		End Get
	End Property

	Private ReadOnly _preferences As BenchedSurfacePreferences
	''' <summary>
	''' Bench height used to validate the result and to draw the diagram; the sectors themselves
	''' carry no height.
	''' </summary>
	Private ReadOnly _height As Double
	''' <summary>
	''' Clone of the rosette passed in. It is never edited, and it supplies the non-sector
	''' properties for drafts and results and the slope and width for NewFormat.
	''' </summary>
	Private ReadOnly _original As SlopeRosette
	Private ReadOnly _rows As ObservableCollection(Of SlopeRosetteSector)
	Private ReadOnly _grid As DataGrid
	Private ReadOnly _name As TextBox
	Private ReadOnly _message As TextBlock
	Private ReadOnly _formats As ComboBox
	Private ReadOnly _diagram As Canvas
	Private ReadOnly _intervalTitle, _previewMessage As TextBlock

	Public Sub New(ByVal initial As SlopeRosette, ByVal height As Double, ByVal preferences As BenchedSurfacePreferences)
		_original = initial.Clone()
		_height = height
		_preferences = preferences
		' Rows come from a second clone rather than from _original's own list, and the grid edits
		' these sector objects in place.
		_rows = New ObservableCollection(Of SlopeRosetteSector)(_original.Clone.Sectors)

		Title = T("Title")
		Width = 880
		Me.Height = 600
		MinWidth = 820
		MinHeight = 560
		WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
		ShowInTaskbar = False
		Language = XmlLanguage.GetLanguage(LocalizationService.CurrentCulture)

		Dim root As New Grid With {.Margin = New Thickness(16)}
		For Each row In {GridLength.Auto, GridLength.Auto, GridLength.Auto, New GridLength(1, GridUnitType.Star), GridLength.Auto, GridLength.Auto}
			root.RowDefinitions.Add(New RowDefinition With {.Height = row})
		Next

		Dim description As New TextBlock With {
			.Text = T("Description", initial.OriginX, initial.OriginY),
			.TextWrapping = TextWrapping.Wrap,
			.Margin = New Thickness(0, 0, 0, 10)
		}
		root.Children.Add(description)

		Dim formatBar As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 8)}
		_formats = New ComboBox With {.DisplayMemberPath = "Name", .Width = 220, .Margin = New Thickness(0, 0, 8, 4)}
		formatBar.Children.Add(_formats)
		formatBar.Children.Add(Command(T("Open"), AddressOf OpenFormat))
		formatBar.Children.Add(Command(T("Delete"), AddressOf DeleteFormat))
		formatBar.Children.Add(Command(T("New"), AddressOf NewFormat))
		Grid.SetRow(formatBar, 1)
		root.Children.Add(formatBar)

		Dim nameBar As New DockPanel With {.Margin = New Thickness(0, 0, 0, 10)}
		nameBar.Children.Add(New TextBlock With {.Text = T("Name"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0)})
		Dim save = Command(T("Save"), AddressOf SaveFormat)
		DockPanel.SetDock(save, Dock.Right)
		nameBar.Children.Add(save)
		_name = New TextBox With {.Text = initial.Name, .MaxLength = 80, .Padding = New Thickness(5, 3, 5, 3)}
		nameBar.Children.Add(_name)
		Grid.SetRow(nameBar, 2)
		root.Children.Add(nameBar)
		_grid = New DataGrid With {
			.AutoGenerateColumns = False,
			.CanUserAddRows = False,
			.CanUserDeleteRows = False,
			.CanUserSortColumns = False,
			.CanUserReorderColumns = False,
			.ItemsSource = _rows,
			.SelectionMode = DataGridSelectionMode.Single,
			.HeadersVisibility = DataGridHeadersVisibility.Column,
			.RowHeaderWidth = 0,
			.MinColumnWidth = 104,
			.GridLinesVisibility = DataGridGridLinesVisibility.Horizontal
		}
		_grid.SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
		_grid.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
		_grid.SetResourceReference(DataGrid.RowBackgroundProperty, "AppBackgroundBrush")
		_grid.SetResourceReference(DataGrid.AlternatingRowBackgroundProperty, "AppBackgroundBrush")
		Dim headerStyle As New Style(GetType(DataGridColumnHeader))
		headerStyle.Setters.Add(New Setter(Control.BackgroundProperty, New DynamicResourceExtension("ParameterButtonBrush")))
		headerStyle.Setters.Add(New Setter(Control.ForegroundProperty, New DynamicResourceExtension("AppForegroundBrush")))
		headerStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(6)))
		_grid.ColumnHeaderStyle = headerStyle
		' Each column is identified later by its SortMemberPath; sorting is disabled, so the path
		' serves only as that key. The start column is read-only because Rechain derives it from
		' the previous row's end. Bindings use the UI culture, matching the TryParse calls that
		' read live editor text.
		For Each column In {
			(NameOf(SlopeRosetteSector.StartAzimuth), "From"),
			(NameOf(SlopeRosetteSector.EndAzimuth), "To"),
			(NameOf(SlopeRosetteSector.MeanSlopeDegrees), "Slope"),
			(NameOf(SlopeRosetteSector.BenchWidth), "Width")}
			_grid.Columns.Add(New DataGridTextColumn With {
				.Header = New TextBlock With {.Text = T(column.Item2), .TextWrapping = TextWrapping.Wrap},
				.SortMemberPath = column.Item1,
				.Binding = New Binding(column.Item1) With {.ConverterCulture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)},
				.IsReadOnly = column.Item1 = NameOf(SlopeRosetteSector.StartAzimuth),
				.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
			})
		Next
		AddHandler _grid.CellEditEnding,
			Sub(sender, e)
				' Pushes a committed end azimuth into the sector right away, so the deferred
				' Rechain below already sees the new value.
				If e.EditAction = DataGridEditAction.Commit AndAlso e.Column.SortMemberPath = NameOf(SlopeRosetteSector.EndAzimuth) Then
					Dim box = TryCast(e.EditingElement, TextBox)
					box?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource()
				End If
				' Deferred through the dispatcher so that Rechain runs after the grid has finished
				' the edit.
				Dispatcher.BeginInvoke(New Action(AddressOf Rechain))
			End Sub

		Dim layout As New Grid
		layout.ColumnDefinitions.Add(New ColumnDefinition)
		layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(18)})
		layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(290)})
		layout.Children.Add(_grid)
		Dim preview As New StackPanel
		preview.Children.Add(New TextBlock With {
			.Text = BenchedSurfaceDialog.Text("DiagramTitle"),
			.FontWeight = FontWeights.SemiBold,
			.Margin = New Thickness(0, 0, 0, 4)
		})
		_intervalTitle = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}
		preview.Children.Add(_intervalTitle)
		_diagram = New Canvas With {.Width = 290, .Height = 270, .ClipToBounds = True}
		Dim diagramBorder As New Border With {.Child = New Viewbox With {.Child = _diagram, .Stretch = Stretch.Uniform}, .CornerRadius = New CornerRadius(3)}
		BindModelPreview(diagramBorder, AddressOf UpdateIntervalPreview)
		preview.Children.Add(diagramBorder)
		_previewMessage = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 0)}
		preview.Children.Add(_previewMessage)
		Dim previewScroll As New ScrollViewer With {
			.Content = preview,
			.VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
			.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
		}
		Grid.SetColumn(previewScroll, 2)
		layout.Children.Add(previewScroll)
		Grid.SetRow(layout, 3)
		root.Children.Add(layout)

		AddHandler _grid.SelectionChanged, Sub() UpdateIntervalPreview()
		' TextChanged bubbles up from the cell editors, so the preview follows each keystroke
		' before the edit is committed.
		_grid.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(Sub() UpdateIntervalPreview()))
		Dim intervalBar As New WrapPanel With {.Margin = New Thickness(0, 8, 0, 0)}
		intervalBar.Children.Add(Command(T("Add"), AddressOf AddInterval))
		intervalBar.Children.Add(Command(T("Remove"), AddressOf RemoveInterval))
		Grid.SetRow(intervalBar, 4)
		root.Children.Add(intervalBar)

		Dim bottom As New StackPanel With {.Margin = New Thickness(0, 8, 0, 0)}
		_message = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.DarkOrange, .MinHeight = 32}
		Dim messageScroll = WorkspaceScroll(_message)
		messageScroll.MaxHeight = 60
		bottom.Children.Add(messageScroll)
		Dim actions As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
		' When ReadRosette throws, the dialog stays open and shows the reason; only a valid
		' rosette closes it with DialogResult True.
		actions.Children.Add(Command(T("Apply"),
			Sub()
				Try
					_Rosette = ReadRosette()
					DialogResult = True
				Catch ex As Exception
					ShowError(ex)
				End Try
			End Sub))
		Dim cancel = Command(BenchedSurfaceDialog.Text("Templates.Cancel"),
			Sub()
				DialogResult = False
			End Sub)
		' IsCancel lets Escape close the dialog the same way as this button.
		cancel.IsCancel = True
		actions.Children.Add(cancel)
		bottom.Children.Add(actions)
		Grid.SetRow(bottom, 5)
		root.Children.Add(bottom)
		Content = root

		ReloadFormats()
		_grid.SelectedIndex = 0
		UpdateIntervalPreview()
	End Sub

	''' <summary>
	''' Builds a padded button that runs action on each click.
	''' </summary>
	Private Shared Function Command(ByVal label As String, ByVal action As Action) As Button
		Dim button As New Button With {.Content = label, .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(0, 0, 6, 0)}
		AddHandler button.Click, Sub() action()
		Return button
	End Function

	Private Sub UpdateIntervalPreview()
		' Returns early while the constructor is still building controls, since _previewMessage is
		' assigned after BindModelPreview has received this method.
		If _diagram Is Nothing OrElse _intervalTitle Is Nothing OrElse _previewMessage Is Nothing Then Return
		UpdateStartAzimuthDisplay()
		_diagram.Children.Clear()
		Dim sector = TryCast(_grid.SelectedItem, SlopeRosetteSector)
		If sector Is Nothing Then
			RaiseEvent GuideChanged(Nothing)
			_intervalTitle.Text = T("PreviewSelect")
			_previewMessage.Text = ""
			Return
		End If

		Dim startAzimuth = sector.StartAzimuth
		Dim endAzimuth = sector.EndAzimuth
		Dim slope = sector.MeanSlopeDegrees
		Dim benchWidth = sector.BenchWidth
		Dim culture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
		Try
			' If a cell is being edited, its uncommitted text overrides the matching field of the
			' selected sector, so the preview shows what is typed. Text that does not parse as a
			' finite number in the UI culture is reported with the Values message.
			Dim editor = TryCast(_grid.CurrentColumn?.GetCellContent(sector), TextBox)
			If editor IsNot Nothing Then
				Dim value As Double
				If Not Double.TryParse(editor.Text, NumberStyles.Float, culture, value) OrElse Not IsFinite(value) Then Throw New ArgumentException("Rosette.Values")
				Select Case _grid.CurrentColumn.SortMemberPath
					Case NameOf(SlopeRosetteSector.EndAzimuth)
						endAzimuth = value
					Case NameOf(SlopeRosetteSector.MeanSlopeDegrees)
						slope = value
					Case NameOf(SlopeRosetteSector.BenchWidth)
						benchWidth = value
				End Select
			End If
			_intervalTitle.Text = T("PreviewRange", startAzimuth, endAzimuth)
			' Coverage rule for the selected sector: 0 <= start < end <= 360. For example, a
			' sector starting at 90 whose end is typed as 80 fails here.
			If Not IsFinite(startAzimuth) OrElse Not IsFinite(endAzimuth) OrElse startAzimuth < 0 OrElse endAzimuth <= startAzimuth OrElse endAzimuth > 360 Then Throw New ArgumentException("Rosette.Coverage")

			' The draft copies each sector, so the preview never changes the bound rows, and then
			' applies the editor value to the selected copy.
			Dim preview = _original.Clone()
			preview.Sectors = _rows.Select(Function(r) New SlopeRosetteSector With {
				.StartAzimuth = r.StartAzimuth,
				.EndAzimuth = r.EndAzimuth,
				.MeanSlopeDegrees = r.MeanSlopeDegrees,
				.BenchWidth = r.BenchWidth
			}).ToList
			Dim index = _rows.IndexOf(sector)
			preview.Sectors(index).EndAzimuth = endAzimuth
			preview.Sectors(index).MeanSlopeDegrees = slope
			preview.Sectors(index).BenchWidth = benchWidth

			' Rechains the draft the same way Rechain does. With ends 90, 200, 360 and the second
			' end typed as 250, the starts become 0, 90, 250.
			Dim start = 0.0
			For Each range In preview.Sectors
				range.StartAzimuth = start
				start = range.EndAzimuth
			Next
			preview.Validate(Nothing)
			RaiseEvent GuideChanged(preview)
			' The diagram needs only the selected sector's slope and width, so these are validated
			' alone against the bench height before drawing.
			Dim singleRosette As New SlopeRosette With {.Sectors = New List(Of SlopeRosetteSector) From {
				New SlopeRosetteSector With {.MeanSlopeDegrees = slope, .BenchWidth = benchWidth}
			}}
			singleRosette.Validate(_height)
			Dim bench As New BenchedSurfaceParameters With {.MeanSlopeDegrees = slope, .BenchWidth = benchWidth, .BenchHeight = _height}
			BenchedSurfaceDiagram.Draw(_diagram, bench, culture, PreviewBrush("Text"), PreviewBrush("Muted"), PreviewBrush("Positive"))
			_previewMessage.Text = BenchedSurfaceDialog.Text("DiagramDescription")
		Catch ex As ArgumentException
			RaiseEvent GuideChanged(Nothing)
			_previewMessage.Text = If(ex.Message.StartsWith("Rosette."), BenchedSurfaceDialog.Text(ex.Message), T("Values"))
		End Try
	End Sub

	Private Sub ShowError(ByVal ex As Exception)
		' Uses the same key convention as the preview, but any other error, such as a storage
		' failure, shows SaveFailed.
		_message.Text = If(ex.Message.StartsWith("Rosette."), BenchedSurfaceDialog.Text(ex.Message), T("SaveFailed"))
	End Sub

	Private Sub CommitGrid()
		' Commits the open cell and then its row. If either is refused, for example because the
		' text does not convert, the input is reported as invalid and nothing is rechained.
		If Not _grid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse Not _grid.CommitEdit(DataGridEditingUnit.Row, True) Then Throw New ArgumentException("Rosette.Values")
		Rechain()
	End Sub

	''' <summary>
	''' Restores the invariant that the first sector starts at 0 and each later one starts at the
	''' previous sector's end.
	''' </summary>
	Private Sub Rechain()
		Dim start = 0.0
		For Each range In _rows
			range.StartAzimuth = start
			start = range.EndAzimuth
		Next

		' The refresh is skipped while an item is still being edited, because the collection view
		' rejects a refresh during an edit transaction. In that case the start column is updated
		' by UpdateStartAzimuthDisplay instead.
		If Not DirectCast(_grid.Items, IEditableCollectionView).IsEditingItem Then _grid.Items.Refresh()
		UpdateIntervalPreview()
	End Sub

	''' <summary>
	''' Updates only the displayed start-column text, not the sectors, so the next row's start
	''' follows an end azimuth as it is typed. Column 0 is the start column. A typed value that is
	''' unparsable or outside 0 to 360 is ignored in favour of the stored end. SetCurrentValue
	''' changes the shown text without replacing the cell's binding.
	''' </summary>
	Private Sub UpdateStartAzimuthDisplay()
		Dim culture = CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)
		Dim currentRange = TryCast(_grid.CurrentItem, SlopeRosetteSector)
		Dim editedEndAzimuth As TextBox = If(_grid.CurrentColumn?.SortMemberPath = NameOf(SlopeRosetteSector.EndAzimuth) AndAlso currentRange IsNot Nothing,
			TryCast(_grid.CurrentColumn.GetCellContent(currentRange), TextBox), Nothing)
		Dim parsedEndAzimuth = 0.0
		Dim hasParsedEndAzimuth = editedEndAzimuth IsNot Nothing AndAlso
			Double.TryParse(editedEndAzimuth.Text, NumberStyles.Float, culture, parsedEndAzimuth) AndAlso IsFinite(parsedEndAzimuth) AndAlso
			parsedEndAzimuth >= 0 AndAlso parsedEndAzimuth <= 360
		Dim start = 0.0
		For Each range In _rows
			Dim startText = TryCast(_grid.Columns(0).GetCellContent(range), TextBlock)
			If startText IsNot Nothing Then startText.SetCurrentValue(TextBlock.TextProperty, start.ToString(culture))
			start = If(hasParsedEndAzimuth AndAlso ReferenceEquals(range, currentRange), parsedEndAzimuth, range.EndAzimuth)
		Next
	End Sub

	''' <summary>
	''' Commits pending edits, then combines _original's other properties with the trimmed name and
	''' the current rows. It validates against the bench height and returns a clone, and it throws
	''' on invalid input, which callers show through ShowError.
	''' </summary>
	Private Function ReadRosette() As SlopeRosette
		CommitGrid()
		Dim result = _original.Clone
		result.Name = _name.Text.Trim
		result.Sectors = _rows.ToList
		result.Validate(_height)
		Return result.Clone
	End Function

	''' <summary>
	''' Leaves the list empty when there are no preferences. Otherwise it preselects the saved
	''' rosette whose name matches the name box, ignoring case and surrounding spaces.
	''' </summary>
	Private Sub ReloadFormats()
		_formats.ItemsSource = _preferences?.GetRosettes
		If _formats.ItemsSource Is Nothing Then Return
		_formats.SelectedItem = _formats.Items.Cast(Of SlopeRosette).FirstOrDefault(Function(r) String.Equals(r.Name, _name.Text.Trim, StringComparison.OrdinalIgnoreCase))
	End Sub

	Private Sub SetRows(ByVal value As SlopeRosette)
		' Pending edits are cancelled first so that an open editor cannot commit its text into the
		' newly loaded rows.
		_grid.CancelEdit(DataGridEditingUnit.Cell)
		_grid.CancelEdit(DataGridEditingUnit.Row)
		_name.Text = value.Name
		_rows.Clear
		' Rows come from the rosette's clone, not from its own sector list.
		For Each item In value.Clone.Sectors
			_rows.Add(item)
		Next
		_message.Text = ""
		_grid.SelectedIndex = 0
		UpdateIntervalPreview()
	End Sub

	''' <summary>
	''' Starts a single-sector rosette with the slope and bench width of the original's first
	''' sector, so _original must have at least one sector.
	''' </summary>
	Private Sub NewFormat()
		SetRows(New SlopeRosette With {.Sectors = New List(Of SlopeRosetteSector) From {
			New SlopeRosetteSector With {.MeanSlopeDegrees = _original.Sectors(0).MeanSlopeDegrees, .BenchWidth = _original.Sectors(0).BenchWidth}
		}})
	End Sub

	Private Sub OpenFormat()
		Dim value = TryCast(_formats.SelectedItem, SlopeRosette)
		If value IsNot Nothing Then SetRows(value)
	End Sub

	Private Sub SaveFormat()
		Try
			' Without preferences the save ends with the SaveFailed message.
			If _preferences Is Nothing Then Throw New IOException
			Dim value = ReadRosette()
			' Names are compared ignoring case. Declining the replace prompt returns without
			' saving.
			If _preferences.GetRosettes.Any(Function(r) String.Equals(r.Name, value.Name, StringComparison.OrdinalIgnoreCase)) AndAlso
				MessageBox.Show(Me, T("Replace", value.Name), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
			_preferences.SaveRosette(value)
			ReloadFormats()
			_message.Text = T("Saved")
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub

	Private Sub DeleteFormat()
		Dim value = TryCast(_formats.SelectedItem, SlopeRosette)
		' Deletes by name only after the user confirms; errors from the preferences are shown
		' rather than thrown.
		If value IsNot Nothing AndAlso
			MessageBox.Show(Me, T("DeleteConfirm", value.Name), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
			Try
				_preferences.DeleteRosette(value.Name)
				ReloadFormats()
			Catch ex As Exception
				ShowError(ex)
			End Try
		End If
	End Sub

	Private Sub AddInterval()
		Try
			CommitGrid()
			' Splits the selected sector, or the last one when nothing is selected, at its
			' midpoint, and both halves keep its slope and width. For example, 90 to 200 becomes
			' 90 to 145 and 145 to 200. Sectors narrower than 0.0001 degree are refused.
			Dim index = If(_grid.SelectedIndex < 0, _rows.Count - 1, _grid.SelectedIndex)
			Dim current = _rows(index)
			If current.EndAzimuth - current.StartAzimuth < 0.0001 Then Throw New ArgumentException("Rosette.Coverage")
			Dim middle = (current.StartAzimuth + current.EndAzimuth) / 2
			Dim added As New SlopeRosetteSector With {.StartAzimuth = middle, .EndAzimuth = current.EndAzimuth, .MeanSlopeDegrees = current.MeanSlopeDegrees, .BenchWidth = current.BenchWidth}
			current.EndAzimuth = middle
			_rows.Insert(index + 1, added)
			Rechain()
			' Selection moves to the new second half.
			_grid.SelectedIndex = index + 1
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub

	Private Sub RemoveInterval()
		Try
			CommitGrid()
			' At least one sector is always kept, and nothing happens when no row is selected.
			If _rows.Count <= 1 OrElse _grid.SelectedIndex < 0 Then Return
			Dim index = _grid.SelectedIndex
			' The previous sector absorbs the removed one's range so coverage stays continuous.
			' With ends 90, 200, 360, removing the middle sector leaves ends 200, 360. If the
			' first sector is removed, the next one starts at 0 after Rechain.
			If index > 0 Then _rows(index - 1).EndAzimuth = _rows(index).EndAzimuth
			_rows.RemoveAt(index)
			Rechain()
			' Selection stays at the same position, clamped to the new last row.
			_grid.SelectedIndex = Math.Min(index, _rows.Count - 1)
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub
End Class
