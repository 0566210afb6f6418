' A dialog for editing a catalog of database connection entries, with a grid of entries on the
' left and an editor for the selected entry on the right. The grid is bound to the catalog table's
' default view, and every edit in the form is written straight into the selected DataRow.
' SelectRow copies a row into the editors under the _loading flag, so the change handlers do not
' write those values back. Save persists the whole catalog and closes with DialogResult True, and
' Test runs an asynchronous connection check that is cancelled when the window closes.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization

Public Class DatabaseConnectionsDialog : Inherits ParameterWindow
	Private ReadOnly _catalog As DatabaseConnectionsCatalog
	Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .CanUserAddRows = False, .CanUserDeleteRows = False}
	Private ReadOnly _inputs As New Dictionary(Of String, TextBox)
	Private ReadOnly _password As New PasswordBox
	Private ReadOnly _type As New ComboBox
	Private ReadOnly _form As New StackPanel
	Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
	Private ReadOnly _add As New Button
	Private ReadOnly _delete As New Button
	Private ReadOnly _test As New Button
	Private ReadOnly _save As New Button
	''' <summary>
	''' Row currently shown in the form; when it is Nothing the form and the Delete button are
	''' disabled.
	''' </summary>
	Private _row As DataRow
	''' <summary>
	''' _loading stops the editor change handlers from writing to the row while SelectRow fills the
	''' editors; _closed stops the pending test from touching the UI after the window has closed.
	''' </summary>
	Private _loading, _closed As Boolean
	''' <summary>
	''' Set only while a test is running; it blocks a second test and lets Closed cancel the running
	''' one.
	''' </summary>
	Private _cancellation As CancellationTokenSource

	Public Shared Function T(key As String) As String
		Return LocalizationService.T("DatabaseConnections", key)
	End Function

	Public Sub New(Optional storage As RMFreeCore.Common.RecMinUserStorage = Nothing)
		_catalog = New DatabaseConnectionsCatalog(storage)
		Title = T("Title")
		Width = 1030
		Height = 650
		MinWidth = 830
		MinHeight = 560
		WindowStartupLocation = WindowStartupLocation.CenterOwner
		ShowInTaskbar = False

		Dim root As New DockPanel With {.Margin = New Thickness(18)}
		Dim heading As New TextBlock With {.Text = Me.Title, .FontSize = 22, .Margin = New Thickness(0, 0, 0, 8)}
		DockPanel.SetDock(heading, Dock.Top)
		root.Children.Add(heading)
		Dim hint As New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 14)}
		DockPanel.SetDock(hint, Dock.Top)
		root.Children.Add(hint)

		Dim footer As New StackPanel
		footer.Children.Add(_status)
		Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
		_save.Content = T("Save")
		_save.IsDefault = True
		Dim cancel As New Button With {.Content = T("Cancel"), .IsCancel = True}
		For Each btn In {_save, cancel}
			btn.Padding = New Thickness(18, 6, 18, 6)
			btn.Margin = New Thickness(8, 0, 0, 0)
			buttons.Children.Add(btn)
		Next
		AddHandler _save.Click, AddressOf SaveClicked
		AddHandler cancel.Click, Sub() Me.Close()
		footer.Children.Add(buttons)
		DockPanel.SetDock(footer, Dock.Bottom)
		root.Children.Add(footer)

		Dim layout As New Grid
		layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
		layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(340)})
		Dim listPanel As New DockPanel With {.Margin = New Thickness(0, 0, 20, 0)}
		Dim actions As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 8)}
		_add.Content = T("Add") : _delete.Content = T("Delete")
		For Each btn In {_add, _delete}
			btn.Padding = New Thickness(12, 5, 12, 5)
			btn.Margin = New Thickness(0, 0, 8, 0)
			actions.Children.Add(btn)
		Next
		AddHandler _add.Click, Sub()
			Try
				Dim row = _catalog.Add()
				' Selecting the view that wraps the new row raises SelectionChanged, so SelectRow
				' loads the row before focus moves to the name box. Single throws unless exactly
				' one view matches, and that error is shown through ShowError.
				_grid.SelectedItem = _catalog.Table.DefaultView.Cast(Of DataRowView).Single(Function(v) ReferenceEquals(v.Row, row))
				_inputs("NOMBRE").Focus()
			Catch ex As Exception
				ShowError(ex)
			End Try
		End Sub
		AddHandler _delete.Click, Sub()
			If _row Is Nothing Then Return
			Try
				_catalog.Remove(_row)
				' SelectRow is called directly so the form reloads even when the selected index
				' does not change and no SelectionChanged event fires.
				_grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
				SelectRow()
			Catch ex As Exception
				ShowError(ex)
			End Try
		End Sub
		DockPanel.SetDock(actions, Dock.Top)
		listPanel.Children.Add(actions)
		' Binding paths are the table's column names, and the second item of each pair is the
		' localization key for the header.
		For Each item In {("NOMBRE", "Name"), ("TIPO", "Type"), ("HOST", "Host"), ("PORT", "Port")}
			_grid.Columns.Add(New DataGridTextColumn With {.Header = T(item.Item2), .Binding = New Binding(item.Item1), .Width = New DataGridLength(1, DataGridLengthUnitType.Star)})
		Next
		_grid.ItemsSource = _catalog.Table.DefaultView
		listPanel.Children.Add(_grid)
		layout.Children.Add(listPanel)

		' Password and type use dedicated controls, and every other field gets a TextBox in
		' _inputs keyed by its column name, which SelectRow walks.
		For Each item In {("NOMBRE", "Name"), ("TIPO", "Type"), ("HOST", "Host"), ("PORT", "Port"), ("USER", "User"), ("PASSWORD", "Password"), ("DATABASE", "Database")}
			_form.Children.Add(New TextBlock With {.Text = T(item.Item2), .Margin = New Thickness(0, 0, 0, 3)})
			Dim editor As Control
			If item.Item1 = "PASSWORD" Then
				editor = _password
			ElseIf item.Item1 = "TIPO" Then
				editor = _type
				For Each engine In {"PostgreSQL", "MySQL (MariaDB)", "MySQL"}
					_type.Items.Add(engine)
				Next
			Else
				Dim input As New TextBox
				editor = input
				_inputs.Add(item.Item1, input)
				Dim key = item.Item1
				' Each keystroke goes straight into the row's column, unless SelectRow is loading
				' or no row is selected.
				AddHandler input.TextChanged, Sub() If Not _loading AndAlso _row IsNot Nothing Then _row(key) = input.Text
			End If
			editor.MinHeight = 27 : editor.Margin = New Thickness(0, 0, 0, 9)
			_form.Children.Add(editor)
		Next
		' The password is kept in the row's _EDITOR_PASSWORD column, not in PASSWORD.
		AddHandler _password.PasswordChanged, Sub() If Not _loading AndAlso _row IsNot Nothing Then _row("_EDITOR_PASSWORD") = _password.Password
		AddHandler _type.SelectionChanged, Sub()
			If _loading OrElse _row Is Nothing OrElse _type.SelectedItem Is Nothing Then Return
			_row("TIPO") = CStr(_type.SelectedItem)
			' The port is replaced only when it is blank or still holds one of the two defaults,
			' so a custom port such as 5433 is kept. Index 0 (PostgreSQL) gets 5432, and both
			' MySQL entries get 3306.
			If String.IsNullOrWhiteSpace(_inputs("PORT").Text) OrElse {"5432", "3306"}.Contains(_inputs("PORT").Text.Trim()) Then _inputs("PORT").Text = If(_type.SelectedIndex = 0, "5432", "3306")
		End Sub
		_test.Content = T("Test") : _test.Padding = New Thickness(12, 5, 12, 5)
		_form.Children.Add(_test)
		AddHandler _test.Click, AddressOf TestClicked
		Dim formScroll As New ScrollViewer With {.Content = _form, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
		Grid.SetColumn(formScroll, 1)
		layout.Children.Add(formScroll)
		root.Children.Add(layout)
		Me.Content = root
		AddHandler _grid.SelectionChanged, Sub() SelectRow()
		' Cancelling makes the awaited test end with OperationCanceledException, and _closed keeps
		' TestClicked's Finally from re-enabling controls.
		AddHandler Me.Closed, Sub()
			_closed = True
			_cancellation?.Cancel()
		End Sub
		' SelectRow is called explicitly so the form starts disabled when the table is empty and
		' no selection event fires.
		_grid.SelectedIndex = If(_grid.Items.Count > 0, 0, -1)
		SelectRow()
	End Sub

	Private Sub SelectRow()
		_loading = True
		_row = TryCast(_grid.SelectedItem, DataRowView)?.Row
		For Each input As KeyValuePair(Of String, TextBox) In _inputs
			input.Value.Text = If(_row Is Nothing, "", DatabaseConnectionsCatalog.Text(_row, input.Key))
		Next
		_type.SelectedItem = If(_row Is Nothing, Nothing, DatabaseConnectionsCatalog.Text(_row, "TIPO"))
		_password.Password = If(_row Is Nothing, "", DatabaseConnectionsCatalog.Text(_row, "_EDITOR_PASSWORD"))
		_form.IsEnabled = _row IsNot Nothing : _delete.IsEnabled = _row IsNot Nothing
		' The status is cleared so that a message from the previous row does not carry over.
		_loading = False : _status.Text = ""
	End Sub

	Private Sub SaveClicked(sender As Object, e As RoutedEventArgs)
		Try
			_catalog.Save()
			' Setting DialogResult closes the dialog; if Save throws, the dialog stays open and
			' shows the error instead.
			DialogResult = True
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub

	Private Sub ShowError(ex As Exception)
		' Exception messages that equal one of these codes are used as localization keys, and any
		' other message shows the generic Failed text.
		Dim code = If({"Invalid", "Duplicate", "InvalidCode", "Referenced", "Changed"}.Contains(ex.Message), ex.Message, "Failed")
		_status.Text = T(code)
	End Sub

	Private Async Sub TestClicked(sender As Object, e As RoutedEventArgs)
		' This guard prevents a second test while one is running.
		If _row Is Nothing OrElse _cancellation IsNot Nothing Then Return
		Dim cancellation As New CancellationTokenSource
		_cancellation = cancellation
		' Everything that could change or replace _row is disabled while the test runs.
		_form.IsEnabled = False : _grid.IsEnabled = False : _add.IsEnabled = False : _delete.IsEnabled = False : _save.IsEnabled = False
		_status.Text = T("Testing")
		Try
			Await DatabaseConnectionsCatalog.TestAsync(DatabaseConnectionsCatalog.Connection(_row), cancellation.Token)
			If Not _closed Then _status.Text = T("Connected")
		Catch ex As OperationCanceledException
		Catch ex As Exception
			If Not _closed Then ShowError(ex)
		Finally
			' The field is cleared before disposal so a new test can start. Form and Delete are
			' re-enabled only if a row is still selected.
			_cancellation = Nothing : cancellation.Dispose()
			If Not _closed Then _form.IsEnabled = _row IsNot Nothing : _grid.IsEnabled = True : _add.IsEnabled = True : _delete.IsEnabled = _row IsNot Nothing : _save.IsEnabled = True
		End Try
	End Sub
End Class
