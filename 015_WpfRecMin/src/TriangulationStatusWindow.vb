' Shows a modal status window that runs a supplied asynchronous task once loaded and reports its
' progress and elapsed time. The task receives a cancellation token and a progress sink. Reports
' pass through Progress, which is created on the UI thread and so raises Report there. The Cancel
' button and attempts to close the window request cancellation while work runs. Success or
' cancellation ends the dialog with True or False. Any other error leaves the window open with a
' message and a Close button.
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Localization
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
#Disable Warning IDE0060 ' Remove unused parameter

''' <summary>Displays long-running triangulation processing status and cancellation.</summary>
Public Class TriangulationStatusWindow
    Inherits ParameterWindow

    Private ReadOnly _work As Func(Of System.Threading.CancellationToken, IProgress(Of TriangulationProgress), Task)
    Private ReadOnly _cancellation As New System.Threading.CancellationTokenSource()
    Private ReadOnly _clock As New Stopwatch()
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _elapsed As New TextBlock With {.Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Minimum = 0, .Maximum = 100, .IsIndeterminate = True}
    Private ReadOnly _cancel As New Button With {
        .MinWidth = 100,
        .Margin = New Thickness(0, 16, 0, 0),
        .Padding = New Thickness(12, 6, 12, 6),
        .HorizontalAlignment = HorizontalAlignment.Right}
    ''' <summary>
    ''' Set before DialogResult is assigned, so the Closing handler lets the window close instead of
    ''' cancelling.
    ''' </summary>
    Private _finished As Boolean

    ''' <summary>
    ''' Looks up localized text in the TriangulationStatus section, formatting any arguments into
    ''' it.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("TriangulationStatus", key, args)
    End Function

    Public Sub New(work As Func(Of System.Threading.CancellationToken, IProgress(Of TriangulationProgress), Task))
        _work = work
        Title = T("Title")
        Width = 510
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        Dim panel As New StackPanel With {.Margin = New Thickness(20)}
        _status.Text = T("Preparing")
        _cancel.Content = T("Cancel")
        For Each element As UIElement In {_status, _elapsed, _progress, _cancel}
            panel.Children.Add(element)
        Next
        Content = panel

        ' Ticks once per second, so the elapsed text first appears after about one second.
        AddHandler _timer.Tick, Sub() _elapsed.Text = T("Elapsed", _clock.Elapsed.TotalSeconds)
        AddHandler _cancel.Click, Sub()
                                      If _finished Then
                                          Close()
                                      Else
                                          CancelWork()
                                      End If
                                  End Sub
        ' Closing during work is refused and turned into a cancellation request; the window closes
        ' once RunAsync finishes.
        AddHandler Closing, Sub(sender, e)
                                If Not _finished Then
                                    e.Cancel = True
                                    CancelWork()
                                End If
                            End Sub
        AddHandler Loaded, Async Sub() Await RunAsync()
    End Sub

    Private Sub CancelWork()
        _cancellation.Cancel()
        _cancel.IsEnabled = False
        _status.Text = T("Canceling")
    End Sub

    Public Sub Report(update As TriangulationProgress)
        ' Later reports are ignored after completion or cancellation, so they cannot overwrite the
        ' Canceling or error text.
        If _finished OrElse _cancellation.IsCancellationRequested Then Return
        _status.Text = T(update.Stage)
        ' A non-positive Total shows an indeterminate bar; e.g. Processed 25 of Total 200 sets the
        ' bar to 12.5.
        _progress.IsIndeterminate = update.Total <= 0
        If update.Total > 0 Then
            _progress.Value = 100.0 * update.Processed / update.Total
            _status.Text &= " " & T("Count", update.Processed, update.Total)
        End If
    End Sub

    Private Async Function RunAsync() As Task
        _clock.Start()
        _timer.Start()
        Dim progress = New Progress(Of TriangulationProgress)(AddressOf Report)
        Try
            ' Yielding at Background priority lets the window render before the work begins.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            Await _work(_cancellation.Token, progress)
            ' Work that returns normally after cancellation was requested is still treated as
            ' cancelled.
            _cancellation.Token.ThrowIfCancellationRequested()
            _finished = True
            DialogResult = True
        Catch ex As OperationCanceledException
            _finished = True
            DialogResult = False
        Catch ex As Exception
            _finished = True
            _progress.IsIndeterminate = False
            _cancel.Content = T("Close")
            _cancel.IsEnabled = True
            ' An ArgumentException whose message is EmptyResult or SourceChanged uses that message
            ' as its text key; every other error shows the Failed text with the exception message.
            Dim key As String = If(TypeOf ex Is ArgumentException AndAlso New String() {"EmptyResult", "SourceChanged"}.Contains(ex.Message), ex.Message, "Failed")
            _status.Text = If(key = "Failed", T(key, ex.Message), T(key))
        Finally
            _clock.Stop()
            _timer.Stop()
            ' The token source is disposed on every exit path, after the clock and timer stop.
            _cancellation.Dispose()
        End Try
    End Function
End Class
#Enable Warning IDE0060 ' Remove unused parameter
