' Lets the user pick a triangle source from the project, computes its enclosed volume and area on
' a background task, and shows the result, which is also passed to a clipboard writer as a report.
' _cancellation is set only while a calculation runs, and both the Start click handler and the
' Closing handler check it. Closing during a run cancels the close, requests cancellation and sets
' _closeRequested. The Finally block of CalculateVolume then clears the token and closes the
' window again. When the volume calculation throws ClosedTriangleVolumeException, error geometry
' is added to the project and ErrorMeshGenerated reports the new group index.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class ClosedTriangleVolumeDialog
    Inherits ParameterWindow

    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Receives the report text and returns whether the copy succeeded; that Boolean is turned into
    ''' the status feedback line. Defaults to CalculationClipboard.TryCopy when the caller passes
    ''' none.
    ''' </summary>
    Private ReadOnly _clipboardWriter As Func(Of String, Boolean)
    Private ReadOnly _source As New ComboBox() With {.DisplayMemberPath = "Name", .Margin = New Thickness(0, 4, 0, 12), .Padding = New Thickness(5), .Foreground = Brushes.Black, .Background = Brushes.White}
    Private ReadOnly _start As New Button() With {.MinWidth = 120, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button() With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _resultText As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .FontSize = 15, .Margin = New Thickness(0, 8, 0, 12)}
    Private ReadOnly _progress As New ProgressBar() With {.Height = 18}
    ''' <summary>
    ''' Not Nothing exactly while a calculation is running; it is set only after Capture succeeds
    ''' and cleared in the Finally block.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set when the window is closed during a calculation, so the window can close once the
    ''' calculation has ended.
    ''' </summary>
    Private _closeRequested As Boolean

    ''' <summary>
    ''' Nothing after a cancel or failure, because it is cleared before each run and assigned only
    ''' when Calculate returns.
    ''' </summary>
    Public Property LastResult As ClosedTriangleVolumeResult

    ''' <summary>
    ''' Looks up the key in the "ClosedTriangleVolume" localization section and formats any args
    ''' into the text, for example counts and the volume.
    ''' </summary>
    Public Shared Function T(ByVal key As String, ByVal ParamArray args As Object()) As String
        Return LocalizationService.T("ClosedTriangleVolume", key, args)
    End Function

    ''' <summary>
    ''' Initial selection order: the choice whose GroupIndex equals sourceIndex, else the first
    ''' choice among the project's selected entities, else the first choice.
    ''' </summary>
    Public Sub New(ByVal project As ProyectoGeom, Optional ByVal sourceIndex As Integer = -1, Optional ByVal clipboardWriter As Func(Of String, Boolean) = Nothing)
        _project = project
        _clipboardWriter = If(clipboardWriter, New Func(Of String, Boolean)(AddressOf CalculationClipboard.TryCopy))
        Title = T("Title")
        Width = 570
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ' The brushes are defined in the window's own Resources, so the resource references below
        ' resolve to white and black here.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")

        Dim root = New StackPanel() With {.Margin = New Thickness(18)}
        Dim sourceLabel = New TextBlock() With {.Text = T("Source")}
        Dim sourceHint = New TextBlock() With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap}

        For Each text As TextBlock In {sourceLabel, sourceHint, _status, _resultText}
            text.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Next

        root.Children.Add(sourceLabel)
        root.Children.Add(_source)
        root.Children.Add(sourceHint)
        root.Children.Add(_resultText)
        root.Children.Add(_status)
        root.Children.Add(_progress)

        Dim actions = New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        _start.Content = T("Start")
        _close.Content = T("Close")
        actions.Children.Add(_start)
        actions.Children.Add(_close)
        root.Children.Add(actions)
        Content = root

        ' Each source reference becomes a Choice, named after its group and shown through
        ' DisplayMemberPath "Name".
        Dim choices = TriangleContourOperations.Sources(project).Select(Function(ref As EntityRef) New Choice() With {.Name = project.GetGroup(ref.Tipo, ref.GroupIndex).Name, .Reference = ref}).ToList()
        _source.ItemsSource = choices
        Dim selected = choices.FirstOrDefault(Function(c) c.Reference.GroupIndex = sourceIndex)
        If selected Is Nothing Then selected = choices.FirstOrDefault(Function(c) project.SelectedEntities.Contains(c.Reference))
        _source.SelectedItem = If(selected, choices.FirstOrDefault())
        ' With no choices nothing is selected, so SetBusy(False) leaves Start disabled.
        If choices.Count = 0 Then _status.Text = T("EmptySource")
        SetBusy(False)
        SetPrimaryAction(_start)

        AddHandler _start.Click, AddressOf CalculateVolume
        AddHandler _close.Click, Sub() Close()
        ' Calling e.Cancel keeps the window open until the running task reacts to the token; the
        ' later Close call then passes because _cancellation is Nothing by then.
        AddHandler Closing, Sub(sender As Object, e As Global.System.ComponentModel.CancelEventArgs)
            If _cancellation IsNot Nothing Then
                _closeRequested = True
                _cancellation.Cancel()
                _status.Text = T("Canceling")
                e.Cancel = True
            End If
        End Sub
    End Sub

    ''' <summary>
    ''' While busy, the Close button reads "Cancel". Its click still calls Close, which reaches the
    ''' Closing handler and cancels the run.
    ''' </summary>
    Private Sub SetBusy(ByVal busy As Boolean)
        _source.IsEnabled = Not busy
        _start.IsEnabled = Not busy AndAlso _source.SelectedItem IsNot Nothing
        _close.Content = T(If(busy, "Cancel", "Close"))
        _progress.IsIndeterminate = busy
    End Sub

    Public Class Choice
        Public Property Name As String
        Public Property Reference As EntityRef
    End Class

    ''' <summary>
    ''' The index refers to _project.Triangulos.Groups.
    ''' </summary>
    Public Event ErrorMeshGenerated(ByVal index As Integer)

    ''' <summary>
    ''' An Async Sub event handler. The guard ignores clicks while a run is active.
    ''' </summary>
    Private Async Sub CalculateVolume(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _cancellation IsNot Nothing Then
            Return
        End If

        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim selectedChoice = Me._source.SelectedItem
        Dim source = TryCast(selectedChoice, Choice)

        ' The reference is checked again against the current sources, because the project may have
        ' changed since the dialog was built.
        If source Is Nothing OrElse Not TriangleContourOperations.Sources(_project).Contains(source.Reference) Then
            _status.Text = T("EmptySource")
            Return
        End If

        Dim localCancellation = New CancellationTokenSource()
        Dim faces As ProjectionFace() = Nothing
        Try
            ' Capture runs on the UI thread before the busy state begins. On ArgumentException the
            ' token source was never stored, so it is disposed here.
            faces = ClosedTriangleVolumeOperations.Capture(_project, source.Reference)
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            localCancellation.Dispose()
            _status.Text = T("InvalidGeometry")
            Return
        End Try
        LastResult = Nothing
        _resultText.Text = ""
        _cancellation = localCancellation
        SetBusy(True)
        _status.Text = T("Calculating")

        Try
            ' The same token goes to both Calculate and Task.Run. The check on the next line
            ' discards a result that arrives after cancellation was requested.
            LastResult = Await Task.Run(Function() ClosedTriangleVolume.Calculate(faces, localCancellation.Token, True), localCancellation.Token)
            localCancellation.Token.ThrowIfCancellationRequested()

            _resultText.Text = T("Result", LastResult.Volume, LastResult.Area)
            _status.Text = T("Finished", LastResult.Faces, LastResult.Components, LastResult.ReorientedFaces, LastResult.DuplicatesRemoved)
            If LastResult.ContactEdges > 0 Then _status.Text &= Environment.NewLine & T("ContactEdges", LastResult.ContactEdges)
            ' The report holds the title, a "Source: name" line, the result text and the status
            ' text.
            Dim report = CalculationClipboard.Report(T("Title"), New String() {T("Source") & ": " & source.Name}, _resultText.Text, _status.Text)
            _status.Text &= Environment.NewLine & CalculationClipboard.Feedback(_clipboardWriter(report))
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            LastResult = Nothing
            _status.Text = T("Canceled")
        Catch ex As ClosedTriangleVolumeException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            LastResult = Nothing
            ' A failure caused by cancellation or by a disposed project is reported as canceled,
            ' and no error geometry is added.
            If localCancellation.IsCancellationRequested OrElse _project.IsDisposed Then
                _status.Text = T("Canceled")
            Else
                _status.Text = String.Join(Environment.NewLine, ex.Reasons.Select(Function(code) T(code)))
                Try
                    ' The tuple holds three values: Item1 is the new group index, or negative when
                    ' none was made; Item2 is a count shown in the created message; Item3 is the
                    ' number of unrepresentable faces. A failure here only adds a message.
                    Dim result = ClosedTriangleVolumeOperations.AddErrors(_project, faces, ex, T("ErrorNodeName", source.Name), T("ErrorCommand"))
                    If result.Item1 >= 0 Then
                        RaiseEvent ErrorMeshGenerated(result.Item1)
                        _status.Text &= Environment.NewLine & T("ErrorNodeCreated", _project.Triangulos.Groups(result.Item1).Name, result.Item2)
                    End If
                    If result.Item3 > 0 Then _status.Text &= Environment.NewLine & T("UnrepresentableFaces", result.Item3)
                Catch failure As Exception
                    _status.Text &= Environment.NewLine & T("ErrorNodeFailed", failure.Message)
                End Try
            End If
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ' A message that matches a known reason code is localized directly; for example
            ' "OpenMesh" gives T("OpenMesh"). Any other message is wrapped in T("Failed",
            ' message).
            Dim validationReasons = New String() {"InvalidGeometry", "EmptySource", "OpenMesh", "NonManifold", "InvalidOrientation", "ZeroVolume", "AmbiguousShells"}
            _status.Text = If(validationReasons.Contains(ex.Message), T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            _status.Text = T("Failed", ex.Message)
        Finally
            ' _cancellation is cleared before Close so that the Closing handler does not cancel
            ' the deferred close.
            _cancellation = Nothing
            localCancellation.Dispose()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Sub

End Class
