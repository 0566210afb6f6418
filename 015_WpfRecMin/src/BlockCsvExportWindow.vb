' Runs a block CSV export on a background task while showing its progress, and lets the user
' cancel it. When the window loads, it starts the export through Task.Run with a shared
' cancellation token and a progress reporter. The Cancel button and the Closing event both signal
' that token, and Closing is refused while the export runs. When the task ends, the window closes
' itself, leaving Result, Failure or neither for the caller to read.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GarmeRen

Public Class BlockCsvExportWindow
    Inherits ParameterWindow

    Private ReadOnly _cancellation As New System.Threading.CancellationTokenSource()
    ''' <summary>
    ''' Stays True until the export task ends; while it is set, closing is refused and progress
    ''' updates are applied.
    ''' </summary>
    Private _running As Boolean = True

    ''' <summary>
    ''' Stays Nothing when the export is canceled or throws; Failure is set only for
    ''' non-cancellation exceptions.
    ''' </summary>
    Public Property Result As BlockCsvResult?
    Public Property Failure As Exception

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("BlockCsvExport", key, args)
    End Function

    Public Sub New(manager As BlockManager, groupIndex As Integer, path As String)
        Title = T("Title")
        Width = 430
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim root As New StackPanel With {.Margin = New Thickness(18)}

        Dim statusText As New TextBlock With {
            .Text = T("Preparing"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 12)
        }
        statusText.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Dim progress As New ProgressBar With {.Height = 18, .Maximum = 100, .IsIndeterminate = True}
        Dim cancelButton As New Button With {.Content = T("Cancel"), .Padding = New Thickness(8), .Margin = New Thickness(0, 14, 0, 0)}

        root.Children.Add(statusText)
        root.Children.Add(progress)
        root.Children.Add(cancelButton)
        Content = root

        AddHandler cancelButton.Click, Sub()
                                           _cancellation.Cancel()
                                       End Sub
        AddHandler Closing, Sub(sender As Object, e As ComponentModel.CancelEventArgs)
                                ' Closing during the export only requests cancellation; the window
                                ' stays open until the task ends and the Finally block closes it.
                                If _running Then
                                    _cancellation.Cancel()
                                    e.Cancel = True
                                End If
                            End Sub
        AddHandler Loaded, Async Sub(sender As Object, e As RoutedEventArgs)
                               ' Progress(Of T) created on the UI thread posts its callbacks back
                               ' to that thread, so the controls can be updated here.
                               Dim progressReporter As New Progress(Of BlockCsvProgress)(
                                   Sub(update)
                                       ' Ignores updates that are still queued after the export
                                       ' has finished.
                                       If Not _running Then Return
                                       progress.IsIndeterminate = False
                                       ' Math.Max avoids dividing by zero when Total is 0; for
                                       ' example, 250 written of 1000 gives 25.
                                       progress.Value = 100.0 * update.Written / Math.Max(1L, update.Total)
                                       statusText.Text = T("Progress", update.Written, update.Total)
                                   End Sub)

                               Try
                                   ' An OperationCanceledException is swallowed, so a canceled
                                   ' export leaves both Result and Failure unset.
                                   Result = Await Task.Run(
                                       Function() MelviLor.BlockCsvExportOperations.Export(manager, groupIndex, path, _cancellation.Token, progressReporter))
                               Catch canceledEx As OperationCanceledException
                               Catch ex As Exception
                                   Failure = ex
                               Finally
                                   ' This must be cleared before Close, or the Closing handler
                                   ' would cancel the close again.
                                   _running = False
                                   _cancellation.Dispose()
                                   Close()
                               End Try
                           End Sub
    End Sub
End Class
