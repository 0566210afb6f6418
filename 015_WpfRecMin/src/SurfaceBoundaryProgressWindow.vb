' A fixed-width dialog that shows progress for a cancellable boundary job. The job reads Token,
' pushes updates through Report and finally calls Complete. Until Complete runs, both the Cancel
' button and any attempt to close the window request cancellation instead of closing. Once
' cancellation or completion happens, later reports are ignored. The last update is kept so
' RefreshLocalizedContent can rebuild the text in a new language.
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports GalvaRo.Surfaces

Public Class SurfaceBoundaryProgressWindow : Inherits ParameterWindow
    Private ReadOnly _cancellation As New CancellationTokenSource
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap,
                                                    .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Minimum = 0.0F, .Maximum = 100.0F,
                                                        .IsIndeterminate = True}
    Private ReadOnly _details As New TextBlock With {.TextWrapping = TextWrapping.Wrap,
                                                     .Margin = New Thickness(0, 8, 0, 0)}
    Public Property Spacing As Double
    Public Property MaximumEdge As Double
    ReadOnly Property Token As CancellationToken
        Get
            Return _cancellation.Token
        End Get
    End Property
    Private ReadOnly _cancel As New Button With {.MinWidth = 100, .Padding = New Thickness(10, 5, 10, 5),
                                                 .Margin = New Thickness(0, 14, 0, 0), .HorizontalAlignment = HorizontalAlignment.Right}
    Private _finished As Boolean
    Private _latestProgress As BoundaryProgress?

    Private Shared Function T(key As String, ParamArray args() As Object) As String
        ' Every text lookup uses the "SurfaceBoundary" table with format arguments.
        Return RMFreeCore.Localization.LocalizationService.T("SurfaceBoundary", key, args)
    End Function

    Public Sub New()
        Localize(Me, Window.TitleProperty, "SurfaceBoundary", "Menu")
        Me.Width = 470
        Me.SizeToContent = SizeToContent.Height
        Me.ResizeMode = ResizeMode.NoResize
        Me.ShowInTaskbar = False
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' These local entries take precedence over inherited ones for the two resource references
        ' below, giving a white background and black text.
        Me.Resources("AppBackgroundBrush") = Brushes.White
        Me.Resources("AppForegroundBrush") = Brushes.Black
        Me.SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        Me.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Dim panel As New StackPanel With {.Margin = New Thickness(20)}
        Localize(_status, TextBlock.TextProperty, "SurfaceBoundary", "Preparing")
        Localize(_cancel, ContentControl.ContentProperty, "SurfaceBoundary", "Cancel")
        panel.Children.Add(_status)
        panel.Children.Add(_progress)
        panel.Children.Add(_details)
        panel.Children.Add(_cancel)
        Me.Content = panel
        AddHandler _cancel.Click,
        Sub()
            CancelWork()
        End Sub
        AddHandler Me.Closing,
        Sub(sender, e)
            ' Closing is vetoed until Complete has set _finished.
            If _finished Then Return
            e.Cancel = True
            CancelWork()
        End Sub
    End Sub

    Private Sub CancelWork()
        _cancellation.Cancel()
        _cancel.IsEnabled = False
        _status.Text = T("Canceling")
    End Sub

    Public Sub Report(update As BoundaryProgress)
        ' Dropping updates after cancellation keeps the "Canceling" text from being overwritten.
        If _finished OrElse _cancellation.IsCancellationRequested Then Return
        _latestProgress = update
        _status.Text = T(update.Stage)
        ' A positive MaximumEdge is the signal that the edge-limit values are present, and the
        ' last ones are kept for relocalizing.
        If update.MaximumEdge > 0.0 Then
            Me.Spacing = update.Spacing
            Me.MaximumEdge = update.MaximumEdge
            _details.Text = T("EdgeLimit", Me.Spacing, Me.MaximumEdge)
        End If
        ' A non-positive Total means the amount of work is unknown, so the bar shows indeterminate
        ' motion.
        _progress.IsIndeterminate = update.Total <= 0
        If update.Total > 0 Then
            ' Percentage of work done, for example 30 of 120 gives 25.
            _progress.Value = 100.0 * update.Processed / update.Total
            _status.Text &= " " & T("Progress", update.Processed, update.Total)
        End If
    End Sub

    Protected Overrides Sub RefreshLocalizedContent()
        If _finished Then Return
        If _cancellation.IsCancellationRequested Then
            _status.Text = T("Canceling")
        ElseIf _latestProgress.HasValue Then
            ' Re-applying the stored update rebuilds the status text in the current language.
            Report(_latestProgress.Value)
        End If
        If Me.MaximumEdge > 0.0 Then
            _details.Text = T("EdgeLimit", Me.Spacing, Me.MaximumEdge)
        End If
    End Sub

    Public Sub Complete()
        ' Set before Close so the Closing handler lets the window close.
        _finished = True
        Me.Close()
        ' Disposed after closing. Reading Token afterwards throws, while Report still returns
        ' early because _finished is checked first.
        _cancellation.Dispose()
    End Sub
End Class
