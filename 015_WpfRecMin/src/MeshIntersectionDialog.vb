' Shows a dialog where the user picks two different triangle groups of a project and computes
' their mesh intersection in the background. AvailableChoices supplies the selectable groups:
' visible, not deleted and non-empty. CanOpen and the dialog both use it, and Generate checks it
' again before a run and after one. Generate captures both groups on the UI thread and runs
' MeshIntersections.Calculate on a worker with cancellation and progress. It then checks that the
' project and groups are unchanged before applying the result and calling the refresh callback.
' _cancellation marks a run in progress, and closing during a run cancels it and closes the dialog
' afterwards.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class MeshIntersectionDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Index is the group's position in project.Triangulos.Groups, so hidden groups are skipped
    ''' without shifting later ones: with group 0 hidden and groups 1 and 2 visible and non-empty,
    ''' the choices carry Index 1 and 2. A Nothing or disposed project gives an empty list.
    ''' </summary>
    Public Shared Function AvailableChoices(project As ProyectoGeom) As List(Of Choice)
        If project Is Nothing OrElse project.IsDisposed Then Return New List(Of Choice)
        Return Enumerable.Range(0, project.Triangulos.Groups.Count) _
            .Where(Function(i) project.Triangulos.Groups(i).Visible AndAlso Not project.Triangulos.Groups(i).Deleted AndAlso project.Triangulos.Groups(i).Count > 0) _
            .Select(Function(i) New Choice With {.Name = project.Triangulos.Groups(i).Name, .Index = i}).ToList()
    End Function
    ''' <summary>
    ''' Two choices are the minimum because an intersection needs two different groups.
    ''' </summary>
    Public Shared Function CanOpen(project As ProyectoGeom) As Boolean
        Return AvailableChoices(project).Count >= 2
    End Function
    Public Class Choice
        Public Property Name As String
        Public Property Index As Integer
    End Class
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action
    Private ReadOnly _first As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _second As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _hide As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _lines As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Maximum = 100}
    Private ReadOnly _start As New Button With {.MinWidth = 120, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Holds a value only while a calculation runs, so it serves as the busy flag and identifies
    ''' the current run for progress callbacks.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set when the user tries to close during a run, so the Finally block in Generate can close
    ''' once cleanup is done.
    ''' </summary>
    Private _closeRequested As Boolean
    ''' <summary>
    ''' Looks up text in the "MeshIntersections" section and formats it with the given arguments.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return RMFreeCore.Localization.LocalizationService.T("MeshIntersections", key, args)
    End Function
    Public Sub New(project As ProyectoGeom, refresh As Action)
        _project = project
        _refresh = refresh
        Title = T("Title")
        Width = 570
        SizeToContent = SizeToContent.Height
        Dim workArea = SystemParameters.WorkArea
        ' The height is capped below the work area, and the ScrollViewer scrolls the content
        ' instead of letting it run off the screen.
        MaxHeight = workArea.Height - 40
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' These brushes go in the window's own resources, so the resource references below resolve
        ' to them before any application-level brushes with the same keys.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Dim p = New StackPanel With {.Margin = New Thickness(18)}
        Dim combos = New ComboBox() {_first, _second}
        Dim keys = New String() {"First", "Second"}
        For i = 0 To 1
            Dim label = New TextBlock With {.Text = T(keys(i))}
            label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            p.Children.Add(label)
            combos(i).Margin = New Thickness(0, 4, 0, 10)
            combos(i).Padding = New Thickness(5)
            combos(i).Foreground = Brushes.Black
            combos(i).Background = Brushes.White
            p.Children.Add(combos(i))
            ' Passing the current busy state keeps the controls locked when the selection changes
            ' during a run, while the Start button is still re-evaluated.
            AddHandler combos(i).SelectionChanged, Sub() SetBusy(_cancellation IsNot Nothing)
        Next
        _hide.Content = T("HideOriginals")
        _lines.Content = T("GenerateLines")
        _hide.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _lines.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        p.Children.Add(_hide)
        p.Children.Add(_lines)
        Dim hint = New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap}
        hint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        p.Children.Add(hint)
        _status.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        p.Children.Add(_status)
        p.Children.Add(_progress)
        Dim buttons = New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        _start.Content = T("Start")
        _close.Content = T("Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        p.Children.Add(buttons)
        Dim scroll = New ScrollViewer With {.Content = p, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroll
        RefreshChoices()
        ' With fewer than two choices this hint is shown, and SetBusy leaves Start disabled.
        If _first.Items.Count < 2 Then _status.Text = T("ChooseTwo")
        SetBusy(False)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf Generate
        AddHandler _close.Click, Sub() Close()
        ' While a run is active, closing is vetoed and the run is cancelled instead. Generate's
        ' Finally block then closes the window once _cancellation has been cleared, so this
        ' handler does not veto a second time.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation Is Nothing Then Return
                                _closeRequested = True
                                _cancellation.Cancel()
                                _status.Text = T("Canceling")
                                e.Cancel = True
                            End Sub
    End Sub
    ''' <summary>
    ''' New Choice objects are built on each call, so earlier selections are matched by Index. Each
    ''' combo uses the earlier choice first, then a group from the project's selected triangle
    ''' entities, then the first choice, and the second combo never takes the first's item. Example:
    ''' choices 1, 2, 3 with a triangle of group 2 selected gives first = 2 and second = 1.
    ''' </summary>
    Private Sub RefreshChoices()
        Dim choices As List(Of Choice) = AvailableChoices(_project)
        Dim current1 = TryCast(_first.SelectedItem, Choice)
        Dim current2 = TryCast(_second.SelectedItem, Choice)
        Dim selected = choices.Where(Function(c) _project.SelectedEntities.Any(Function(r) r.Tipo = TipoEntidad.Triangulo AndAlso r.GroupIndex = c.Index)).ToArray
        _first.ItemsSource = choices
        _second.ItemsSource = choices
        _first.SelectedItem = If(If(choices.FirstOrDefault(Function(c) current1 IsNot Nothing AndAlso c.Index = current1.Index),
                                    selected.FirstOrDefault()), choices.FirstOrDefault())
        _second.SelectedItem = If(If(choices.FirstOrDefault(Function(c) current2 IsNot Nothing AndAlso c.Index = current2.Index AndAlso c IsNot _first.SelectedItem),
                                     selected.FirstOrDefault(Function(c) c IsNot _first.SelectedItem)), choices.FirstOrDefault(Function(c) c IsNot _first.SelectedItem))
    End Sub
    Private Sub SetBusy(busy As Boolean)
        _first.IsEnabled = Not busy
        _second.IsEnabled = Not busy
        _hide.IsEnabled = Not busy
        _lines.IsEnabled = Not busy
        ' Reference comparison works here because both combos share the same choices list
        ' instance.
        _start.IsEnabled = Not busy AndAlso _first.SelectedItem IsNot Nothing AndAlso _second.SelectedItem IsNot Nothing AndAlso _first.SelectedItem IsNot _second.SelectedItem
        _close.Content = T(If(busy, "Cancel", "Close"))
    End Sub
    Private Async Sub Generate(sender As Object, e As RoutedEventArgs)
        ' Stops a second run from starting while one is still in progress.
        If _cancellation IsNot Nothing Then Return
        Dim c1 = TryCast(_first.SelectedItem, Choice)
        Dim c2 = TryCast(_second.SelectedItem, Choice)
        If c1 Is Nothing OrElse c2 Is Nothing OrElse c1.Index = c2.Index Then
            _status.Text = T("ChooseTwo")
            Return
        End If
        ' A group may have been hidden, deleted or emptied since the list was built.
        Dim available = AvailableChoices(_project)
        If Not available.Any(Function(c) c.Index = c1.Index) OrElse Not available.Any(Function(c) c.Index = c2.Index) Then
            RefreshChoices()
            _status.Text = T("ChooseTwo")
            Return
        End If
        Dim token = New CancellationTokenSource
        _cancellation = token
        SetBusy(True)
        _progress.Value = 0
        _status.Text = T("Generating")
        Try
            ' The revision is read before capture, so any geometry edit during the background run
            ' is detected afterwards.
            Dim revision As Long = _project.GeometryRevision
            ' Capture runs on the UI thread, and Calculate receives only the captured sources, not
            ' the project.
            Dim firstSource As MeshIntersections.Source = MeshIntersectionOperations.Capture(_project, c1.Index)
            Dim secondSource As MeshIntersections.Source = MeshIntersectionOperations.Capture(_project, c2.Index)
            Dim first As TriangleGroup = _project.Triangulos.Groups(c1.Index)
            Dim second As TriangleGroup = _project.Triangulos.Groups(c2.Index)
            Dim progress = New Progress(Of Integer)(Sub(value)
                                                        ' Progress posts reports to the UI thread it was
                                                        ' created on, and reports from a run that is no
                                                        ' longer current are ignored.
                                                        If _cancellation Is token Then _progress.Value = value
                                                    End Sub)
            Dim result As MeshIntersections.Result = Await Task.Run(Function() MeshIntersections.Calculate(firstSource, secondSource, token.Token, progress), token.Token)
            ' If Calculate returns normally after cancellation, this makes the run report as
            ' cancelled rather than be applied.
            token.Token.ThrowIfCancellationRequested()
            ' A project or group change during the run is reported through the ArgumentException
            ' handler as "SourceChanged".
            If _project.IsDisposed OrElse _project.GeometryRevision <> revision OrElse first.Deleted OrElse second.Deleted OrElse Not first.Visible OrElse Not second.Visible Then
                Throw New ArgumentException("SourceChanged")
            End If
            MeshIntersectionOperations.Apply(_project, c1.Index, c2.Index, result, CBool(_hide.IsChecked), CBool(_lines.IsChecked), T("Title"), Function(name, number) T("PartName", name, number), T("LineName", c1.Name, c2.Name))
            _refresh()
            _progress.Value = 100
            ' The line count is reported as 0 when lines were not requested.
            _status.Text = T("Finished", result.First.Parts.Length, result.Second.Parts.Length, If(_lines.IsChecked, result.Lines.Length, 0))
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Known codes show their own localized message, and any other message is shown inside
            ' the generic "Failed" text.
            _status.Text = If(ex.Message = "EmptySource" OrElse ex.Message = "InvalidGeometry" OrElse ex.Message = "NoIntersection" OrElse ex.Message = "CoplanarOverlap" OrElse ex.Message = "PartitionFailed" OrElse ex.Message = "TooComplex" OrElse ex.Message = "SourceChanged",
                                    T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' Clearing _cancellation first makes SetBusy unlock the controls. RefreshChoices then
            ' rebuilds the lists in case Apply added or hid groups, before the deferred close
            ' runs.
            _cancellation = Nothing
            token.Dispose()
            RefreshChoices()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Sub
End Class
