' Collects settings for profiles along the snapshot's path, shows a live profile count, and runs
' AlongLineProfileOperations.Calculate on a worker thread. Each edit to spacing, orientation,
' width mode or width goes through UpdateCount, which uses ReadSpacing and ReadWidth as validators
' and turns their ArgumentException message into a status line and the Generate button's enabled
' state. GenerateAsync locks the inputs through _busy, and the Closing handler works with it: a
' close during a run only cancels the token, and the window closes once the Finally block clears
' _busy. On success the profiles are kept in Result and DialogResult becomes True.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor

Public Class AlongLineProfilesDialog
    Inherits ParameterWindow

    Private ReadOnly _snapshot As AlongLineProfileOperations.Snapshot
    Private ReadOnly _spacing As New TextBox With {.Text = "10", .Margin = New Thickness(0, 6, 0, 14)}
    Private ReadOnly _orientation As New ComboBox With {.Margin = New Thickness(0, 6, 0, 14)}
    Private ReadOnly _widthMode As New ComboBox With {.Margin = New Thickness(0, 6, 0, 14)}
    Private ReadOnly _width As New TextBox With {.Text = "100", .Margin = New Thickness(0, 6, 0, 14)}
    Private ReadOnly _widthPanel As New StackPanel()
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _generate As New Button With {.MinWidth = 110, .IsDefault = True, .Margin = New Thickness(8, 0, 0, 0)}
    ''' <summary>
    ''' The worker and the Closing handler share this token source; it is created once for the
    ''' dialog's life and disposed on Closed.
    ''' </summary>
    Private _cancel As New System.Threading.CancellationTokenSource()
    Private _busy As Boolean
    ''' <summary>
    ''' Set when a close was refused during a run, so that GenerateAsync's Finally block closes the
    ''' window once the work ends.
    ''' </summary>
    Private _closeRequested As Boolean

    ''' <summary>
    ''' Filled only when Calculate returns at least one profile; otherwise it stays Nothing.
    ''' </summary>
    Public Property Result As List(Of AlongLineProfileOperations.Profile)

    Public Shared Function T(ByVal key As String, ByVal ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("AlongLineProfiles", key, args)
    End Function

    Public Sub New(ByVal snapshot As AlongLineProfileOperations.Snapshot, ByVal name As String)
        _snapshot = snapshot
        Width = 620
        MinWidth = 500
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        UseRecMinDialogStyle()

        Localize(Me, TitleProperty, "AlongLineProfiles", "Title")
        Dim root As New StackPanel With {.Margin = New Thickness(20)}
        root.Children.Add(New TextBlock With {.Text = name, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap})
        Dim lengthText As New TextBlock With {.Margin = New Thickness(0, 10, 0, 14)}
        ' The path length is shown with two decimals in the localization culture, e.g. 12345.678
        ' appears as 12.345,68 under es-ES.
        Localize(Sub() lengthText.Text = T("Length", snapshot.Path.Length.ToString("N2", CultureInfo.GetCultureInfo(RMFreeCore.Localization.LocalizationService.CurrentCulture))))
        root.Children.Add(lengthText)
        AddLabel(root, "Spacing")
        root.Children.Add(_spacing)
        AddLabel(root, "Orientation")
        _orientation.Items.Add(LocalizedChoice("AlongLineProfiles", "Normal"))
        _orientation.Items.Add(LocalizedChoice("AlongLineProfiles", "Vertical"))
        _orientation.SelectedIndex = 0
        root.Children.Add(_orientation)
        AddLabel(root, "WidthMode")
        _widthMode.Items.Add(LocalizedChoice("AlongLineProfiles", "UnlimitedWidth"))
        _widthMode.Items.Add(LocalizedChoice("AlongLineProfiles", "FixedWidth"))
        _widthMode.SelectedIndex = 0
        root.Children.Add(_widthMode)
        ' The width controls sit in their own panel so UpdateCount can collapse all of them unless
        ' FixedWidth is chosen.
        AddLabel(_widthPanel, "Width")
        _widthPanel.Children.Add(_width)
        AddLabel(_widthPanel, "WidthHint")
        root.Children.Add(_widthPanel)
        AddLabel(root, "Hint")
        root.Children.Add(_status)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim cancel As New Button With {.MinWidth = 100, .IsCancel = True}
        Localize(cancel, ContentProperty, "General", "Cancel")
        Localize(_generate, ContentProperty, "AlongLineProfiles", "Generate")
        buttons.Children.Add(cancel)
        buttons.Children.Add(_generate)
        root.Children.Add(buttons)
        Content = root

        AddHandler _generate.Click, Async Sub() Await GenerateAsync()
        AddHandler _spacing.TextChanged, Sub() UpdateCount()
        AddHandler _orientation.SelectionChanged, Sub() UpdateCount()
        AddHandler _widthMode.SelectionChanged, Sub() UpdateCount()
        AddHandler _width.TextChanged, Sub() UpdateCount()
        ' While a calculation runs, any close is refused and turned into a cancellation request;
        ' the flag lets GenerateAsync finish the close afterwards.
        AddHandler Closing, Sub(sender As Object, e As ComponentModel.CancelEventArgs)
                                If Not _busy Then Return
                                e.Cancel = True
                                _closeRequested = True
                                _cancel.Cancel()
                            End Sub
        AddHandler Closed, Sub() _cancel.Dispose()
        UpdateCount()
    End Sub

    Protected Overrides Sub RefreshLocalizedContent()
        ' Re-runs UpdateCount so the count or error text is rebuilt in the new language; during a
        ' run the Calculating text is left as it is.
        If Not _busy Then UpdateCount()
    End Sub

    Private Sub AddLabel(ByVal target As Panel, ByVal key As String)
        Dim caption As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
        Localize(caption, TextBlock.TextProperty, "AlongLineProfiles", key)
        target.Children.Add(caption)
    End Sub

    Private Function ReadSpacing() As Double
        Dim value As Double
        ' Commas become points so both 2,5 and 2.5 parse as 2.5 under the invariant culture; an
        ' entry with both separators, such as 1,000.5, becomes 1.000.5 and is rejected.
        If Not Double.TryParse(_spacing.Text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Throw New ArgumentException("InvalidSpacing")
        ' The count is discarded here; any ArgumentException that Path.Count raises for this
        ' spacing reaches the caller as a spacing error.
        _snapshot.Path.Count(value)
        Return value
    End Function

    Private Function ReadWidth() As Double?
        ' Nothing means unlimited width (index 0); otherwise the width is parsed like the spacing,
        ' and NaN, infinities and values at or below 0.0000002 are rejected.
        If _widthMode.SelectedIndex = 0 Then Return Nothing
        Dim value As Double
        If Not Double.TryParse(_width.Text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Not IsFinite(value) OrElse value <= 0.0000002 Then Throw New ArgumentException("InvalidWidth")
        Return value
    End Function

    Private Sub UpdateCount()
        If _busy Then Return
        _widthPanel.Visibility = If(_widthMode.SelectedIndex = 1, Visibility.Visible, Visibility.Collapsed)
        Try
            Dim count As Integer = _snapshot.Path.Count(ReadSpacing())
            ' Called only to validate the width; the count does not need its value.
            ReadWidth()
            _status.Text = T("Count", count)
            _generate.IsEnabled = True
        Catch ex As ArgumentException
            ' Any ArgumentException other than the width one, including one from Path.Count, is
            ' reported as invalid spacing.
            _status.Text = T(If(ex.Message = "InvalidWidth", "InvalidWidth", "InvalidSpacing"))
            _generate.IsEnabled = False
        End Try
    End Sub

    Private Async Function GenerateAsync() As Task
        If _busy Then Return
        Dim spacing As Double = ReadSpacing()
        Dim vertical As Boolean = _orientation.SelectedIndex = 1
        Dim maximumWidth As Double? = ReadWidth()

        _busy = True
        _generate.IsEnabled = False
        _spacing.IsEnabled = False
        _orientation.IsEnabled = False
        _widthMode.IsEnabled = False
        _width.IsEnabled = False
        _status.Text = T("Calculating")

        Try
            ' The inputs are copied into locals before the run, so the worker never reads WPF
            ' controls, which belong to the UI thread.
            Dim profiles As List(Of AlongLineProfileOperations.Profile) = Await Task.Run(Function() AlongLineProfileOperations.Calculate(_snapshot, spacing, vertical, _cancel.Token, maximumWidth))
            ' A cancel that arrived after Calculate had already returned still takes the Canceled
            ' path, so no result is accepted once a close was requested.
            _cancel.Token.ThrowIfCancellationRequested()

            If profiles.Count = 0 Then
                _status.Text = T("NoIntersections")
            Else
                Me.Result = profiles
                ' _busy must be cleared before DialogResult is set, because setting it closes the
                ' window and the Closing handler would otherwise cancel that close.
                _busy = False
                DialogResult = True
            End If
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' A VerticalTangent message gets its own text; any other ArgumentException is shown as
            ' a generic failure.
            _status.Text = T(If(ex.Message = "VerticalTangent", "VerticalTangent", "Failed"))
        Catch ex As Exception
            _status.Text = T("Failed")
        Finally
            _busy = False
            _spacing.IsEnabled = True
            _orientation.IsEnabled = True
            _generate.IsEnabled = True
            _widthMode.IsEnabled = True
            _width.IsEnabled = True
            ' Performs a close that the Closing handler held back; _busy is already False here, so
            ' the close goes through.
            If _closeRequested Then Close()
        End Try
    End Function
End Class
