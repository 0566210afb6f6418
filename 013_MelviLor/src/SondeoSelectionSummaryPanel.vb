' Shows a borderless popup that never takes focus and summarises a selected sample range: a bold
' title, the depth range, the thickness, and then one caption/value row per mean. SetSummary
' stores the summary, works out how many rows fit in each column for the given working area, and
' sizes the window to match. OnPaint draws with that same layout. FollowPointer places the window
' beside the cursor through PopupLocation. Hit tests report the window as transparent, so the
' pointer passes through to whatever lies beneath.
Imports System.Globalization
Imports RMFreeCore.Models

Friend NotInheritable Class SondeoSelectionSummaryPanel
    Inherits LocalizedToolForm

    ''' <summary>
    ''' Win32 extended-style and hit-test values used by CreateParams and WndProc.
    ''' </summary>
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTTRANSPARENT As Integer = -1

    ''' <summary>
    ''' While this is Nothing, OnPaint draws nothing beyond the base form.
    ''' </summary>
    Private _summary As SondeoSampleSelectionSummary
    Private _workingArea As Rectangle
    ''' <summary>
    ''' Set by SetSummary and read by OnPaint, so the window size and the row positions always
    ''' agree.
    ''' </summary>
    Private _rowsPerColumn As Integer = 1
    Private _columnWidth As Integer = 260

    Private Function Px(value As Integer) As Integer
        Return RecMinDpiLayout.Pixels(Me, value)
    End Function

    Private ReadOnly Property LineHeight() As Integer
        Get
            ' A row is at least 27 scaled pixels tall, or the font height plus 8 when the font is
            ' taller.
            Return Math.Max(Px(27), Font.Height + Px(8))
        End Get
    End Property

    Private ReadOnly Property HeaderHeight() As Integer
        Get
            ' Rows begin here, just below the separator line that OnPaint draws at 96 scaled
            ' pixels.
            Return Px(110)
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Font = New Font("Segoe UI", 9.0F)
        AutoScaleDimensions = New SizeF(DeviceDpi, DeviceDpi)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.FromArgb(250, 250, 250)
        ForeColor = Color.FromArgb(35, 35, 35)
        DoubleBuffered = True
    End Sub

    Protected Overrides Sub ApplyToolPresentation(dark As Boolean)
        RecMinFormStyle.Apply(Me, dark)
    End Sub

    Protected Overrides Sub RefreshToolLanguage()
        Invalidate()
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' NOACTIVATE keeps focus in the window underneath, and TOOLWINDOW keeps the popup out
            ' of the taskbar and Alt+Tab.
            cp.ExStyle = (cp.ExStyle Or WS_EX_NOACTIVATE) Or WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef message As Message)
        If message.Msg = WM_NCHITTEST Then
            message.Result = New IntPtr(HTTRANSPARENT)
            Return
        End If

        MyBase.WndProc(message)
    End Sub

    Public Sub SetSummary(summary As SondeoSampleSelectionSummary, workingArea As Rectangle)
        ' Repeated calls with the same summary object and the same area skip the layout work and
        ' the repaint.
        If ReferenceEquals(_summary, summary) AndAlso _workingArea = workingArea Then Return

        _summary = summary
        _workingArea = workingArea
        ' The 24 pixels are padding. For example, with unscaled pixels and a 600 pixel high area:
        ' (600 - 110 - 24) \ 27 gives 17 rows.
        Dim rowsAvailable = Math.Max(1, (workingArea.Height - HeaderHeight - Px(24)) \ LineHeight)
        ' Rows are capped at the number of means. With no means, the value still stays at 1, which
        ' avoids a division by zero below.
        _rowsPerColumn = Math.Max(1, Math.Min(rowsAvailable, summary.Means.Count))
        ' 40 means at 17 rows per column gives Ceiling(2.35), which is 3 columns.
        Dim columnCount = Math.Max(1, CInt(Math.Ceiling(CDbl(summary.Means.Count) / _rowsPerColumn)))
        ' Each column is at most 320 scaled pixels wide. An 800 pixel wide area gives (800 - 24) \
        ' 3, which is 258.
        _columnWidth = Math.Max(1, Math.Min(Px(320), (workingArea.Width - Px(24)) \ columnCount))
        ClientSize = New Size(
            Math.Min(workingArea.Width, columnCount * _columnWidth + Px(24)),
            Math.Min(workingArea.Height, HeaderHeight + _rowsPerColumn * LineHeight + Px(8)))
        Invalidate()
    End Sub

    Public Shared Function PopupLocation(pointer As Point, popup As Size, area As Rectangle) As Point
        ' The popup first tries below and to the right of the pointer, and flips to the left if it
        ' would cross the right edge. A vertical overflow pins it to the bottom, and the final
        ' clamp keeps the whole window inside the area.
        Dim x = pointer.X + 18
        If x + popup.Width > area.Right Then x = pointer.X - popup.Width - 18
        Dim y = pointer.Y + 16
        If y + popup.Height > area.Bottom Then y = area.Bottom - popup.Height
        Return New Point(
            Math.Max(area.Left, Math.Min(x, area.Right - popup.Width)),
            Math.Max(area.Top, Math.Min(y, area.Bottom - popup.Height)))
    End Function

    Public Sub FollowPointer(pointer As Point)
        ' This reads the current Size, so it should run after SetSummary has sized the window.
        Location = PopupLocation(pointer, Size, Screen.FromPoint(pointer).WorkingArea)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _summary Is Nothing Then Return

        ' Fill and border colours follow how bright the current BackColor is.
        Dim isDark = BackColor.GetBrightness() < 0.5
        Dim fill = If(isDark, Color.FromArgb(41, 41, 41), Color.White)
        Dim line = If(isDark, Color.FromArgb(87, 89, 81), Color.FromArgb(212, 210, 204))
        Using brush As SolidBrush = New SolidBrush(fill)
            e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
        ControlPaint.DrawBorder(e.Graphics, ClientRectangle, line, ButtonBorderStyle.Solid)
        Using accent As SolidBrush = New SolidBrush(RecMinFormStyle.Accent)
            e.Graphics.FillRectangle(accent, 1, 1, Px(4), Px(82))
        End Using

        Using font = New Font(Me.Font, FontStyle.Bold)
            TextRenderer.DrawText(e.Graphics, SondeoInformationWindow.T("SelectionSummary"), font, New Rectangle(Px(16), Px(11), Width - Px(32), Px(25)), ForeColor, TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            TextRenderer.DrawText(e.Graphics, SondeoInformationWindow.T("SelectedThickness", _summary.Thickness), font, New Rectangle(Px(16), Px(62), Width - Px(32), Px(24)), ForeColor, TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        End Using
        TextRenderer.DrawText(e.Graphics, SondeoInformationWindow.T("SelectedDepths", _summary.From, _summary.To), Font, New Rectangle(Px(16), Px(37), Width - Px(32), Px(22)), ForeColor, TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        Using separator = New Pen(line)
            e.Graphics.DrawLine(separator, Px(12), Px(96), Width - Px(12), Px(96))
        End Using

        For index = 0 To _summary.Means.Count - 1
            Dim mean = _summary.Means(index)
            ' A negative Decimals value uses general format with six significant digits. Otherwise
            ' the value gets fixed decimals, capped at 12, so 3 becomes "N3".
            Dim formatValue = If(mean.Decimals < 0, "G6", "N" & Math.Min(12, mean.Decimals).ToString())
            Dim valueText = mean.Value.ToString(formatValue, CultureInfo.CurrentCulture)
            ' Rows fill column by column: index \ rows picks the column and index Mod rows picks
            ' the row. With 17 rows, index 20 lands in column 1, row 3.
            Dim bounds = New Rectangle(Px(12) + (index \ _rowsPerColumn) * _columnWidth, HeaderHeight + (index Mod _rowsPerColumn) * LineHeight, _columnWidth - Px(12), LineHeight)
            ' The caption takes 58% of the cell width, and the value is drawn right-aligned in the
            ' rest.
            Dim labelWidth = CInt(bounds.Width * 0.58)
            TextRenderer.DrawText(e.Graphics, mean.Caption, Font, New Rectangle(bounds.X, bounds.Y, labelWidth, bounds.Height), ForeColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            TextRenderer.DrawText(e.Graphics, valueText, Font, New Rectangle(bounds.X + labelWidth, bounds.Y, bounds.Width - labelWidth, bounds.Height), ForeColor, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        Next
    End Sub
End Class
