' Builds a release-notes window from an XML catalogue embedded in the assembly, listing each
' release's localized items under a heading. The constructor sets the size limits and brushes,
' then calls RebuildContent. That same method runs again when AppearanceChanged is raised or
' RefreshLocalizedContent is called, replacing the whole content tree while keeping the scroll
' position. Pending releases are listed first, and the rest follow in descending date order.
' Paragraph gives every text block the same styling, copied from the window's current values at
' build time.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Xml.Linq

Public Class ReleaseNotesDialog
    Inherits ParameterWindow

    Public Sub New(Optional darkMode As Boolean = False)
        Title = T("Title")
        Width = 740
        Height = 740
        MinWidth = 360
        MinHeight = 320
        ' The window is clamped to the work area minus 48 px but never below its minimum size. For
        ' example, a work area 728 px high gives a MaxHeight of 680, so the requested height of
        ' 740 is capped.
        MaxWidth = Math.Max(360, SystemParameters.WorkArea.Width - 48)
        MaxHeight = Math.Max(320, SystemParameters.WorkArea.Height - 48)
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ResizeMode = ResizeMode.CanResizeWithGrip
        FontFamily = New FontFamily("Segoe UI")
        FontSize = 14
        Resources("AppBackgroundBrush") = New SolidColorBrush(If(darkMode, Color.FromRgb(32, 34, 37), Color.FromRgb(250, 251, 252)))
        Resources("AppForegroundBrush") = New SolidColorBrush(If(darkMode, Color.FromRgb(236, 239, 242), Color.FromRgb(30, 43, 55)))
        RebuildContent()
        ' Paragraph copies colours as plain values instead of binding them, so a full rebuild is
        ' needed to pick up a new appearance.
        AddHandler AppearanceChanged, Sub() RebuildContent()
    End Sub

    ''' <summary>
    ''' Looks up a key in the localization service's "ReleaseNotes" section.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("ReleaseNotes", key)
    End Function

    Protected Overrides Sub RefreshLocalizedContent()
        RebuildContent()
    End Sub

    Private Sub RebuildContent()
        ' The scroll offset is captured before Content is replaced. On the first build Content is
        ' not yet a DockPanel, so the offset falls back to 0.
        Dim currentPanel = TryCast(Content, DockPanel)
        Dim previousReader = If(currentPanel Is Nothing, Nothing, currentPanel.Children.OfType(Of ScrollViewer)().FirstOrDefault())
        Dim previousVerticalOffset = If(previousReader Is Nothing, 0, previousReader.VerticalOffset)
        Dim darkMode = GeometryColorPicker.IsDark(Me)
        Title = T("Title")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Background = New SolidColorBrush(If(darkMode, Color.FromRgb(32, 34, 37), Color.FromRgb(250, 251, 252)))
        Dim root As New DockPanel With {.Margin = New Thickness(26, 22, 26, 20)}
        ' These are inherited text properties, so any descendant that does not set its own values
        ' uses the window's.
        root.SetValue(TextElement.ForegroundProperty, Foreground)
        root.SetValue(TextElement.FontFamilyProperty, FontFamily)
        root.SetValue(TextElement.FontSizeProperty, FontSize)
        Dim actions As New DockPanel With {.Margin = New Thickness(0, 16, 0, 0)}
        ' IsDefault and IsCancel are both True, so both Enter and Escape trigger this button.
        Dim closeButton As New Button With {
            .Content = T("Close"),
            .IsDefault = True,
            .IsCancel = True,
            .MinWidth = 100,
            .Padding = New Thickness(16, 7, 16, 7),
            .Margin = New Thickness(16, 0, 0, 0),
            .Foreground = Foreground,
            .Background = New SolidColorBrush(If(darkMode, Color.FromRgb(55, 59, 64), Colors.White)),
            .BorderBrush = New SolidColorBrush(If(darkMode, Color.FromRgb(100, 107, 115), Color.FromRgb(176, 185, 194)))
        }
        AddHandler closeButton.Click, Sub() Me.Close()
        DockPanel.SetDock(closeButton, Dock.Right)
        actions.Children.Add(closeButton)
        actions.Children.Add(New TextBlock With {
            .Text = T("Reopen"),
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .FontSize = 12,
            .VerticalAlignment = VerticalAlignment.Center
        })
        DockPanel.SetDock(actions, Dock.Bottom)
        root.Children.Add(actions)

        Dim stack As New StackPanel With {.Margin = New Thickness(0, 0, 12, 0)}
        Dim titleBlock As TextBlock = Paragraph(T("Title"))
        titleBlock.FontSize = 26
        ' NaN returns LineHeight to automatic, overriding the fixed 21 set by Paragraph, which
        ' would be too tight for 26-point text.
        titleBlock.LineHeight = Double.NaN
        titleBlock.FontWeight = FontWeights.SemiBold
        stack.Children.Add(titleBlock)
        stack.Children.Add(Paragraph(T("Intro")))

        ' The resource name must match the embedded file's manifest name exactly; if it does not
        ' match, the stream is Nothing and the dialog throws.
        Using stream = GetType(ReleaseNotesDialog).Assembly.GetManifestResourceStream("WpfRecMin.Resources.ReleaseNotes.xml")
            If stream Is Nothing Then
                Throw New InvalidOperationException("Missing release notes catalogue.")
            End If
            Dim catalogue = XDocument.Load(stream)
            Dim culture = CultureInfo.GetCultureInfo(RMFreeCore.Localization.LocalizationService.CurrentCulture)
            ' Releases with no Item elements are skipped. Sorting on the Boolean in descending
            ' order puts pending releases (True) first. The date string then sorts
            ' chronologically, because the yyyy-MM-dd format orders text and time the same way.
            For Each release In catalogue.Root.Elements("Release").Where(Function(r) r.Elements("Item").Any()).OrderByDescending(Function(r) CStr(r.Attribute("status")) = "pending").ThenByDescending(Function(r) CStr(r.Attribute("date")))
                Dim pending = CStr(release.Attribute("status")) = "pending"
                Dim id As String = CStr(release.Attribute("id"))
                ' A pending release shows its sinceVersion. Any other release shows displayVersion
                ' if that attribute is non-blank, otherwise its version, with "-alpha" appended on
                ' the alpha channel. For example, version 2.3 on the alpha channel displays as
                ' "2.3-alpha".
                Dim version As String = CStr(release.Attribute(If(pending, "sinceVersion", "version")))
                Dim displayVersion As String = CStr(release.Attribute("displayVersion"))
                If Not pending AndAlso Not String.IsNullOrWhiteSpace(displayVersion) Then
                    version = displayVersion
                ElseIf Not pending AndAlso CStr(release.Attribute("channel")) = "alpha" Then
                    version &= "-alpha"
                End If
                ' ParseExact throws if the attribute is missing or not in yyyy-MM-dd form. The
                ' result is then shown as a short date in the UI culture.
                Dim releaseDate As Date = Date.ParseExact(CStr(release.Attribute(If(pending, "sinceDate", "date"))), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                ' The localized format receives the version as {0} and the date as {1}. A pending
                ' release with a targetVersion is reformatted below with three arguments: target,
                ' since-version and date.
                Dim header As TextBlock = Paragraph(String.Format(culture, T(If(pending, "PendingReleaseHeading", "ReleaseHeading")), version, releaseDate.ToString("d", culture)))
                Dim targetVersion As String = CStr(release.Attribute("targetVersion"))
                If pending AndAlso Not String.IsNullOrWhiteSpace(targetVersion) Then
                    header.Text = String.Format(culture, T("PendingTargetHeading"), targetVersion, version, releaseDate.ToString("d", culture))
                End If
                header.FontSize = 17
                header.FontWeight = FontWeights.SemiBold
                header.Margin = New Thickness(0, 14, 0, 10)
                If pending Then
                    ' Pending headings get a blue accent, chosen to contrast with the current
                    ' background.
                    header.Foreground = New SolidColorBrush(If(darkMode, Color.FromRgb(112, 203, 255), Color.FromRgb(0, 94, 146)))
                End If
                stack.Children.Add(header)
                For Each item In release.Elements("Item")
                    ' Each bullet's text key is built as "Release.<id>.<key>", so every catalogue
                    ' item needs a matching localization entry.
                    Dim row As TextBlock = Paragraph("• " & T("Release." & id & "." & CStr(item.Attribute("key"))))
                    row.Margin = New Thickness(12, 0, 0, 10)
                    stack.Children.Add(row)
                Next
            Next
        End Using

        Dim reader As New ScrollViewer With {
            .Content = stack,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        root.Children.Add(reader)
        Content = root
        ' Restoring the offset after the swap keeps the reader's position when the language or
        ' appearance changes.
        reader.ScrollToVerticalOffset(previousVerticalOffset)
    End Sub

    Private Function Paragraph(text As String) As TextBlock
        Return New TextBlock With {
            .Text = text,
            .Foreground = Foreground,
            .FontFamily = FontFamily,
            .FontSize = FontSize,
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = 21,
            .Margin = New Thickness(0, 0, 0, 10)
        }
    End Function
End Class
