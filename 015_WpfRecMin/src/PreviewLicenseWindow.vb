' Shows a start-up licence window that refreshes the licence as soon as it loads. If the preview
' policy allows the result, it closes with DialogResult True. Otherwise it shows an
' invalid-licence message and enables Retry, which runs the same check again. Closing the window
' by any route cancels a pending refresh through the shared token source. The _checking flag keeps
' Load and Retry from running overlapping refreshes.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports RMFreeCore.Licensing
Imports RMFreeCore.Localization

Partial Public Class PreviewLicenseWindow
    Inherits WpfRecMin.ParameterWindow

    ''' <summary>
    ''' All text comes from the PreviewLicense section of the localization service, looked up by
    ''' key.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return LocalizationService.T("PreviewLicense", key)
    End Function

    Private ReadOnly _service As QuavaRexLicenseService
    Private ReadOnly _message As New TextBlock With {
        .TextWrapping = TextWrapping.Wrap,
        .Margin = New Thickness(0, 12, 0, 18),
        .LineHeight = 22,
        .FontSize = 14
    }
    Private ReadOnly _retry As New Button With {.Padding = New Thickness(16, 7, 16, 7), .Margin = New Thickness(0, 0, 8, 0)}
    Private ReadOnly _exit As New Button With {.Padding = New Thickness(16, 7, 16, 7), .IsCancel = True}
    ''' <summary>
    ''' _closed is set only by the Closed handler. _checking is true while a refresh is awaited.
    ''' </summary>
    Private _closed As Boolean, _checking As Boolean
    ''' <summary>
    ''' Cancelled when the window closes. Its token goes to every refresh.
    ''' </summary>
    Private ReadOnly _lifetime As New CancellationTokenSource()

    Public Sub New(service As QuavaRexLicenseService)
        MyBase.New()
        _service = service
        Title = "RecMin X — " & T("Title")
        Width = 560
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ShowInTaskbar = True
        Icon = New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/WpfRecMin;component/Images/RecMinX.ico", UriKind.Absolute))

        Dim stack As New StackPanel With {.Margin = New Thickness(24)}
        stack.Children.Add(New Image With {
            .Source = New Media.Imaging.BitmapImage(New Uri("pack://application:,,,/WpfRecMin;component/Images/RecMinX.png", UriKind.Absolute)),
            .Height = 100,
            .HorizontalAlignment = HorizontalAlignment.Center
        })
        stack.Children.Add(New TextBlock With {.Text = "RecMin X", .FontSize = 26, .FontWeight = FontWeights.SemiBold, .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(0, 8, 0, 0)})
        _message.Text = T("Checking")
        stack.Children.Add(_message)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        _retry.Content = T("Retry")
        _retry.IsEnabled = False
        _exit.Content = T("Exit")
        buttons.Children.Add(_retry)
        buttons.Children.Add(_exit)
        stack.Children.Add(buttons)
        Content = stack

        ' In dark mode the background and foreground brushes are replaced before
        ' ApplyParameterTheme runs.
        If My.Settings.DarkMode Then
            Resources("AppBackgroundBrush") = New Media.SolidColorBrush(Media.Color.FromRgb(30, 30, 30))
            Resources("AppForegroundBrush") = Media.Brushes.WhiteSmoke
        End If
        ApplyParameterTheme()

        ' The first check starts automatically on Loaded. Retry calls the same method, and the
        ' _checking guard ignores a second call while one is running.
        AddHandler Loaded, Async Sub() Await VerifyAsync()
        AddHandler _retry.Click, Async Sub() Await VerifyAsync()
        AddHandler _exit.Click, Sub() Close()
        AddHandler Closed, Sub()
                               _closed = True
                               _lifetime.Cancel()
                           End Sub
    End Sub

    ''' <summary>
    ''' Retry is disabled and the checking message is shown while the service refreshes.
    ''' </summary>
    Public Async Function VerifyAsync() As Task
        If _checking Then Return
        _checking = True
        _retry.IsEnabled = False
        _message.Text = T("Checking")
        Dim analysis As LicenseInformation
        Try
            analysis = Await _service.RefreshAsync(_lifetime.Token)
        Catch
            analysis = Nothing
        End Try
        ' After the await the window may already be closed. Returning here leaves its controls and
        ' DialogResult untouched, and _checking stays set on a window that is gone.
        If _closed OrElse _lifetime.IsCancellationRequested Then Return
        ' Only a completed check on an open window clears the guard and re-enables Retry, whether
        ' or not the licence was accepted.
        _checking = False
        _retry.IsEnabled = True
        ' Only a licence the server confirmed (now, or before in the cache) that the preview policy allows is
        ' accepted; RefreshAsync has already made that answer the service's Current.
        If analysis IsNot Nothing AndAlso PreviewLicensePolicy.Evaluate(analysis) = PreviewLicenseDecision.Allowed Then
            DialogResult = True
            Close()
        Else
            _message.Text = T("Invalid")
        End If
    End Function

End Class
