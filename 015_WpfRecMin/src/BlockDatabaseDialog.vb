' Runs one of four bulk database operations for a block group of the project: deleting its blocks'
' rows, setting one column to a constant, inserting or overwriting block rows in a chosen
' destination table, or writing a numeric model field's values into a column. Changing the source
' or operation flows through UpdateDestination and UpdateOperation into LoadFields, which reads
' the destination schema on a background task. UpdateStart then enables the start button only when
' that schema still matches the current selection. DeleteBlocks captures a snapshot, asks for
' confirmation and runs a single updater call off the UI thread. While it runs, _cancellation is
' non-null, and every enable check in the class treats that as the busy state.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports MelviLor
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Operation index 0 deletes, 1 changes a field, 2 inserts and 3 saves model values. This follows
''' the order in which BuildModernInterface adds the items, and every SelectedIndex test in the
''' class depends on that order.
''' </summary>
Public Class BlockDatabaseDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up a key in the BlockDatabase section, with args used for formatting. Exception
    ''' messages are also passed through here, so ArgumentException messages raised by the data
    ''' layer double as resource keys.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BlockDatabase", key, args)
    End Function

    ''' <summary>
    ''' Pairs a schema column with its checkbox so SelectedInsertFields can map the checked boxes
    ''' back to columns.
    ''' </summary>
    Private Class InsertChoice
        Property Column As DbColumnInfo
        Property Check As CheckBox
    End Class

    ''' <summary>
    ''' Name is shown through DisplayMemberPath. Index is the position of the group in
    ''' _project.Bloques.Groups, not the position in the combo box.
    ''' </summary>
    Public Class Choice
        Property Name As String
        Property Index As Integer
    End Class

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _updater As BlockDatabaseUpdater
    ''' <summary>
    ''' Returns True to proceed. The constructor defaults it to a Yes/No warning box whose default
    ''' answer is No.
    ''' </summary>
    Private ReadOnly _confirm As Func(Of String, Boolean)
    ''' <summary>
    ''' Receives the report text. Its Boolean result is not inspected in this class.
    ''' </summary>
    Private ReadOnly _clipboard As Func(Of String, Boolean)
    Private ReadOnly _source As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _operation As New ComboBox() With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _destination As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _report As New TextBox() With {.IsReadOnly = True, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .MinHeight = 150, .MaxHeight = 280,
        .Padding = New Thickness(8), .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _progress As New ProgressBar() With {.Height = 12, .Minimum = 0, .Maximum = 100}
    Private ReadOnly _start As New Button() With {.MinWidth = 120, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _copy As New Button() With {.MinWidth = 100, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6), .IsEnabled = False}
    Private ReadOnly _close As New Button() With {.MinWidth = 90, .Margin = New Thickness(4), .Padding = New Thickness(10, 6, 10, 6)}
    Private ReadOnly _fieldPanel As New StackPanel() With {.Visibility = Visibility.Collapsed}
    Private ReadOnly _field As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _fieldLabel As New TextBlock()
    Private ReadOnly _typeInfo As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _value As New TextBox() With {.Margin = New Thickness(0, 4, 0, 6), .Padding = New Thickness(5)}
    Private ReadOnly _nullValue As New CheckBox() With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _valueError As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _reloadFields As New Button() With {.HorizontalAlignment = HorizontalAlignment.Left, .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(0, 0, 0, 6)}
    ''' <summary>
    ''' Non-null only while a schema read is in flight. The enable checks treat it as "schema busy",
    ''' and LoadFields uses it to tell whether its own load is still the current one.
    ''' </summary>
    Private _schemaCancellation As CancellationTokenSource
    ''' <summary>
    ''' Together with _schemaContext, records the source index and context object that
    ''' _allInsertFields was loaded for. Starting is allowed only when both still match the current
    ''' selection.
    ''' </summary>
    Private _schemaSource As Integer = -1
    Private _schemaContext As BlockDataSourceContext
    ''' <summary>
    ''' Together with _loadingContext, records the source and context of the in-flight load.
    ''' LoadFields uses them to ignore a repeated request for the same target.
    ''' </summary>
    Private _loadingSource As Integer = -1
    Private _loadingContext As BlockDataSourceContext
    ''' <summary>
    ''' Set while ItemsSource or SelectedItem is replaced in code, so the SelectionChanged handlers
    ''' do not react to programmatic changes.
    ''' </summary>
    Private _refreshing As Boolean
    ''' <summary>
    ''' Non-null exactly while DeleteBlocks runs an operation, which makes it the busy flag. The
    ''' progress callbacks compare against it to drop late reports.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Cleared when the window closes or the project is deactivated. Async continuations check it
    ''' before touching the UI.
    ''' </summary>
    Private _active As Boolean = True
    ''' <summary>
    ''' Set when a close is vetoed during a running operation. DeleteBlocks calls Close again in its
    ''' Finally block.
    ''' </summary>
    Private _closingRequested As Boolean

    ''' <summary>
    ''' Builds the insert controls and appends them to panel. The insert-related fields declared
    ''' further down are instance initializers, so they already exist when BuildModernInterface
    ''' calls this from the constructor.
    ''' </summary>
    Private Sub InitializeInsertPanel(panel As StackPanel)
        _insertPanel.Children.Add(Localized(New TextBlock() With {.Text = T("InsertDestination")}, TextBlock.TextProperty, "BlockDatabase", "InsertDestination"))
        _insertPanel.Children.Add(_insertDestination)
        _insertDestination.Foreground = Brushes.Black
        _insertDestination.Background = Brushes.White
        Localize(_overwrite, ContentControl.ContentProperty, "BlockDatabase", "Overwrite")
        _overwrite.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _insertPanel.Children.Add(_overwrite)
        _insertPanel.Children.Add(Localized(New TextBlock() With {.Text = T("InsertFields")}, TextBlock.TextProperty, "BlockDatabase", "InsertFields"))
        _insertPanel.Children.Add(New ScrollViewer With {.Content = _insertFields, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .MaxHeight = 160})
        Localize(_reloadInsertFields, ContentControl.ContentProperty, "BlockDatabase", "ReloadFields")
        _insertPanel.Children.Add(_reloadInsertFields)
        _insertInfo.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        _insertPanel.Children.Add(_insertInfo)
        panel.Children.Add(_insertPanel)
        ' Picking another destination clears Overwrite, so overwriting has to be chosen again for
        ' each table. The check on _refreshing keeps programmatic reselection from clearing it.
        AddHandler _insertDestination.SelectionChanged, Sub()
                                                            If Not _refreshing Then
                                                                _overwrite.IsChecked = False
                                                                UpdateDestination()
                                                            End If
                                                        End Sub
        ' Forces a new schema read even when the cached schema would match.
        AddHandler _reloadInsertFields.Click, Sub() LoadFields(True)
    End Sub

    ''' <summary>
    ''' Returns the insert destination's context for operation 2, and the source group's context for
    ''' every other operation. It returns Nothing when the project is disposed or nothing is
    ''' selected. Callers compare the result with ReferenceEquals against _schemaContext, so a
    ''' loaded schema counts as current only when DestinationContext yields that same object again.
    ''' </summary>
    Private Function SelectedDatabaseContext() As BlockDataSourceContext
        If _project.IsDisposed Then Return Nothing
        Dim source = TryCast(_source.SelectedItem, Choice)
        If source Is Nothing Then Return Nothing
        If _operation.SelectedIndex = 2 Then
            Dim destination = TryCast(_insertDestination.SelectedItem, Choice)
            Return If(destination Is Nothing, Nothing, BlockDatabaseOperations.DestinationContext(_project, destination.Index))
        End If
        Return BlockDatabaseOperations.DestinationContext(_project, source.Index)
    End Function

    ''' <summary>
    ''' Lists every group that has a database context, labelled "group — table". The previous choice
    ''' is kept only when the source is unchanged and that group is still listed. Otherwise the
    ''' source's own group is preferred, then the first entry. For example, with source 2 and
    ''' destination 5 still present, 5 stays selected. When the source switches to 3, group 3 is
    ''' selected if it has a database, and otherwise the first item.
    ''' </summary>
    Private Sub RefreshInsertDestinations(source As Integer)
        Dim selected = TryCast(_insertDestination.SelectedItem, Choice)
        Dim items = Enumerable.Range(0, _project.Bloques.Groups.Count) _
            .Where(Function(i) BlockDatabaseOperations.DestinationContext(_project, i) IsNot Nothing) _
            .Select(Function(i) New Choice With {.Index = i, .Name = _project.Bloques.Groups(i).Name & " — " & BlockDatabaseOperations.DestinationContext(_project, i).DatabaseInfo.NombreTablaBlks}).ToList()
        ' sameSource must be computed before _insertSource is overwritten on the next line.
        Dim sameSource = source = _insertSource
        _insertSource = source
        ' Suppresses the destination handler, which would otherwise clear Overwrite and run
        ' UpdateDestination in the middle of the rebuild.
        _refreshing = True
        _insertDestination.ItemsSource = items
        Dim matchingSelection = If(sameSource AndAlso selected IsNot Nothing,
            items.FirstOrDefault(Function(c) c.Index = selected.Index), Nothing)
        _insertDestination.SelectedItem = If(matchingSelection,
            If(items.FirstOrDefault(Function(c) c.Index = source),
            items.FirstOrDefault()))
        _refreshing = False
        ' Overwrite is reset only when the source actually changed, not when the same source is
        ' refreshed.
        If Not sameSource Then _overwrite.IsChecked = False
    End Sub

    ''' <summary>
    ''' Rebuilds the insert checklist from the loaded schema. The key columns are shown checked and
    ''' disabled, with ID added as an automatic key only for RecMinFree destinations. The optional
    ''' columns are schema columns whose name matches, case-insensitively, a field of the source
    ''' group or its colour field, and which CanInsertField accepts. Example: group fields Ley and
    ''' Densidad with colour field Color, and schema columns IDX, IDY, IDZ, LEY, COLOR, OTRO: LEY
    ''' and COLOR are offered if insertable, and OTRO never is.
    ''' </summary>
    Private Sub BuildInsertFields()
        _insertFields.Children.Clear()
        _insertChoices.Clear()
        ' Before a schema has loaded, or after a load fails, the list stays empty.
        If _allInsertFields Is Nothing Then Return
        Dim destination = SelectedDatabaseContext()
        Dim source = TryCast(_source.SelectedItem, Choice)
        If destination Is Nothing OrElse source Is Nothing Then Return
        Dim recMinFree = BlockDatabaseUpdater.IsRecMinFree(destination)
        Dim mandatory = If(recMinFree, {"IDX", "IDY", "IDZ", "ID"}, {"IDX", "IDY", "IDZ"})
        For Each key In mandatory
            Dim keyCheck = Localized(New CheckBox() With {
                .Content = T(If(key = "ID", "AutomaticId", "MandatoryKey"), key),
                .IsChecked = True,
                .IsEnabled = False,
                .Margin = New Thickness(0, 3, 0, 3)
            }, ContentControl.ContentProperty, "BlockDatabase", If(key = "ID", "AutomaticId", "MandatoryKey"), key)
            keyCheck.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            _insertFields.Children.Add(keyCheck)
        Next
        Dim group = _project.Bloques.Groups(source.Index)
        Dim modelFields = New HashSet(Of String)(group.Fields.Select(Function(f) f.Name), StringComparer.OrdinalIgnoreCase)
        If Not String.IsNullOrWhiteSpace(group.ColorFieldName) Then modelFields.Add(group.ColorFieldName)
        For Each column In _allInsertFields.Where(Function(c) modelFields.Contains(c.Name) AndAlso BlockDatabaseUpdater.CanInsertField(destination, c))
            Dim check As New CheckBox() With {
                .Content = column.Name & " (" & column.DataType.Name & ")",
                .IsChecked = False,
                .Margin = New Thickness(0, 3, 0, 3)
            }
            check.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            _insertChoices.Add(New InsertChoice() With {.Column = column, .Check = check})
            _insertFields.Children.Add(check)
        Next
        ' The extra hint line appears only for RecMinFree destinations, matching the automatic ID
        ' key shown above.
        _insertInfo.Text = T("InsertHint") & If(recMinFree, Environment.NewLine & T("LegacyIdHint"), "")
    End Sub

    ''' <summary>
    ''' IsChecked is a nullable Boolean, so comparing it with True treats an indeterminate state as
    ''' unchecked.
    ''' </summary>
    Private Function SelectedInsertFields() As DbColumnInfo()
        Return _insertChoices.Where(Function(c) c.Check.IsChecked = True).Select(Function(c) c.Column).ToArray()
    End Function

    ''' <summary>
    ''' Builds the column list shown in the confirmation and report, with the same key columns
    ''' BuildInsertFields shows prepended. Example: a RecMinFree destination with LEY checked gives
    ''' "IDX, IDY, IDZ, ID, LEY".
    ''' </summary>
    Private Function InsertFieldNames(context As BlockDataSourceContext, fields As IEnumerable(Of DbColumnInfo)) As String
        Dim separator = ", "
        Dim mandatory = If(BlockDatabaseUpdater.IsRecMinFree(context), {"IDX", "IDY", "IDZ", "ID"}, {"IDX", "IDY", "IDZ"})
        Return String.Join(separator, mandatory.Concat(fields.Select(Function(c) c.Name)))
    End Function

    Private ReadOnly _insertPanel As New StackPanel() With {.Visibility = Visibility.Collapsed, .Margin = New Thickness(0, 12, 0, 0)}
    Private ReadOnly _insertDestination As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 10)}
    Private ReadOnly _overwrite As New CheckBox() With {.IsChecked = False, .Margin = New Thickness(0, 0, 0, 10)}
    Private ReadOnly _insertFields As New StackPanel()
    Private ReadOnly _insertInfo As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8)}
    Private ReadOnly _reloadInsertFields As New Button() With {.HorizontalAlignment = HorizontalAlignment.Left, .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(0, 6, 0, 6)}
    ''' <summary>
    ''' Full column list from the last successful schema read. It is Nothing while a read is loading
    ''' or after it fails, and both the insert check and the model-value check require it.
    ''' </summary>
    Private _allInsertFields As List(Of DbColumnInfo)
    ''' <summary>
    ''' Source index the destination list was last built for. It starts at -1, so the first refresh
    ''' always counts as a source change.
    ''' </summary>
    Private _insertSource As Integer = -1
    Private ReadOnly _insertChoices As New List(Of InsertChoice)
    Private ReadOnly _constantValuePanel As New StackPanel()
    Private ReadOnly _modelValuePanel As New StackPanel() With {.Visibility = Visibility.Collapsed}
    Private ReadOnly _modelField As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _createColumn As New CheckBox() With {.Margin = New Thickness(0, 4, 0, 6)}
    ''' <summary>
    ''' The default name matches the model field that RefreshModelFields prefers.
    ''' </summary>
    Private ReadOnly _newColumnName As New TextBox() With {.Text = "FRACCION_T3", .Margin = New Thickness(0, 4, 0, 6), .Padding = New Thickness(4)}
    Private ReadOnly _storePercent As New CheckBox() With {.Margin = New Thickness(0, 4, 0, 6)}

    ''' <summary>
    ''' Builds the model-value controls inside _fieldPanel and wires every input to re-evaluate the
    ''' start button.
    ''' </summary>
    Private Sub InitializeModelValues()
        For Each check In {_createColumn, _storePercent}
            check.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Next
        _modelValuePanel.Children.Add(Localized(New TextBlock() With {.Text = T("ModelField")}, TextBlock.TextProperty, "BlockDatabase", "ModelField"))
        _modelValuePanel.Children.Add(_modelField)
        Localize(_createColumn, ContentControl.ContentProperty, "BlockDatabase", "CreateColumn")
        _modelValuePanel.Children.Add(_createColumn)
        _modelValuePanel.Children.Add(_newColumnName)
        Localize(_storePercent, ContentControl.ContentProperty, "BlockDatabase", "StorePercent")
        _modelValuePanel.Children.Add(_storePercent)
        _modelValuePanel.Children.Add(Localized(New TextBlock() With {
            .Text = T("ModelValuesHint"), .TextWrapping = TextWrapping.Wrap
        }, TextBlock.TextProperty, "BlockDatabase", "ModelValuesHint"))
        _fieldPanel.Children.Add(_modelValuePanel)
        For Each editor As Control In {_modelField, _newColumnName}
            editor.Foreground = Brushes.Black
            editor.Background = Brushes.White
        Next
        ' Choosing a model field copies its name into the new-column box and selects the existing
        ' column of the same name, ignoring case. This way both the create path and the
        ' existing-column path default to that name.
        AddHandler _modelField.SelectionChanged, Sub()
                                                     Dim field = TryCast(_modelField.SelectedItem, BlockFieldDef)
                                                     If field IsNot Nothing Then
                                                         _newColumnName.Text = field.Name
                                                         Dim column = _field.Items.Cast(Of DbColumnInfo)().FirstOrDefault(
                                                             Function(c) String.Equals(c.Name, field.Name, StringComparison.OrdinalIgnoreCase))
                                                         If column IsNot Nothing Then _field.SelectedItem = column
                                                     End If
                                                     UpdateStart()
                                                 End Sub
        AddHandler _createColumn.Checked, Sub() UpdateStart()
        AddHandler _createColumn.Unchecked, Sub() UpdateStart()
        AddHandler _newColumnName.TextChanged, Sub() UpdateStart()
        AddHandler _storePercent.Checked, Sub() UpdateStart()
        AddHandler _storePercent.Unchecked, Sub() UpdateStart()
    End Sub

    ''' <summary>
    ''' Offers only the Double, Integer and Boolean fields of the source group, or an empty list
    ''' when there is no source. It keeps the previously selected name (a case-sensitive match
    ''' here), then tries FRACCION_T3, then takes the first field.
    ''' </summary>
    Private Sub RefreshModelFields()
        Dim source = TryCast(_source.SelectedItem, Choice)
        Dim selectedName = TryCast(_modelField.SelectedItem, BlockFieldDef)?.Name
        Dim fields = If(source Is Nothing, New List(Of BlockFieldDef),
            _project.Bloques.Groups(source.Index).Fields.Where(Function(f) f.DataType = BlockFieldType.Double OrElse
            f.DataType = BlockFieldType.Integer OrElse f.DataType = BlockFieldType.Boolean).ToList())
        _modelField.ItemsSource = fields
        _modelField.SelectedItem = If(fields.FirstOrDefault(Function(f) f.Name = selectedName),
            If(fields.FirstOrDefault(Function(f) f.Name = "FRACCION_T3"), fields.FirstOrDefault()))
    End Sub

    ''' <summary>
    ''' Start gating for operation 3. It needs the dialog to be idle and a loaded schema that
    ''' belongs to the current source and the same context object, plus a selected model field and a
    ''' valid target column.
    ''' </summary>
    Private Sub UpdateModelStart()
        Dim source = TryCast(_source.SelectedItem, Choice)
        Dim destination = SelectedDatabaseContext()
        Dim create = _createColumn.IsChecked
        ' The name box is editable only when a new column is requested. The existing-column
        ' selector is disabled in that case, because the target will be the new column.
        _newColumnName.IsEnabled = create AndAlso _cancellation Is Nothing
        _field.IsEnabled = Not create AndAlso _cancellation Is Nothing AndAlso _schemaCancellation Is Nothing
        Dim canStart = _active AndAlso _cancellation Is Nothing AndAlso _schemaCancellation Is Nothing AndAlso
            source IsNot Nothing AndAlso destination IsNot Nothing AndAlso _allInsertFields IsNot Nothing AndAlso
            _schemaSource = source.Index AndAlso ReferenceEquals(destination, _schemaContext) AndAlso
            _modelField.SelectedItem IsNot Nothing
        _valueError.Text = ""
        If create = True Then
            Dim columnName = _newColumnName.Text.Trim()
            ' Requires a letter followed by up to 62 letters, digits or underscores, which allows
            ' 1 to 63 characters. It also rejects the key names in any case. So FRACCION_T3
            ' passes, while 2FRAC and Id fail.
            Dim validName = Regex.IsMatch(columnName, "^[A-Za-z][A-Za-z0-9_]{0,62}$") AndAlso
                Array.IndexOf({"idx", "idy", "idz", "id"}, columnName.ToLowerInvariant()) < 0
            canStart = canStart AndAlso validName
            If Not validName Then
                Localize(_valueError, TextBlock.TextProperty, "BlockDatabase", "InvalidFieldName")
            End If
            ' Runs after the name check, so a name that already exists in the schema shows
            ' FieldExists. For example, typing LEY against a table with a LEY column blocks the
            ' start with that message.
            If _allInsertFields IsNot Nothing AndAlso _allInsertFields.Any(Function(c) _
                String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase)) Then
                canStart = False
                Localize(_valueError, TextBlock.TextProperty, "BlockDatabase", "FieldExists")
            End If
        Else
            ' An existing target must be updatable and of numeric kind, because model values are
            ' numbers.
            Dim column = TryCast(_field.SelectedItem, DbColumnInfo)
            canStart = canStart AndAlso column IsNot Nothing AndAlso
                BlockDatabaseUpdater.CanUpdateField(column) AndAlso
                DatabaseFieldValue.Kind(column) = DatabaseFieldKind.Number
        End If
        ' The percent option applies only to fields computed with T3ColumnQuadrature. With no
        ' selected field the comparison is not True, so the checkbox ends disabled.
        _storePercent.IsEnabled = TryCast(_modelField.SelectedItem, BlockFieldDef)?.CalculationMethod = "T3ColumnQuadrature"
        ' Unchecking here keeps a hidden percent choice from sending scale 100 in DeleteBlocks.
        If Not _storePercent.IsEnabled Then _storePercent.IsChecked = False
        _start.IsEnabled = canStart
    End Sub

    ''' <summary>
    ''' Builds the progress reporter for the field-update and model-value operations. The report is
    ''' rendered on every update and once a second from the timer, so the elapsed time keeps moving
    ''' between updates. The timer is handed back ByRef so the caller can stop it. Stage Comparing
    ''' maps to UpdateStageComparing and Writing maps to UpdateStageWriting. Any other stage maps to
    ''' InsertStage plus its name, for example Validating becomes InsertStageValidating. Once
    ''' cancellation is requested, RollingBack is shown instead.
    ''' </summary>
    Private Function TrackFieldUpdate(heading As String, cancellation As CancellationTokenSource,
                                      ByRef timer As DispatcherTimer) As IProgress(Of BlockDatabaseDeleteProgress)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim current As New BlockDatabaseDeleteProgress("Validating", 0, 0, 0)
        Dim render As Action = Sub()
                                   ' Drops renders after this operation has ended or been
                                   ' replaced, or after the dialog has been deactivated.
                                   If _cancellation IsNot cancellation OrElse Not _active Then Return
                                   Dim stage = If(cancellation.IsCancellationRequested, "RollingBack", current.Stage)
                                   Dim friendly = If(stage = "Comparing", "UpdateStageComparing",
                                                     If(stage = "Writing", "UpdateStageWriting", "InsertStage" & stage))
                                   _report.Text = heading & Environment.NewLine & Environment.NewLine &
                                       T("UpdateBulkProgress", T(friendly), current.Processed, current.Total,
                                         current.Deleted, watch.Elapsed.ToString("hh\:mm\:ss"))
                               End Sub
        timer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
        AddHandler timer.Tick, Sub() render()
        timer.Start()
        ' A Progress created on the UI thread posts its callbacks back to that thread, so render
        ' can write to _report directly.
        Return New Progress(Of BlockDatabaseDeleteProgress)(Sub(update)
                                                                current = update
                                                                render()
                                                            End Sub)
    End Function

    Public Sub New(project As ProyectoGeom, selected As Integer,
            Optional updater As BlockDatabaseUpdater = Nothing,
            Optional confirm As Func(Of String, Boolean) = Nothing,
            Optional clipboard As Func(Of String, Boolean) = Nothing)
        _project = project
        ' When no updater is supplied, one is constructed with Nothing as its argument.
        _updater = If(updater, New BlockDatabaseUpdater(Nothing))
        _confirm = If(confirm, Function(message As String) MessageBox.Show(Me, message, T("ConfirmTitle"),
            MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes)
        _clipboard = If(clipboard, New Func(Of String, Boolean)(AddressOf CalculationClipboard.TryCopy))
        Localize(Me, TitleProperty, "BlockDatabase", "Title")
        Width = 660
        ' BuildModernInterface, called below, replaces these size settings with its own width,
        ' height limits and manual sizing.
        SizeToContent = SizeToContent.Height
        MaxHeight = Math.Max(420, SystemParameters.WorkArea.Height - 60)
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Window-local brushes that the controls pick up through SetResourceReference.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        BuildModernInterface()
        AddHandler _source.SelectionChanged, Sub()
                                                 If Not _refreshing Then UpdateDestination()
                                             End Sub
        ' A user change of operation passes True, which forces a schema reload and clears
        ' Overwrite for inserts.
        AddHandler _operation.SelectionChanged, Sub() UpdateOperation(True)
        AddHandler _field.SelectionChanged, Sub() UpdateFieldControls()
        AddHandler _value.TextChanged, Sub() UpdateStart()
        AddHandler _nullValue.Checked, Sub() UpdateFieldControls()
        AddHandler _nullValue.Unchecked, Sub() UpdateFieldControls()
        AddHandler _reloadFields.Click, Sub() LoadFields(True)
        ' Fills the sources and runs UpdateDestination, which starts the first schema load when
        ' the selected operation needs one.
        RefreshSources(selected)
        AddHandler _start.Click, AddressOf DeleteBlocks
        AddHandler _copy.Click, Sub() _clipboard.Invoke(_report.Text)
        AddHandler _close.Click, Sub() Close()
        ' The handler is removed again in Closed, so the project stops calling into a closed
        ' dialog.
        AddHandler _project.ProyectoModificado, AddressOf SourcesChanged
        AddHandler Closed, Sub()
                               _active = False
                               CancelFieldLoad()
                               RemoveHandler _project.ProyectoModificado, AddressOf SourcesChanged
                           End Sub
        ' Closing while an operation runs cancels the operation, disables Close and vetoes this
        ' close. DeleteBlocks calls Close again from its Finally block once _closingRequested is
        ' set.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation Is Nothing Then Return
                                _closingRequested = True
                                _cancellation.Cancel()
                                _close.IsEnabled = False
                                e.Cancel = True
                            End Sub
    End Sub

    ''' <summary>
    ''' Rebuilds the source list and keeps the group at index selected if it is still a source,
    ''' otherwise taking the first. For example, if group 4 no longer qualifies, the first source is
    ''' chosen. It then refreshes the insert destinations and the destination text.
    ''' </summary>
    Private Sub RefreshSources(selected As Integer)
        Dim items = BlockDatabaseOperations.Sources(_project).Select(Function(i) _
            New Choice With {.Index = i, .Name = _project.Bloques.Groups(i).Name}).ToList()
        _refreshing = True
        _source.ItemsSource = items
        _source.SelectedItem = If(items.FirstOrDefault(Function(c) c.Index = selected),
            items.FirstOrDefault())
        _refreshing = False
        Dim chosen = TryCast(_source.SelectedItem, Choice)
        ' Passes -1 when there are no sources, so the destination refresh counts as a source
        ' change.
        RefreshInsertDestinations(If(chosen Is Nothing, -1, chosen.Index))
        UpdateDestination()
    End Sub

    ''' <summary>
    ''' Shows one of three states: no sources, no database for the current choice, or the
    ''' destination summary. It then calls UpdateOperation without forcing a reload, so a schema
    ''' that still matches is reused.
    ''' </summary>
    Private Sub UpdateDestination()
        Dim source = TryCast(_source.SelectedItem, Choice)
        Dim destination = SelectedDatabaseContext()
        If source Is Nothing Then
            Localize(_destination, TextBlock.TextProperty, "BlockDatabase", "NoSources")
        ElseIf destination Is Nothing Then
            Localize(_destination, TextBlock.TextProperty, "BlockDatabase", "NoDatabaseSource")
        Else
            Localize(_destination, TextBlock.TextProperty, "BlockDatabase",
                     If(_operation.SelectedIndex = 2, "InsertDestinationSummary", "Destination"),
                     BlockDatabaseOperations.Destination(destination))
        End If
        UpdateOperation()
    End Sub

    ''' <summary>
    ''' The fields are cleared before Cancel runs. The cancelled load then sees that
    ''' _schemaCancellation no longer refers to its own source, and leaves the UI state alone. That
    ''' load disposes the source itself.
    ''' </summary>
    Private Sub CancelFieldLoad()
        Dim cancellation = _schemaCancellation
        _schemaCancellation = Nothing
        _loadingSource = -1
        _loadingContext = Nothing
        cancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' Operations 1 and 3 use the field panel and operation 2 uses the insert panel. Operation 0
    ''' needs no schema, so any pending load is cancelled and only the start button is re-evaluated.
    ''' </summary>
    Private Sub UpdateOperation(Optional forceReload As Boolean = False)
        Dim usesFields = _operation.SelectedIndex = 1 OrElse _operation.SelectedIndex = 3
        Dim isInsert = _operation.SelectedIndex = 2
        _fieldPanel.Visibility = If(usesFields, Visibility.Visible, Visibility.Collapsed)
        _insertPanel.Visibility = If(isInsert, Visibility.Visible, Visibility.Collapsed)
        ' Overwrite is cleared only on an explicit operation switch, not on refreshes that pass
        ' False.
        If isInsert AndAlso forceReload Then _overwrite.IsChecked = False
        Localize(_start, ContentControl.ContentProperty, "BlockDatabase",
                 If(_operation.SelectedIndex = 3, "SaveModelValues",
                 If(isInsert, "Insert", If(usesFields, "ChangeField", "Delete"))))
        _constantValuePanel.Visibility = If(_operation.SelectedIndex = 1, Visibility.Visible, Visibility.Collapsed)
        _modelValuePanel.Visibility = If(_operation.SelectedIndex = 3, Visibility.Visible, Visibility.Collapsed)
        Localize(_fieldLabel, TextBlock.TextProperty, "BlockDatabase",
                 If(_operation.SelectedIndex = 3, "DestinationColumn", "Field"))
        ' The model fields are refreshed before LoadFields, so LoadFields can prefer the current
        ' model field's name when it picks a column.
        If _operation.SelectedIndex = 3 Then RefreshModelFields()
        If usesFields OrElse isInsert Then
            LoadFields(forceReload)
        Else
            CancelFieldLoad()
            UpdateStart()
        End If
    End Sub

    ''' <summary>
    ''' Enables the null option only for nullable, updatable columns while the dialog is idle. The
    ''' value box is disabled when null is chosen. It also describes the column: its kind and CLR
    ''' type, the expected format using the current decimal separator, text length, decimal
    ''' precision and scale, integer range, nullability, and a read-only note.
    ''' </summary>
    Private Sub UpdateFieldControls()
        Dim column = TryCast(_field.SelectedItem, DbColumnInfo)
        Dim canEdit = column IsNot Nothing AndAlso BlockDatabaseUpdater.CanUpdateField(column)
        _nullValue.IsEnabled = canEdit AndAlso column.IsNullable AndAlso
            _cancellation Is Nothing AndAlso _schemaCancellation Is Nothing
        ' Clearing the null option when it is disabled keeps it from carrying over to a
        ' non-nullable column.
        If Not _nullValue.IsEnabled Then _nullValue.IsChecked = False
        _value.IsEnabled = canEdit AndAlso Not _nullValue.IsChecked AndAlso
            _cancellation Is Nothing AndAlso _schemaCancellation Is Nothing
        If column IsNot Nothing Then
            Dim description As New List(Of String) From {
                T("FieldType", T("Type" & DatabaseFieldValue.Kind(column).ToString()), column.DataType.Name),
                T("Expect" & DatabaseFieldValue.Kind(column).ToString(),
                  CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)}
            If DatabaseFieldValue.Kind(column) = DatabaseFieldKind.Text AndAlso column.MaxLength > 0 Then
                description.Add(T("TextLimit", column.MaxLength))
            End If
            If column.DataType Is GetType(Decimal) AndAlso column.NumericPrecision IsNot Nothing AndAlso
                    (column.NumericScale Is Nothing OrElse column.NumericScale >= 0) AndAlso
                    column.NumericScale IsNot Nothing AndAlso column.NumericScale <= 28 Then
                ' For a decimal(10,2) column this adds a limit of 10 digits with 2 decimals.
                description.Add(T("NumericLimit", column.NumericPrecision, column.NumericScale))
            End If
            If DatabaseFieldValue.Kind(column) = DatabaseFieldKind.Integer Then
                ' Reads the public shared MinValue and MaxValue fields of the column's CLR type
                ' through reflection. For Int16 this shows -32768 to 32767.
                description.Add(T("Range", column.DataType.GetField("MinValue").GetValue(Nothing),
                    column.DataType.GetField("MaxValue").GetValue(Nothing)))
            End If
            description.Add(T(If(column.IsNullable, "Nullable", "Required")))
            If Not canEdit Then description.Add(T("ReadOnlyField"))
            _typeInfo.Text = String.Join(Environment.NewLine, description)
        End If
        UpdateStart()
    End Sub

    ''' <summary>
    ''' Central rule for the start button. Operation 3 is delegated to UpdateModelStart. Delete
    ''' needs only an idle dialog and a source group with a database. Insert also needs a loaded
    ''' schema that matches both the current source and the destination context. Change also needs
    ''' an updatable column and a value that parses in the current culture.
    ''' </summary>
    Private Sub UpdateStart()
        If _operation.SelectedIndex = 3 Then
            UpdateModelStart()
            Return
        End If
        Dim source = TryCast(_source.SelectedItem, Choice)
        ' Uses the source group's own context, so Delete and Change are gated on the source table
        ' even though their schema comes from SelectedDatabaseContext.
        Dim destination = If(source Is Nothing OrElse _project.IsDisposed, Nothing,
            BlockDatabaseOperations.SourceContext(_project.Bloques.Groups(source.Index)))
        Dim canStart = _active AndAlso _cancellation Is Nothing AndAlso destination IsNot Nothing
        If _operation.SelectedIndex = 2 Then
            destination = SelectedDatabaseContext()
            canStart = _active AndAlso _cancellation Is Nothing AndAlso _schemaCancellation Is Nothing AndAlso
                destination IsNot Nothing AndAlso _allInsertFields IsNot Nothing AndAlso source IsNot Nothing AndAlso
                _schemaSource = source.Index AndAlso ReferenceEquals(destination, _schemaContext)
        End If
        _valueError.Text = ""
        If _operation.SelectedIndex = 1 Then
            Dim column = TryCast(_field.SelectedItem, DbColumnInfo)
            canStart = canStart AndAlso _schemaCancellation Is Nothing AndAlso column IsNot Nothing AndAlso
                BlockDatabaseUpdater.CanUpdateField(column)
            If canStart Then
                Try
                    DatabaseFieldValue.Parse(column, _value.Text, _nullValue.IsChecked,
                                             CultureInfo.CurrentCulture)
                Catch ex As ArgumentException
                    ' A failed parse is validation, not a runtime error: show the
                    ' message inline and keep the dialog active for correction.
                    Localize(_valueError, TextBlock.TextProperty, "BlockDatabase", ex.Message)
                    canStart = False
                End Try
            End If
        End If
        _start.IsEnabled = canStart
    End Sub

    ''' <summary>
    ''' Ignored while an operation runs or after deactivation. DeleteBlocks refreshes the sources
    ''' itself when it finishes.
    ''' </summary>
    Private Sub SourcesChanged()
        If _cancellation Is Nothing AndAlso _active AndAlso Not _project.IsDisposed Then
            Dim selected = TryCast(_source.SelectedItem, Choice)
            RefreshSources(If(selected Is Nothing, -1, selected.Index))
        End If
    End Sub

    ''' <summary>
    ''' Clears _active first so pending continuations stop updating the UI. If an operation is
    ''' running, the Closing handler vetoes the close and cancels the work, and Hide then removes
    ''' the window until DeleteBlocks closes it.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        CancelFieldLoad()
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub

    ''' <summary>
    ''' Async Sub started from event handlers and not awaited, so every failure is handled inside.
    ''' It returns early when the same load is already running, and reuses a schema that still
    ''' matches unless force is set. Otherwise it clears the cached schema and reads the columns on
    ''' a thread-pool task.
    ''' </summary>
    Private Async Sub LoadFields(Optional force As Boolean = False)
        If Not _active OrElse _cancellation IsNot Nothing OrElse _project.IsDisposed Then Return

        Dim source = TryCast(_source.SelectedItem, Choice)
        Dim destination = SelectedDatabaseContext()
        ' Return if the same load is already running.
        If Not force AndAlso destination IsNot Nothing AndAlso _schemaCancellation IsNot Nothing AndAlso
                _loadingSource = source.Index AndAlso ReferenceEquals(destination, _loadingContext) Then Return

        ' Reuse the exact schema already loaded for the selected source.
        If destination IsNot Nothing AndAlso Not force AndAlso
                _schemaSource = source.Index AndAlso ReferenceEquals(destination, _schemaContext) Then
            UpdateFieldControls()
            Return
        End If
        ' Cancels any earlier load before resetting state. That earlier load's continuation then
        ' fails the ownership check after its await and returns.
        CancelFieldLoad()
        _schemaSource = -1
        _schemaContext = Nothing
        _allInsertFields = Nothing
        _insertFields.Children.Clear()
        _insertChoices.Clear()
        ' The previous column name is kept so the same column can be reselected after the reload.
        Dim previousField = TryCast(_field.SelectedItem, DbColumnInfo)?.Name

        _field.ItemsSource = Nothing
        If destination Is Nothing Then
            Localize(_typeInfo, TextBlock.TextProperty, "BlockDatabase", "NoDatabaseSource")
            UpdateStart()
            Return
        End If

        Dim cancellation As New CancellationTokenSource()
        _schemaCancellation = cancellation
        _loadingSource = source.Index
        _loadingContext = destination
        _field.IsEnabled = False
        _reloadFields.IsEnabled = False
        _start.IsEnabled = False
        _value.IsEnabled = False
        _nullValue.IsEnabled = False
        Localize(_typeInfo, TextBlock.TextProperty, "BlockDatabase", "LoadingFields")
        Localize(_insertInfo, TextBlock.TextProperty, "BlockDatabase", "LoadingFields")
        _reloadInsertFields.IsEnabled = False

        Try
            ' The context is obtained on the UI thread before the task starts, and the background
            ' work only calls ReadFields with it. Insert reads the destination table, while every
            ' other operation reads the source group's table.
            Dim context = If(_operation.SelectedIndex = 2,
                BlockDatabaseOperations.CaptureDestination(_project,
                TryCast(_insertDestination.SelectedItem, Choice).Index),
                BlockDatabaseOperations.CaptureContext(_project, source.Index))
            Dim fields = Await Task.Run(Of List(Of DbColumnInfo))(
                Function() _updater.ReadFields(context, cancellation.Token), cancellation.Token)
            ' Discards the result if the dialog has closed, the project was disposed, or a newer
            ' load replaced this one while it was awaited.
            If Not _active OrElse _project.IsDisposed OrElse _schemaCancellation IsNot cancellation Then Return
            _schemaSource = source.Index
            ' Records which source and context object this schema belongs to. The start checks
            ' compare against these values by reference.
            _schemaContext = destination
            _allInsertFields = fields
            BuildInsertFields()
            ' Rebuild the field selector, keeping the prior selection (or the
            ' model-value default) and falling back to the first updatable column.
            Dim updatable = fields.Where(Function(c) BlockDatabaseUpdater.CanUpdateField(c)).ToArray()
            _field.ItemsSource = updatable
            ' In model-value mode with no earlier column, the model field's name is preferred. For
            ' example, model field FRACCION_T3 selects an updatable FRACCION_T3 column if one
            ' exists, and otherwise the first updatable column.
            Dim preferred = If(_operation.SelectedIndex = 3 AndAlso String.IsNullOrEmpty(previousField),
                TryCast(_modelField.SelectedItem, BlockFieldDef)?.Name, previousField)
            _field.SelectedItem = If(updatable.FirstOrDefault(Function(c) String.Equals(c.Name, preferred, StringComparison.OrdinalIgnoreCase)),
                updatable.FirstOrDefault())
            If updatable.Length = 0 Then Localize(_typeInfo, TextBlock.TextProperty, "BlockDatabase", "NoFields")
        Catch ex As OperationCanceledException
            ' The dialog tracks a newer source or is shutting down.
        Catch ex As Exception
            ' Only the load that still owns _schemaCancellation reports a failure, so a superseded
            ' load cannot overwrite newer text.
            If _active AndAlso _schemaCancellation Is cancellation Then
                Localize(_typeInfo, TextBlock.TextProperty, "BlockDatabase", "FieldsFailed")
                Localize(_insertInfo, TextBlock.TextProperty, "BlockDatabase", "FieldsFailed")
            End If
        Finally
            ' Only the current owner re-enables controls and clears the loading markers. A
            ' superseded load just disposes its own source.
            If _schemaCancellation Is cancellation Then
                _schemaCancellation = Nothing
                _field.IsEnabled = True
                _reloadFields.IsEnabled = True
                _reloadInsertFields.IsEnabled = True
                _loadingSource = -1
                _loadingContext = Nothing
                ' UpdateFieldControls ends in UpdateStart as well, so the start button is
                ' re-evaluated on both branches.
                If _field.SelectedItem IsNot Nothing Then UpdateFieldControls() Else UpdateStart()
            End If
            cancellation.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Start-button handler for all four operations. It reads the UI state, captures a snapshot of
    ''' the source group and re-checks the gating. After confirmation it runs one updater call on a
    ''' background task. Everything from then on sits in a Try whose Finally restores the controls
    ''' and clears the busy state.
    ''' </summary>
    Private Async Sub DeleteBlocks(sender As Object, e As RoutedEventArgs)
        Dim source = TryCast(_source.SelectedItem, Choice)
        If source Is Nothing OrElse _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim addToModel = _operation.SelectedIndex = 3
        Dim modelField = TryCast(_modelField.SelectedItem, BlockFieldDef)
        Dim createColumn = addToModel AndAlso _createColumn.IsChecked
        Dim newColumnName = _newColumnName.Text.Trim()
        Dim insert = _operation.SelectedIndex = 2
        Dim insertFields = SelectedInsertFields()
        Dim overwrite = _overwrite.IsChecked
        Dim snapshot As BlockDatabaseOperations.SnapshotData
        Try
            If addToModel Then
                If Not _start.IsEnabled OrElse modelField Is Nothing Then Return
                ' The scale is 100 when percent storage is chosen and 1 otherwise. The
                ' confirmation shows this as 0–100 or 0–1.
                snapshot = BlockDatabaseOperations.CaptureFieldValues(_project, source.Index,
                    modelField.Name, If(_storePercent.IsChecked, 100, 1))
            ElseIf insert Then
                Dim destination = TryCast(_insertDestination.SelectedItem, Choice)
                ' Repeats the insert gating, because this handler reads the current state at click
                ' time.
                If destination Is Nothing OrElse _schemaCancellation IsNot Nothing OrElse
                        _allInsertFields Is Nothing OrElse Not _start.IsEnabled Then Return
                snapshot = BlockDatabaseOperations.CaptureInsert(_project, source.Index, destination.Index,
                    insertFields.Select(Function(c) c.Name))
            Else
                snapshot = BlockDatabaseOperations.Capture(_project, source.Index)
            End If
        Catch ex As ArgumentException
            ' A source changed concurrently is shown like other dialog errors.
            _report.Text = T(ex.Message)
            Return
        End Try
        Dim update = _operation.SelectedIndex = 1
        Dim column = TryCast(_field.SelectedItem, DbColumnInfo)
        Dim newValue As Object = Nothing
        Dim valueText = ""
        If update Then
            ' Do not accept Change without a selected and valid source column.
            If _schemaCancellation IsNot Nothing OrElse column Is Nothing OrElse
                    Not BlockDatabaseUpdater.CanUpdateField(column) Then Return
            Try
                newValue = DatabaseFieldValue.Parse(column, _value.Text, _nullValue.IsChecked, CultureInfo.CurrentCulture)
                ' Null is shown with the NullValue text and strings are wrapped by QuotedValue.
                ' Any other value is formatted in the current culture.
                valueText = If(newValue Is Nothing, T("NullValue"), If(TypeOf newValue Is String,
                    T("QuotedValue", CStr(newValue)), Convert.ToString(newValue, CultureInfo.CurrentCulture)))
            Catch ex As ArgumentException
                ' Keep this like the initial validation error and remain editable.
                _report.Text = T(ex.Message)
                Return
            End Try
        End If
        ' Counts distinct keys, so repeated blocks count once. For example, keys a, a, b give 2.
        ' This number is used in every confirmation and as the initial insert and delete total.
        Dim rows = snapshot.Keys.Distinct().Count()
        ' Remain non-destructive when a valid filter produces no blocks.
        If rows = 0 Then Return
        ' The update confirmation shortens the value text to its first 200 characters plus an
        ' ellipsis, so 250 characters become 200 plus "…". The insert and model-value messages
        ' below replace this one.
        Dim message = If(update, T("ConfirmUpdate", snapshot.Name, BlockDatabaseOperations.Destination(snapshot.Context),
            rows, column?.Name, If(valueText.Length > 200,
            valueText.Substring(0, 200) & "…", valueText)), T("Confirm",
            snapshot.Name, BlockDatabaseOperations.Destination(snapshot.Context), rows))
        Dim columns = If(insert, InsertFieldNames(snapshot.Context, insertFields), "")
        If insert Then
            message = T("ConfirmInsert", snapshot.Name, BlockDatabaseOperations.Destination(snapshot.Context),
                rows, columns, T(If(overwrite, "OverwriteYes", "OverwriteNo")))
        End If
        If addToModel Then
            message = T("ConfirmModelValues", snapshot.Name,
                BlockDatabaseOperations.Destination(snapshot.Context), rows, modelField.Name,
                If(createColumn, newColumnName, column?.Name), If(_storePercent.IsChecked, "0–100", "0–1")) &
                If(createColumn = True, Environment.NewLine & T("ConfirmCreateColumn"), "")
        End If
        ' The confirmation is modal, so the dialog may have been deactivated or the project
        ' disposed while it was open. Both are checked again afterwards.
        If Not _confirm(message) OrElse Not _active OrElse _project.IsDisposed Then Return
        Dim cancellation As New CancellationTokenSource()
        ' Setting _cancellation is what every enable check reads as "busy". The controls below are
        ' then disabled explicitly for the duration of the run.
        _cancellation = cancellation
        _source.IsEnabled = False
        _operation.IsEnabled = False
        _start.IsEnabled = False
        _copy.IsEnabled = False
        _field.IsEnabled = False
        _value.IsEnabled = False
        _nullValue.IsEnabled = False
        _reloadFields.IsEnabled = False
        _insertPanel.IsEnabled = False
        _modelValuePanel.IsEnabled = False
        ' The Close button becomes Cancel. Clicking it raises Closing, which cancels the operation
        ' instead of closing.
        Localize(_close, ContentControl.ContentProperty, "BlockDatabase", "Cancel")
        _report.Text = T(If(insert, "Inserting", If(update OrElse addToModel, "Updating", "Working")))
        _progress.Value = 0
        ' The bar stays indeterminate until the first integer progress report arrives.
        _progress.IsIndeterminate = True
        Dim heading = T("ReportHeading", snapshot.Name, BlockDatabaseOperations.Destination(snapshot.Context))
        Dim timer As DispatcherTimer = Nothing
        Dim createdColumn As String = Nothing
        Try
            Dim progress = New Progress(Of Integer)(
                Sub(value)
                    ' Ignores reports that arrive after this operation has finished.
                    If _cancellation Is cancellation Then
                        _progress.IsIndeterminate = False
                        _progress.Value = value
                    End If
                End Sub)
            Dim fieldProgress As IProgress(Of BlockDatabaseDeleteProgress) = Nothing
            ' Only Change and model values use TrackFieldUpdate. Insert and Delete build their own
            ' renderers below, with different counters.
            If update OrElse addToModel Then fieldProgress = TrackFieldUpdate(heading, cancellation, timer)
            ' The column is created before the values are written. createdColumn is recorded so
            ' that the Finally block reports the new column even if the later update fails or is
            ' cancelled.
            If addToModel AndAlso createColumn = True Then
                column = Await Task.Run(Of DbColumnInfo)(
                    Function() _updater.CreateNumericField(snapshot.Context, newColumnName, cancellation.Token),
                    cancellation.Token)
                createdColumn = column.Name
            End If
            If addToModel Then
                Dim updated = Await Task.Run(Of BlockDatabaseUpdateResult)(
                    Function() _updater.UpdateFieldValues(snapshot.Context, snapshot.FieldRows, column,
                        cancellation.Token, progress, fieldProgress), cancellation.Token)
                If timer IsNot Nothing Then timer.Stop()
                _report.Text = heading & Environment.NewLine & T("ModelValuesReport", modelField.Name, column.Name) &
                    Environment.NewLine & T("UpdateCounts", updated.Requested, updated.Updated, updated.AlreadyEqual, updated.NotFound, updated.Repeated) &
                    Environment.NewLine & T("UpdateSceneKept")
            ElseIf insert Then
                Dim watch As Stopwatch = Stopwatch.StartNew()
                ' The total starts at the distinct row count, and progress reports replace it.
                Dim current As New BlockDatabaseInsertProgress("Validating", 0, rows, 0, 0)
                Dim render As Action = Sub()
                                           If _cancellation IsNot cancellation OrElse Not _active Then Return
                                           Dim stage = If(cancellation.IsCancellationRequested, "RollingBack", current.Stage)
                                           _report.Text = heading & Environment.NewLine & Environment.NewLine &
                                               T(If(current.Total > 0, "BulkProgress", "BulkProgressUnknown"),
                                                 T("InsertStage" & stage), current.Processed, current.Total,
                                                 current.Inserted, current.Updated, watch.Elapsed.ToString("hh\:mm\:ss"))
                                       End Sub
                Dim insertProgress = New Progress(Of BlockDatabaseInsertProgress)(
                    Sub(state)
                        current = state
                        render()
                    End Sub)
                timer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
                AddHandler timer.Tick, Sub() render()
                timer.Start()
                Dim inserted = Await Task.Run(Of BlockDatabaseInsertResult)(
                    Function() _updater.Insert(snapshot.Context, snapshot.Rows, insertFields, overwrite,
                        cancellation.Token, progress, insertProgress), cancellation.Token)
                timer.Stop()
                _report.Text = heading & Environment.NewLine & T("InsertSelection", columns, T(If(overwrite, "OverwriteYes", "OverwriteNo"))) &
                    Environment.NewLine & Environment.NewLine & T("InsertCounts", inserted.Requested, inserted.Inserted,
                    inserted.Updated, inserted.Skipped, inserted.OutsideFilter, inserted.AlreadyEqual, inserted.Repeated) &
                    Environment.NewLine & T("UpdateSceneKept")
            ElseIf update Then
                Dim result = Await Task.Run(Of BlockDatabaseUpdateResult)(
                    Function() _updater.UpdateField(snapshot.Context, snapshot.Keys, column, newValue,
                        cancellation.Token, progress, fieldProgress), cancellation.Token)
                If timer IsNot Nothing Then timer.Stop()
                ' The result is reported as partial whenever any requested key was not found.
                Dim status = T(If(result.NotFound > 0, "UpdatePartial", "UpdateComplete"))
                _report.Text = heading & Environment.NewLine & T("UpdateFieldReport", column.Name, valueText) &
                    Environment.NewLine & Environment.NewLine & status & Environment.NewLine &
                    T("UpdateCounts", result.Requested, result.Updated, result.AlreadyEqual, result.NotFound, result.Repeated) &
                    Environment.NewLine & T("UpdateSceneKept")
            Else
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Dim current As New BlockDatabaseDeleteProgress("Validating", 0, rows, 0)
                Dim render As Action = Sub()
                                           If _cancellation IsNot cancellation OrElse Not _active Then Return
                                           Dim stage = If(cancellation.IsCancellationRequested, "RollingBack", current.Stage)
                                           Dim friendly = If(stage = "Writing", "DeleteStageWriting", "InsertStage" & stage)
                                           _report.Text = heading & Environment.NewLine & Environment.NewLine &
                                               T("BulkDeleteProgress", T(friendly), current.Processed, current.Total,
                                                 current.Deleted, watch.Elapsed.ToString("hh\:mm\:ss"))
                                       End Sub
                timer = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(1)}
                AddHandler timer.Tick, Sub() render()
                timer.Start()
                Dim deleteProgress = New Progress(Of BlockDatabaseDeleteProgress)(
                    Sub(state)
                        current = state
                        render()
                    End Sub)
                Dim result = Await Task.Run(Of BlockDatabaseDeleteResult)(
                    Function() _updater.Delete(snapshot.Context, snapshot.Keys, cancellation.Token,
                        progress, deleteProgress), cancellation.Token)
                timer.Stop()
                ' All deleted when nothing was missing, none deleted when nothing was removed, and
                ' partial otherwise. For example, 10 requested, 7 deleted and 3 not found gives
                ' PartDeleted.
                Dim status = T(If(result.NotFound = 0, "AllDeleted",
                    If(result.Deleted = 0, "NoneDeleted", "PartDeleted")))
                _report.Text = heading & Environment.NewLine & Environment.NewLine & status & Environment.NewLine &
                    T("Counts", result.Requested, result.Deleted, result.NotFound, result.Repeated) &
                    Environment.NewLine & T("SceneKept")
            End If
            ' The finished report is copied automatically, and a clipboard failure is ignored.
            Try
                _clipboard(_report.Text)
            Catch ex As Exception
                ' The result is already visible.
            End Try
        Catch ex As BlockDatabaseDeleteException
            ' This exception type produces the UnknownOutcome text instead of a count report.
            _report.Text = heading & Environment.NewLine & T("UnknownOutcome")
        Catch ex As OperationCanceledException
            _report.Text = heading & Environment.NewLine & T("Canceled")
        Catch ex As BlockDatabaseInsertValueException
            ' Names the field and the X, Y and Z of the block key whose value was rejected, with
            ' the reason localized.
            _report.Text = heading & Environment.NewLine & T("InsertValueError",
                ex.Field, ex.Key.X, ex.Key.Y, ex.Key.Z, T(ex.Message))
        Catch ex As ArgumentException When New String() {"NoDatabaseSource",
                "AmbiguousKeys", "DatabaseChanged", "NonTransactionalTable", "FieldChanged",
                "ReadOnlyField", "UnsupportedField", "NullNotAllowed", "InvalidFieldValue",
                "FieldTooLong", "FieldPrecision", "LegacyIndexRange", "InvalidLegacyId",
                "LegacyIdConflict", "ConflictingBlocks", "InvalidKeyFields", "InvalidFieldName",
                "FieldExists"}.Contains(ex.Message)
            _report.Text = heading & Environment.NewLine & T(ex.Message)
        Catch ex As Exception
            ' Database access failures retain the same controlled end state.
            _report.Text = heading & Environment.NewLine &
                T(If(insert, "InsertFailed", "Failed"))
            _report.Text &= Environment.NewLine & T("DatabaseError", ex.Message)
        Finally
            ' _cancellation is cleared before the controls are re-enabled and the sources
            ' refreshed, so the UpdateStart calls made from there see an idle dialog.
            If timer IsNot Nothing Then timer.Stop()
            ' Runs on every exit path, so a column created before a failure or cancellation is
            ' still reported.
            If createdColumn IsNot Nothing Then _report.Text &= Environment.NewLine & T("ColumnCreated", createdColumn)
            _cancellation = Nothing
            cancellation.Dispose()
            _progress.IsIndeterminate = False
            _copy.IsEnabled = True
            _source.IsEnabled = _active
            _operation.IsEnabled = _active
            _close.IsEnabled = True
            Localize(_close, ContentControl.ContentProperty, "BlockDatabase", "Close")
            _field.IsEnabled = True
            _reloadFields.IsEnabled = True
            _insertPanel.IsEnabled = True
            _reloadInsertFields.IsEnabled = True
            _modelValuePanel.IsEnabled = True
            If addToModel Then _createColumn.IsChecked = False
            If insert Then _overwrite.IsChecked = False
            ' RefreshSources runs UpdateDestination and UpdateOperation, which re-evaluate the
            ' start button for the restored state.
            If _active AndAlso Not _project.IsDisposed Then RefreshSources(source.Index)
            ' Reload the fields after saving model values, preserving the field selection.
            If addToModel AndAlso _active AndAlso Not _project.IsDisposed Then LoadFields(True)
            ' Completes a close that was vetoed while the operation was running.
            If _closingRequested Then Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the window: a source card docked at the top, a grid with options at 55% and the
    ''' report at 45%, and a footer with the buttons and progress bar. It also fills the operation
    ''' list in the order that defines the operation indices.
    ''' </summary>
    Private Sub BuildModernInterface()
        UseRecMinDialogStyle()
        Width = 1120
        Height = Math.Min(830, SystemParameters.WorkArea.Height - 36)
        MinWidth = 880
        MinHeight = Math.Min(660, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        SizeToContent = SizeToContent.Manual
        ResizeMode = ResizeMode.CanResize

        Dim shell As New DockPanel()
        Dim sourcePanel As New StackPanel()
        sourcePanel.Children.Add(WorkspaceField("BlockDatabase", "Source", _source))
        sourcePanel.Children.Add(_destination)
        Dim sourceCard = WorkspaceCard("Source", sourcePanel, "BlockWorkspace")
        sourceCard.Margin = New Thickness(0, 0, 0, 14)
        DockPanel.SetDock(sourceCard, Dock.Top)
        shell.Children.Add(sourceCard)

        Dim body As New Grid()
        body.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.55, GridUnitType.Star)})
        body.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.45, GridUnitType.Star)})
        Dim optionsPanel As New StackPanel()
        optionsPanel.Children.Add(WorkspaceField("BlockDatabase", "Operation", _operation))
        For Each key In {"Delete", "ChangeField", "Insert", "SaveModelValues"}
            _operation.Items.Add(LocalizedChoice("BlockDatabase", key))
        Next
        ' The operation's SelectionChanged handler is attached later in the constructor, so this
        ' initial selection does not run UpdateOperation.
        _operation.SelectedIndex = 0
        optionsPanel.Children.Add(Localized(New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}, TextBlock.TextProperty, "BlockDatabase", "Hint"))
        _fieldPanel.Margin = New Thickness(0, 8, 0, 0)
        Localize(_fieldLabel, TextBlock.TextProperty, "BlockDatabase", "Field")
        _fieldPanel.Children.Add(_fieldLabel)
        _fieldPanel.Children.Add(_field)
        Localize(_reloadFields, ContentControl.ContentProperty, "BlockDatabase", "ReloadFields")
        _fieldPanel.Children.Add(_reloadFields)
        _fieldPanel.Children.Add(_typeInfo)
        _constantValuePanel.Children.Add(WorkspaceField("BlockDatabase", "NewValue", _value))
        Localize(_nullValue, ContentControl.ContentProperty, "BlockDatabase", "UseNull")
        _constantValuePanel.Children.Add(_nullValue)
        _fieldPanel.Children.Add(_constantValuePanel)
        ' The model-value panel goes into _fieldPanel after the constant-value panel, so Change
        ' and model values share one column selector and type description.
        InitializeModelValues()
        _fieldPanel.Children.Add(_valueError)
        optionsPanel.Children.Add(_fieldPanel)
        InitializeInsertPanel(optionsPanel)
        Dim optionsCard = WorkspaceCard("Options", WorkspaceScroll(optionsPanel), "BlockWorkspace")
        optionsCard.Margin = New Thickness(0, 0, 12, 0)
        body.Children.Add(optionsCard)

        _report.MinHeight = 100
        ' Removes the height cap set in the field initializer, so the report fills its card.
        _report.MaxHeight = Double.PositiveInfinity
        _report.Margin = New Thickness(0)
        _report.FontFamily = New System.Windows.Media.FontFamily("Consolas")
        Dim reportCard = WorkspaceCard("Report", _report, "BlockWorkspace")
        Grid.SetColumn(reportCard, 1)
        body.Children.Add(reportCard)
        shell.Children.Add(body)

        Dim footer As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
        Dim buttons As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        Localize(_copy, ContentControl.ContentProperty, "BlockDatabase", "Copy")
        Localize(_start, ContentControl.ContentProperty, "BlockDatabase", "Delete")
        Localize(_close, ContentControl.ContentProperty, "BlockDatabase", "Close")
        ' The start button is the one marked as the primary action.
        SetPrimaryAction(_start)
        buttons.Children.Add(_copy)
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        DockPanel.SetDock(buttons, Dock.Right)
        footer.Children.Add(buttons)
        _progress.Height = 6
        _progress.VerticalAlignment = VerticalAlignment.Center
        _progress.Margin = New Thickness(0, 0, 18, 0)
        footer.Children.Add(_progress)
        Content = WorkspaceShell("DatabaseIntro", shell, footer, "BlockWorkspace")
    End Sub
End Class
