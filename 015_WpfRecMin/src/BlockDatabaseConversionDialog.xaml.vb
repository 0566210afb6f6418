' Builds, in code, a WPF dialog that copies a block model into a new block database. The source is
' either a database table or an in-memory source, and the target is one of four formats; the copy
' runs on a worker thread. The constructor lays out every control and fills the weight and
' lithology pickers from the source columns. It then selects the server format at index 2, which
' runs FormatChanged to show either the server or the file fields and to load saved connections.
' StartConversion builds the destination description, locks the form and awaits the converter. The
' shared _cancellation field marks a run in progress and is read by the Close button, OnClosing,
' ProgressChanged and UpdateStartAvailability.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports MelviLor
Imports RMFreeCore.Common
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models

Public Class BlockDatabaseConversionDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Looks up text in the "BlockConversion" section; ProgressChanged also passes converter stage
    ''' names through here as keys, with the copied and total counts as format arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("BlockConversion", key, args)
    End Function

    Private ReadOnly _source As BlockDataSourceContext
    Private ReadOnly _memorySource As BlockDatabaseMemorySource

    Private ReadOnly _fields As New StackPanel()
    Private ReadOnly _format As New ComboBox()
    Private ReadOnly _weightField As New ComboBox()
    Private ReadOnly _lithologyField As New ComboBox()
    Private ReadOnly _connections As New ComboBox With {.DisplayMemberPath = "Nombre"}
    Private ReadOnly _host As New TextBox()
    Private ReadOnly _port As New TextBox()
    Private ReadOnly _user As New TextBox()
    Private ReadOnly _password As New PasswordBox()
    Private ReadOnly _name As New TextBox() With {.IsReadOnly = True}
    Private ReadOnly _table As New TextBox()
    Private ReadOnly _file As New TextBox()
    Private ReadOnly _geodataDatabase As String
    Private ReadOnly _server As New StackPanel()
    Private ReadOnly _access As New StackPanel()
    ''' <summary>
    ''' Deduplicated in the constructor, so the count shown on the copy-node option is the number of
    ''' distinct keys.
    ''' </summary>
    Private ReadOnly _nodeBlocks As BlockDatabaseKey()
    Private ReadOnly _copyNode As New RadioButton() With {
        .GroupName = "CopyScope",
        .IsChecked = True
    }
    Private ReadOnly _copyAll As New RadioButton() With {
        .GroupName = "CopyScope"
    }
    Private ReadOnly _progress As New ProgressBar() With {
        .Height = 16,
        .Margin = New Thickness(0, 12, 0, 6)
    }
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _start As New Button()
    Private ReadOnly _close As New Button()

    ''' <summary>
    ''' Non-Nothing only while a conversion runs, so every handler uses it to tell a running copy
    ''' from an idle dialog.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set when the window is closed during a run, so that the Finally block in StartConversion
    ''' closes the dialog once the worker has stopped.
    ''' </summary>
    Private _closing As Boolean

    ''' <summary>
    ''' Set only by a finished conversion; while it is non-Nothing, Start stays disabled and the
    ''' fields stay locked, so the dialog completes at most one copy.
    ''' </summary>
    Public Property Result As BlockDatabaseConversionResult

    Public Sub New(source As BlockDataSourceContext,
                   name As String,
                   Optional geodataDatabase As String = Nothing,
                   Optional nodeBlocks As IEnumerable(Of BlockDatabaseKey) = Nothing,
                   Optional memorySource As BlockDatabaseMemorySource = Nothing)
        ' A JSON round trip gives the dialog its own object built from the serializable properties
        ' of the caller's context.
        _source = System.Text.Json.JsonSerializer.Deserialize(Of BlockDataSourceContext)(
            System.Text.Json.JsonSerializer.Serialize(source))
        _memorySource = memorySource
        _nodeBlocks = If(nodeBlocks, Enumerable.Empty(Of BlockDatabaseKey)()).
            Distinct().ToArray()
        _geodataDatabase = If(geodataDatabase, _source.DatabaseInfo.GeodataDb)
        Title = T("Title")
        Width = 570
        SizeToContent = SizeToContent.Height
        MaxHeight = SystemParameters.WorkArea.Height - 50
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim root As New StackPanel() With {.Margin = New Thickness(18)}
        Content = New ScrollViewer() With {
            .Content = root,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }

        root.Children.Add(New TextBlock() With {
            .Text = name & Environment.NewLine &
                If(_memorySource Is Nothing, BlockDatabaseOperations.Destination(_source), T("MemorySource")),
            .TextWrapping = TextWrapping.Wrap
        })

        root.Children.Add(New TextBlock() With {
            .Text = T("Hint"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 8, 0, 8)
        })

        root.Children.Add(_fields)

        _format.ItemsSource = {"MDBFREE", "MDB", "PostgreSQL", "MariaDB / MySQL"}
        AddField(_fields, "Format", _format)
        AddField(_fields, "Table", _table) : _table.Text = "blks"

        Try
            ' For a database source, cached BlockInformation is used when present and is read from
            ' the database otherwise; a memory source supplies its own metadata.
            Dim info = If(_memorySource Is Nothing,
                If(_source.BlockInformation, BlkTablesService.ReadBlockInformation(_source.DatabaseInfo, True)),
                _memorySource.Metadata)
            _table.Text = BlockDatabaseConverter.SuggestedTableName(info)
            Dim columns As IReadOnlyList(Of DbColumnInfo)
            If _memorySource IsNot Nothing Then
                columns = _memorySource.Columns
            Else
                Using engine = DatabaseEngineFactory.Create(_source.DatabaseInfo)
                    columns = engine.GetTableSchema(_source.DatabaseInfo.NombreTablaBlks)
                End Using
            End If
            ' Drops columns named id1, id, idx, idy or idz in any letter case, so for example
            ' "IDX" is excluded too; only the remaining columns can be picked.
            Dim modelColumns = columns.Where(Function(c) Not {"id1", "id", "idx", "idy", "idz"}.Contains(c.Name.ToLowerInvariant())).ToArray()
            _weightField.ItemsSource = modelColumns.
                Where(Function(c) BlockDatabaseConverter.IsNumericModelField(c)).
                Select(Function(c) c.Name).ToArray()
            _lithologyField.ItemsSource = modelColumns.Select(Function(c) c.Name).ToArray()
            ' Preselects the column whose name matches the stored field ignoring case; when none
            ' matches, FirstOrDefault gives Nothing, the picker stays empty and Start remains
            ' disabled.
            _weightField.SelectedItem = _weightField.Items.Cast(Of String)().
                FirstOrDefault(Function(n) n.Equals(info.FieldWeight, StringComparison.OrdinalIgnoreCase))
            _lithologyField.SelectedItem = _lithologyField.Items.Cast(Of String)().
                FirstOrDefault(Function(n) n.Equals(info.FieldLithology, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            ' A failure while reading metadata is shown here instead of being thrown, which leaves
            ' the pickers empty so that Start cannot be enabled.
            _status.Text = ex.Message
        End Try

        Dim fieldText = LocalizationService.T("BlockModelFields", "WeightField")
        Dim lithologyText = LocalizationService.T("BlockModelFields", "LithologyField")
        ' Each control is cast to Control so that both tuples share one element type; both pickers
        ' get the same handler, which re-evaluates Start on every selection change.
        For Each entry In {(fieldText, CType(_weightField, Control)), (lithologyText, CType(_lithologyField, Control))}
            _fields.Children.Add(New TextBlock() With {
                .Text = entry.Item1,
                .Margin = New Thickness(0, 8, 0, 3)
            })
            entry.Item2.MinHeight = 27
            _fields.Children.Add(entry.Item2)
            AddHandler DirectCast(entry.Item2, ComboBox).SelectionChanged, AddressOf UpdateStartAvailability
        Next

        _fields.Children.Add(New TextBlock() With {
            .Text = LocalizationService.T("BlockModelFields", "ConfirmFields"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 6, 0, 0)
        })

        AddField(_server, "Connection", _connections)
        AddField(_server, "Host", _host)
        AddField(_server, "Port", _port)
        AddField(_server, "User", _user)
        AddField(_server, "Password", _password)
        AddField(_server, "Name", _name) : _name.Text = _geodataDatabase
        ' The name can be edited only for a memory source with no geodata database; otherwise it
        ' stays fixed to that database name.
        _name.IsReadOnly = _memorySource Is Nothing OrElse Not String.IsNullOrWhiteSpace(_geodataDatabase)
        AddHandler _name.TextChanged, AddressOf UpdateStartAvailability
        _fields.Children.Add(_server)
        AddField(_access, "File", _file)
        Dim browse As New Button() With {
            .Content = T("Browse"),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Padding = New Thickness(10, 4, 10, 4)
        }
        _access.Children.Add(browse)
        _fields.Children.Add(_access)

        _copyNode.Content = T("CopyNode", _nodeBlocks.Length)
        _copyNode.Margin = New Thickness(0, 12, 0, 4)
        _copyAll.Content = T("CopyAll")
        ' For a memory source the copy-all option is hidden, and StartConversion passes Nothing
        ' instead of node keys whatever option is checked.
        If _memorySource IsNot Nothing Then _copyAll.Visibility = Visibility.Collapsed
        _fields.Children.Add(_copyNode)
        _fields.Children.Add(_copyAll)
        root.Children.Add(_progress)
        root.Children.Add(_status)

        Dim buttons As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 14, 0, 0)
        }
        _start.Content = T("Start")
        _start.IsDefault = True
        _start.Padding = New Thickness(12, 5, 12, 5)
        _close.Content = T("Close")
        _close.Padding = _start.Padding
        _close.Margin = New Thickness(8, 0, 0, 0)
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        root.Children.Add(buttons)

        AddHandler browse.Click,
            Sub()
                ' Suggests a file name from the current table text; OverwritePrompt is off, so
                ' picking an existing file raises no question at this point.
                Dim dialog As New SaveFileDialog() With {
                    .Filter = "Access (*.mdb)|*.mdb",
                    .DefaultExt = ".mdb",
                    .AddExtension = True,
                    .FileName = $"BLK_{_table.Text}.mdb",
                    .OverwritePrompt = False
                }
                If dialog.ShowDialog(Me).GetValueOrDefault() Then _file.Text = dialog.FileName
            End Sub
        AddHandler _close.Click,
            Sub()
                ' During a run Close only requests cancellation and disables itself;
                ' StartConversion's Finally block re-enables it and restores its caption.
                If _cancellation IsNot Nothing Then
                    _cancellation.Cancel()
                    _close.IsEnabled = False
                    _status.Text = T("Cancelling")
                Else
                    Close()
                End If
            End Sub

        AddHandler _start.Click, AddressOf StartConversion
        AddHandler _format.SelectionChanged, AddressOf FormatChanged
        AddHandler _connections.SelectionChanged,
            Sub()
                ' Copies the saved connection into the editable boxes, so the user can still
                ' change the host, port, user or password before starting.
                Dim connection = TryCast(_connections.SelectedItem, ConnectionInfo)
                If connection Is Nothing Then Exit Sub
                _host.Text = connection.Host
                _port.Text = connection.Port
                _user.Text = connection.User
                _password.Password = connection.Password
            End Sub

        ' Setting the index raises SelectionChanged, whose handler was attached above, so
        ' FormatChanged runs once before the window is shown.
        _format.SelectedIndex = 2
    End Sub

    ''' <summary>
    ''' Puts a localized label above the control and gives the control the same minimum height as
    ''' the model field pickers.
    ''' </summary>
    Private Shared Sub AddField(panel As StackPanel, key As String, control As Control)
        panel.Children.Add(New TextBlock() With {
            .Text = T(key),
            .Margin = New Thickness(0, 8, 0, 3)
        })
        control.MinHeight = 27
        panel.Children.Add(control)
    End Sub

    Private Sub FormatChanged()
        ' The order of _format.ItemsSource must match the type array in StartConversion: 0
        ' MDBFREE, 1 Mdb, 2 PostgreSql, 3 MySql. Index 2 and above means a server format.
        Dim server = _format.SelectedIndex >= 2
        _server.Visibility = If(server, Visibility.Visible, Visibility.Collapsed)
        _access.Visibility = If(server, Visibility.Collapsed, Visibility.Visible)
        ' Index 2 gets 5432 and every other index gets 3306; this is overwritten when a saved
        ' connection is selected below.
        _port.Text = If(_format.SelectedIndex = 2, "5432", "3306")
        Try
            ' Saved connections are reloaded on every format change. Index 2 keeps PostgreSql
            ' entries, and every other index, the file formats included, keeps the three MySQL and
            ' MariaDB spellings.
            _connections.ItemsSource = ConnectionsXmlReader.LoadConnections(RecMinPaths.AppDataPath).
                Where(Function(c) If(_format.SelectedIndex = 2,
                    c.Tipo.Equals("PostgreSql", StringComparison.OrdinalIgnoreCase),
                    c.Tipo.Equals("MySql", StringComparison.OrdinalIgnoreCase) OrElse
                    c.Tipo.Equals("MariaDb", StringComparison.OrdinalIgnoreCase) OrElse
                    c.Tipo.Equals("MySQL (MariaDB)", StringComparison.OrdinalIgnoreCase))).ToList()
            ' Selecting the first entry fills the host, port, user and password through the
            ' connections handler.
            If _connections.Items.Count > 0 Then _connections.SelectedIndex = 0
        Catch ex As Exception
            _status.Text = ex.Message
        End Try
        UpdateStartAvailability()
        ' With a server format and an empty name, a read-only box reports MissingGeodata and an
        ' editable box asks for a name.
        If server AndAlso String.IsNullOrWhiteSpace(_name.Text) Then
            _status.Text = T(If(_name.IsReadOnly, "MissingGeodata", "EnterDatabaseName"))
        End If
    End Sub

    Private Sub UpdateStartAvailability()
        ' Skipped while a run is active so the locked state is left alone; StartConversion calls
        ' it again after clearing _cancellation.
        If _cancellation Is Nothing Then _start.IsEnabled = Result Is Nothing AndAlso
            _weightField.SelectedItem IsNot Nothing AndAlso _lithologyField.SelectedItem IsNot Nothing AndAlso
            (_format.SelectedIndex < 2 OrElse Not String.IsNullOrWhiteSpace(_name.Text))
    End Sub

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' Closing during a run is deferred: the close is cancelled, cancellation is requested and
        ' _closing is set, and StartConversion's Finally calls Close again once _cancellation is
        ' Nothing.
        If _cancellation IsNot Nothing Then
            e.Cancel = True
            _closing = True
            _cancellation.Cancel()
            _close.IsEnabled = False
            _status.Text = T("Cancelling")
        End If
        MyBase.OnClosing(e)
    End Sub

    Private Sub ProgressChanged(p As BlockDatabaseConversionProgress)
        ' Progress reports are posted asynchronously and can arrive after cancellation or after
        ' the run ends; they are dropped so they cannot overwrite the final status text.
        If _cancellation Is Nothing OrElse _cancellation.IsCancellationRequested Then Exit Sub
        ' A zero total shows an indeterminate bar except at the Completed stage; for example,
        ' Copied 250 of Total 1000 sets 25, and Math.Min caps the value at 100.
        _progress.IsIndeterminate = p.Total = 0 AndAlso p.Stage <> "Completed"
        If p.Total > 0 Then _progress.Value = Math.Min(100.0, p.Copied * 100.0 / p.Total)
        _status.Text = T(p.Stage, p.Copied, p.Total)
    End Sub

    Private Async Sub StartConversion(sender As Object, e As RoutedEventArgs)
        ' Prevents a second run from starting while one is active.
        If _cancellation IsNot Nothing Then Exit Sub
        If _weightField.SelectedItem Is Nothing OrElse _lithologyField.SelectedItem Is Nothing Then
            _status.Text = LocalizationService.T("BlockModelFields", "RequiredModelFields") : Exit Sub
        End If
        Dim weightField = CStr(_weightField.SelectedItem)
        Dim lithologyField = CStr(_lithologyField.SelectedItem)
        Dim format = {
            BlockDatabaseType.MDBFREE,
            BlockDatabaseType.Mdb,
            BlockDatabaseType.PostgreSql,
            BlockDatabaseType.MySql
        }(_format.SelectedIndex)
        Dim selectedConnection = TryCast(_connections.SelectedItem, ConnectionInfo)
        ' The MySQL format becomes MariaDb when the chosen saved connection's type contains
        ' "Maria", for example "MySQL (MariaDB)".
        If format = BlockDatabaseType.MySql AndAlso selectedConnection IsNot Nothing AndAlso
            selectedConnection.Tipo.IndexOf("Maria", StringComparison.OrdinalIgnoreCase) >= 0 Then
            format = BlockDatabaseType.MariaDb
        End If
        Dim geodataName = _name.Text.Trim()
        ' The same trimmed name is used as the geodata name, the blocks database name and the
        ' connection database; for file formats the file name replaces NombreDbBlks below.
        Dim destination = New DbBlkInfo() With {
            .TipoDb = format,
            .NombreTablaBlks = _table.Text.Trim(),
            .NombreProject = _source.DatabaseInfo.NombreProject,
            .GeodataDb = geodataName,
            .NombreDbBlks = geodataName,
            .Editable = True,
            .Conexion = New ConnectionInfo() With {
                .Host = _host.Text.Trim(), .Port = _port.Text.Trim(), .User = _user.Text.Trim(),
                .Password = _password.Password, .Database = geodataName, .Tipo = format.ToString()
            }
        }
        Try
            If _format.SelectedIndex < 2 Then
                ' A relative path is resolved against the current directory; for example,
                ' "out\BLK_blks.mdb" yields Directorio as the full "out" folder and NombreDbBlks
                ' as "BLK_blks.mdb".
                Dim path = System.IO.Path.GetFullPath(_file.Text.Trim())
                destination.Directorio = System.IO.Path.GetDirectoryName(path)
                destination.NombreDbBlks = System.IO.Path.GetFileName(path)
            End If
            ' Validation runs before any UI state changes, so a rejection reaches the Failed
            ' branch while the form is still enabled and _cancellation is still Nothing.
            BlockDatabaseConverter.ValidateDestination(destination)
            ' Node keys are passed only for a database source with copy-node checked; otherwise
            ' the converter receives Nothing.
            Dim nodeSelected = _memorySource Is Nothing AndAlso _copyNode.IsChecked.GetValueOrDefault()
            Dim nodes As BlockDatabaseKey() = If(nodeSelected, _nodeBlocks, Nothing)
            _cancellation = New CancellationTokenSource()
            _fields.IsEnabled = False
            _start.IsEnabled = False
            _close.Content = T("Cancel")
            _progress.IsIndeterminate = True
            ' The Progress object is created on the UI thread, so ProgressChanged runs there even
            ' though reports come from the worker.
            Dim progress = New Progress(Of BlockDatabaseConversionProgress)(AddressOf ProgressChanged)
            Dim token = _cancellation.Token
            ' The converter runs on a thread-pool thread. The truncation question is marshalled
            ' with Dispatcher.Invoke and blocks the worker until the user answers.
            Result = Await Task.Run(Function()
                Dim converter = New BlockDatabaseConverter()
                Return converter.Convert(_source, destination, False, token,
                    progress, nodes,
                    Function(summary)
                        Return Dispatcher.Invoke(Function()
                            ' After cancellation the answer is No, without showing the message
                            ' box.
                            If token.IsCancellationRequested Then Return False
                            ' No is the default button; for example, a summary with Total 1000 and
                            ' Kept 800 shows 1000, 800 and 200 as the rows that would be dropped.
                            Return MessageBox.Show(Me,
                                T("TruncationQuestion", summary.Total, summary.Kept,
                                  summary.Total - summary.Kept), T("Title"),
                                MessageBoxButton.YesNo, MessageBoxImage.Warning,
                                MessageBoxResult.No) = MessageBoxResult.Yes
                        End Function)
                    End Function, _memorySource, weightField, lithologyField)
            End Function)
            _progress.Value = 100
            _status.Text = T("Success", Result.Copied) & Environment.NewLine &
                BlockDatabaseOperations.Destination(
                    New BlockDataSourceContext() With {.DatabaseInfo = Result.Destination})
            ' Rows the converter reports as omitted are added on a separate status line.
            If Result.Omitted > 0 Then _status.Text &= Environment.NewLine &
                T("Truncated", Result.Omitted)
        Catch ex As OperationCanceledException
            _status.Text = T("Cancelled")
        Catch ex As Exception
            _status.Text = T("Failed") & Environment.NewLine & ex.Message
        Finally
            ' _cancellation is cleared before the checks below, so UpdateStartAvailability and a
            ' deferred Close both see an idle dialog.
            _cancellation?.Dispose()
            _cancellation = Nothing
            _progress.IsIndeterminate = False
            ' After a success the form stays locked and Start stays disabled; after a failure or
            ' cancellation both are usable again.
            _fields.IsEnabled = Result Is Nothing
            _start.IsEnabled = Result Is Nothing
            _close.IsEnabled = True
            _close.Content = T("Close")
            UpdateStartAvailability()
            ' Finishes a close that OnClosing deferred while the worker was running.
            If _closing Then Close()
        End Try
    End Sub
End Class
