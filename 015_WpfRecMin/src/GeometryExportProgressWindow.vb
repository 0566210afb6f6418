Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports RMFreeCore.Localization

''' <summary>
''' Modal progress window for geometry exports that drive a long-running backend. It shows status
''' text from the export's localization section and an indeterminate progress bar. Its cancel button
''' signals the cancellation token passed to the work function.
''' </summary>
''' <remarks>
''' Call <c>ShowDialog()</c>, then read <see cref="Succeeded" /> / <see cref="Failure" /> after the
''' dialog closes. <see cref="Succeeded" /> is <c>True</c> only when the work function completed
''' without throwing. The work function receives a progress reporter that replaces the status text,
''' and the cancellation token. The window closes itself when the work completes, is canceled or
''' faults.
''' </remarks>
Public Class GeometryExportProgressWindow
    Inherits ParameterWindow

    Private ReadOnly _localizationSection As String
    Private ReadOnly _cancellation As New System.Threading.CancellationTokenSource()
    Private _finished As Boolean

    Public Sub New(work As Func(Of IProgress(Of String), System.Threading.CancellationToken, System.Threading.Tasks.Task), Optional localizationSection As String = "DxfExport")
        _localizationSection = localizationSection
        Title = ExportText("Title")
        Width = 450
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim panel As New StackPanel() With {.Margin = New Thickness(20)}
        Dim statusText As New TextBlock() With {
            .Text = ExportText("Building"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)
        }
        Dim cancelButton As New Button() With {
            .Content = ExportText("Cancel"),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Padding = New Thickness(16, 5, 16, 5),
            .Margin = New Thickness(0, 14, 0, 0)
        }
        panel.Children.Add(statusText)
        panel.Children.Add(New ProgressBar() With {.Height = 6, .IsIndeterminate = True})
        panel.Children.Add(cancelButton)
        Content = panel

        AddHandler cancelButton.Click, Sub()
                                           _cancellation.Cancel()
                                           cancelButton.IsEnabled = False
                                           statusText.Text = ExportText("Canceling")
                                       End Sub
        AddHandler Closing, Sub(sender As Object, args As CancelEventArgs)
                                If Not _finished Then
                                    args.Cancel = True
                                    _cancellation.Cancel()
                                    cancelButton.IsEnabled = False
                                    statusText.Text = ExportText("Canceling")
                                End If
                            End Sub
        AddHandler Loaded, Async Sub()
                               Try
                                   Await work(New Progress(Of String)(Sub(value) statusText.Text = value), _cancellation.Token)
                                   Succeeded = True
                               Catch ex As OperationCanceledException
                               Catch ex As Exception
                                   Failure = ex
                               Finally
                                   _finished = True
                                   Close()
                                   _cancellation.Dispose()
                               End Try
                           End Sub
    End Sub

    Private Function ExportText(key As String) As String
        Return LocalizationService.T(_localizationSection, key)
    End Function

    Public Property Failure As Exception
    Public Property Succeeded As Boolean
End Class
