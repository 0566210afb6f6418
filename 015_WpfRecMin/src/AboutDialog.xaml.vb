' Shows an about dialog whose text comes from the "About" and "License" localization tables and
' whose license panel reflects the license service's current information. The constructor picks
' the service, caps the window size to the work area, fills every text, then subscribes to the
' service's change event. The Closed handler sets a flag and unsubscribes, so late notifications
' leave a closed window alone. RefreshLocalizedContent rebuilds all strings and finishes with
' UpdateLicenseInformation, which change notifications also call.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports RMFreeCore.Licensing
Imports RMFreeCore.Localization
Imports LocalizationService = RMFreeCore.Localization.LocalizationService

Partial Public Class AboutDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' The injected service, or LicenseSession.Service when none is passed.
    ''' </summary>
    Private ReadOnly _licenseService As QuavaRexLicenseService
    ''' <summary>
    ''' Set when the window closes; queued updates and the refresh failure handler check it before
    ''' touching controls.
    ''' </summary>
    Private _closed As Boolean

    Public Sub New(Optional licenseService As QuavaRexLicenseService = Nothing)
        InitializeComponent()
        PreserveControlColors(LogoBand)
        PreserveControlColors(HeroBand)
        _licenseService = If(licenseService, LicenseSession.Service)
        ' Caps the size at the work area minus 48 pixels, with floors: a 1040-high work area gives
        ' MaxHeight 992, while a 200-high one still gets 240.
        MaxHeight = Math.Max(240, SystemParameters.WorkArea.Height - 48)
        MaxWidth = Math.Max(320, SystemParameters.WorkArea.Width - 48)
        ' Runs only after _licenseService is assigned, because the override returns early while it
        ' is Nothing.
        RefreshLocalizedContent()
        CopyrightText.Text = $"© {DateTime.Today.Year} LanriTra"
        AddHandler _licenseService.InformationChanged, AddressOf OnLicenseChanged
        AddHandler Closed, Sub()
            _closed = True
            RemoveHandler _licenseService.InformationChanged, AddressOf OnLicenseChanged
        End Sub
    End Sub

    Protected Overrides Sub RefreshLocalizedContent()
        ' Skips calls that arrive before the constructor has assigned the service.
        If _licenseService Is Nothing Then Return
        Title = Text("Title")
        Dim informationalVersion = GetType(AboutDialog).Assembly.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()?.InformationalVersion
        ' Prefers the informational version with its "+" metadata cut off, so "1.4.0+abc" shows
        ' "1.4.0". Otherwise it uses the assembly version, and an empty string if both are
        ' missing.
        Dim displayVersion = If(String.IsNullOrWhiteSpace(informationalVersion), GetType(AboutDialog).Assembly.GetName().Version?.ToString(),
            informationalVersion.Split("+"c)(0))
        VersionText.Text = Text("Version", If(displayVersion, ""))
        HeadlineText.Text = Text("Headline")
        DescriptionText.Text = Text("Description")
        AudienceText.Text = Text("Audience")
        MiningTitleText.Text = Text("MiningTitle")
        MiningDetailText.Text = Text("MiningDetail")
        GeologyTitleText.Text = Text("GeologyTitle")
        GeologyDetailText.Text = Text("GeologyDetail")
        EducationTitleText.Text = Text("EducationTitle")
        EducationDetailText.Text = Text("EducationDetail")
        CopyrightText.Text = $"© {DateTime.Today.Year} LanriTra"
        RightsText.Text = Text("Rights")
        CloseButton.Content = Text("Close")
        ThirdPartyLink.Inlines.Clear()
        ThirdPartyLink.Inlines.Add(ThirdPartyNoticesDialog.T("Title"))
        UserDataLink.Inlines.Clear()
        UserDataLink.Inlines.Add(LocalizationService.T("MainWindow", "UserData.OpenFolder"))
        LicenseHeading.Text = LicenseText("Heading")
        RefreshLicenseButton.Content = LicenseText("Refresh")
        UpdateLicenseInformation()
    End Sub

    Private Shared Function LicenseText(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("License", key, args)
    End Function

    Private Sub OnLicenseChanged(sender As Object, e As EventArgs)
        ' Ignored after close or during dispatcher shutdown. Calls from other threads are queued
        ' with BeginInvoke, and the queued call checks the closed flag again because the window
        ' may close before it runs.
        If _closed OrElse Dispatcher.HasShutdownStarted Then Return
        If Dispatcher.CheckAccess() Then
            UpdateLicenseInformation()
        Else
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  If Not _closed Then UpdateLicenseInformation()
                                              End Sub))
        End If
    End Sub

    Private Sub UpdateLicenseInformation()
        ' While verification is checking, the refresh button is disabled and the summary uses
        ' "Checking". Otherwise it uses "NotChecked" or the "Status.<status>" key.
        Dim information = _licenseService.Current, checking = information.Verification = LicenseVerification.Checking
        RefreshLicenseButton.IsEnabled = Not checking
        LicenseSummary.Text = LicenseText(If(checking, "Checking", If(information.Verification = LicenseVerification.NotChecked, "NotChecked", $"Status.{information.Status}")))
        If information.Verification = LicenseVerification.Cached Then LicenseSummary.Text &= $" — {LicenseText("CachedSuffix")}"
        Dim lines As New List(Of String)
        ' Each detail is "label: value", and blank values show the NotAvailable text.
        Dim addLine = Sub(key As String, value As String) lines.Add($"{LicenseText(key)}: {If(String.IsNullOrWhiteSpace(value), LicenseText("NotAvailable"), value)}")
        addLine("Machine", information.MachineName)
        ' The Machine line is always present, but product details appear only when a product code
        ' is set.
        If information.ProductCode.Length > 0 Then
            addLine("ProductCode", information.ProductCode)
            addLine("RegisteredMachine", information.RegisteredMachineName)
            addLine("Customer", information.CustomerName)
            Dim licenseType = information.LicenseType
            ' The two known type values map to localized labels, and any other value is shown as
            ' is.
            If String.Equals(licenseType, "Compartida", StringComparison.OrdinalIgnoreCase) Then licenseType = LicenseText("TypeShared")
            If String.Equals(licenseType, "Fija", StringComparison.OrdinalIgnoreCase) Then licenseType = LicenseText("TypeFixed")
            addLine("Type", licenseType)
            addLine("LicenseKey", information.LicenseKey)
            ' An unknown assignment becomes an empty string, which addLine then shows as
            ' NotAvailable.
            addLine("Assigned", If(information.AssignedToEquipment.HasValue, LicenseText(If(information.AssignedToEquipment.Value, "Yes", "No")), ""))
            addLine("Maintenance", FormatLicenseDate(information.MaintenanceEndDate))
            If information.ActivationDate.HasValue Then addLine("Activation", FormatLicenseDate(information.ActivationDate))
            If Not String.IsNullOrWhiteSpace(information.RevocationReason) Then addLine("RevocationReason", information.RevocationReason)
        End If
        If information.LastVerifiedAt.HasValue Then addLine("LastVerified", information.LastVerifiedAt.Value.ToLocalTime().ToString("g", Globalization.CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture)))
        LicenseDetails.Text = String.Join(Environment.NewLine, lines)
        ' Puts the cached note on its own line above the issue text; when neither applies, the
        ' notice is cleared.
        LicenseNotice.Text = String.Concat(If(information.Verification = LicenseVerification.Cached, LicenseText("Cached") & Environment.NewLine, ""),
            If(information.Issue = LicenseIssue.None, "", LicenseText($"Issue.{information.Issue}")))
    End Sub

    Private Shared Function FormatLicenseDate(value As DateTime?) As String
        If Not value.HasValue Then Return ""
        ' UTC values are converted to local time. A value at exactly midnight prints as a short
        ' date ("d"), anything else with its time ("g"), in the current UI culture.
        Dim date_ = If(value.Value.Kind = DateTimeKind.Utc, value.Value.ToLocalTime(), value.Value)
        Return date_.ToString(If(date_.TimeOfDay = TimeSpan.Zero, "d", "g"), Globalization.CultureInfo.GetCultureInfo(LocalizationService.CurrentCulture))
    End Function

    Private Shared Function Text(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("About", key, args)
    End Function

    Private Sub ThirdParty_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the notices dialog modally with this window's dark or light look.
        Dim dialog As New ThirdPartyNoticesDialog(GeometryColorPicker.IsDark(Me), Nothing) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    Private Sub UserData_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim root = RMFreeCore.Common.RecMinUserStorage.Default.Root
            ' Creates the folder first so the shell has something to open. Only IO, access and
            ' Win32 errors become a message box; any other exception propagates.
            Directory.CreateDirectory(root)
            Process.Start(New ProcessStartInfo(root) With {.UseShellExecute = True})
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ComponentModel.Win32Exception
            MessageBox.Show(Me, LocalizationService.T("MainWindow", "UserData.Unavailable", ex.Message), "RecMin X")
        End Try
    End Sub

    Private Async Sub RefreshLicense_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Because this is an Async Sub, any failure is caught here and shown as a connection
            ' failure, unless the window has already closed.
            Await _licenseService.RefreshAsync()
        Catch
            If Not _closed Then LicenseNotice.Text = LicenseText("Issue.ConnectionFailed")
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
