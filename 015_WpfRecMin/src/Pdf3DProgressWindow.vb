Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Modal progress window shared by the PDF 3D exports. It awaits the backend work and shows the
''' progress lines that the work reports. It offers cancellation through a cancellation token that
''' the backend polls. It swallows cancellation and errors, so the launching command does not need
''' to handle them at every site.
''' </summary>
''' <remarks>
''' Call <c>ShowDialog()</c>, then read <see cref="Succeeded" /> / <see cref="Failure" /> to decide
''' how to continue. The window closes itself when the work completes, is canceled or faults.
''' </remarks>
Public Class Pdf3DProgressWindow
    Inherits ParameterWindow

    Private ReadOnly _cancellation As New System.Threading.CancellationTokenSource()
    Private _finished As Boolean

    Public Sub New(work As Func(Of IProgress(Of String), System.Threading.CancellationToken, System.Threading.Tasks.Task))
        Title = Pdf3DModule.T("Menu")
        Width = 450
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim panel As New StackPanel() With {.Margin = New Thickness(20)}
        Dim statusText As New TextBlock() With {
            .Text = Pdf3DModule.T("Building"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)
        }
        Dim cancelButton As New Button() With {
            .Content = Pdf3DModule.T("Cancel"),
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
                                           statusText.Text = Pdf3DModule.T("Canceling")
                                       End Sub
        AddHandler Closing, Sub(sender As Object, args As CancelEventArgs)
                                If Not _finished Then
                                    args.Cancel = True
                                    _cancellation.Cancel()
                                    cancelButton.IsEnabled = False
                                    statusText.Text = Pdf3DModule.T("Canceling")
                                End If
                            End Sub
        AddHandler Loaded, Async Sub()
                                  Try
                                      Await work(New Progress(Of String)(Sub(value) statusText.Text = value), _cancellation.Token)
                                      Succeeded = True
                                  Catch ex As OperationCanceledException
                                      ' Treated as a controlled abort: Succeeded stays False and no error is surfaced.
                                  Catch ex As Exception
                                      Failure = ex
                                  Finally
                                      _finished = True
                                      Close()
                                      _cancellation.Dispose()
                                  End Try
                              End Sub
    End Sub
    Public Property Failure As Exception
    Public Property Succeeded As Boolean
End Class
