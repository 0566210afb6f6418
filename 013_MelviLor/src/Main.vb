' Draws and caches marker bitmaps for live machines, and supplies a form base that follows shared
' dark-mode and culture changes. Marker bitmaps are keyed by symbol, material, a 36-step heading
' and size, and are reused from a locked shared dictionary. Other markers instead scale a per-type
' picture, which is drawn once per id into a second dictionary. Each form subscribes to a shared
' theme event and the service culture event when built, moves both onto its UI thread, and
' unsubscribes on dispose.
Imports QuavaRex.Labels
Imports GalvaRo
Imports GarmeRen
Imports RMFreeCore
Imports RMFreeCore.Integrations.Minetrack

Public NotInheritable Class LiveMachineIcons

    ''' <summary>
    ''' Marker bitmaps by SymbolKey string; the shown code only adds entries, so the cache grows
    ''' with each new combination of symbol, material, heading and size.
    ''' </summary>
    Private Shared ReadOnly Symbols As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' Base pictures for Other markers, 40x40, by type id; CreateSymbol scales copies of them.
    ''' </summary>
    Private Shared ReadOnly Images As New Dictionary(Of Integer, Bitmap)
    Public Shared Function SymbolKey(marker As LiveMachineMarker, ByVal dx As Double, ByVal dy As Double) As String
        ' Other markers show the type picture, so their key holds only type and size.
        If marker.Symbol = MinetrackSymbol.Other Then Return $"type:{marker.TypeId}:{marker.SymbolSize}"
        ' Movement of 0.5 units or less gives -1, meaning no heading. Otherwise Atan2 plus Pi
        ' spans 0 to 2 Pi and maps to 0 through 36 in 10-degree steps, and Mod folds 36 back to 0.
        ' For example, dx=0, dy=1 gives 27; dx=1, dy=0 gives 18; and dx=-1, dy=0 gives 36, then 0.
        Dim angle = If(dx * dx + dy * dy <= 0.25, -1, CInt(((Math.Atan2(dy, dx) + Math.PI) * 36 / (2 * Math.PI))) Mod 36)
        ' Only Truck and Tanker keys keep the angle; other shapes share one bitmap whatever the
        ' movement.
        If marker.Symbol <> MinetrackSymbol.Truck AndAlso marker.Symbol <> MinetrackSymbol.Tanker Then angle = -1
        ' Enum values are written as integers, so this form starts with a digit or a minus sign
        ' and cannot match a "type:" key.
        Return $"{CInt(marker.Symbol)}:{CInt(marker.MaterialState)}:{angle}:{marker.SymbolSize}"
    End Function

    ''' <summary>
    ''' Builds the key outside the lock, then looks up, creates and stores inside it, so concurrent
    ''' callers with one new key get one bitmap. For Other markers the Images lock is taken inside
    ''' this one, and GetImage never takes Symbols. A cached arrow keeps the exact dx and dy of the
    ''' call that created it.
    ''' </summary>
    Public Shared Function GetSymbol(marker As LiveMachineMarker, ByVal dx As Double, ByVal dy As Double) As Bitmap
        Dim key = SymbolKey(marker, dx, dy)
        SyncLock Symbols
            Dim symbol As Bitmap = Nothing
            If Not Symbols.TryGetValue(key, symbol) Then

                symbol = CreateSymbol(marker, dx, dy)
                Symbols.Add(key, symbol)
            End If
            Return symbol
        End SyncLock
    End Function


    ''' <summary>
    ''' Tanker, Bulldozer and Worker have fixed colours. Only the other shapes show what they carry,
    ''' with slate grey when the material is unknown.
    ''' </summary>
    Public Shared Function MarkerColor(marker As LiveMachineMarker) As Color
        If marker.Symbol = MinetrackSymbol.Tanker Then Return Color.DodgerBlue
        If marker.Symbol = MinetrackSymbol.Bulldozer Then Return Color.Goldenrod
        If marker.Symbol = MinetrackSymbol.Worker Then Return Color.MediumOrchid
        Select Case marker.MaterialState
            Case MinetrackMaterialState.Waste : Return Color.ForestGreen
            Case MinetrackMaterialState.Ore : Return Color.Firebrick
        End Select
        Return Color.SlateGray
    End Function

    ''' <summary>
    ''' Draws one marker on a 40-unit design grid, with a MarkerColor fill and a white outline. It
    ''' does not cache, so reuse goes through GetSymbol.
    ''' </summary>
    Public Shared Function CreateSymbol(marker As LiveMachineMarker, ByVal dx As Double, ByVal dy As Double) As Bitmap
        ' This Bitmap constructor draws a resized copy, so the cached 40x40 picture is left as it
        ' is.
        If marker.Symbol = MinetrackSymbol.Other Then Return New Bitmap(GetImage(marker.TypeId), marker.SymbolSize, marker.SymbolSize)
        Dim symbol As New Bitmap(marker.SymbolSize, marker.SymbolSize)
        Using g = Graphics.FromImage(symbol), brush As New SolidBrush(MarkerColor(marker)), pen As New Pen(Color.White, 2)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Maps 40 design units onto SymbolSize pixels. The pens scale too, so at size 20 the
            ' 2-unit outline is 1 pixel wide.
            g.ScaleTransform(marker.SymbolSize / 40.0F, marker.SymbolSize / 40.0F)
            If marker.Symbol = MinetrackSymbol.Loader Then
                g.FillRectangle(brush, 5, 5, 30, 30) : g.DrawRectangle(pen, 5, 5, 30, 30)
            ElseIf marker.Symbol = MinetrackSymbol.Bulldozer Then
                Dim points = {New Point(20, 4), New Point(36, 35), New Point(4, 35)}
                g.FillPolygon(brush, points) : g.DrawPolygon(pen, points)
            ElseIf marker.Symbol = MinetrackSymbol.Worker Then
                g.FillRectangle(brush, 12, 4, 16, 32) : g.DrawRectangle(pen, 12, 4, 16, 32)
            Else
                ' Truck, Tanker and any symbol not matched above get a circle; only Tanker adds an
                ' inner ring.
                g.FillEllipse(brush, 4, 4, 32, 32) : g.DrawEllipse(pen, 4, 4, 32, 32)
                If marker.Symbol = MinetrackSymbol.Tanker Then g.DrawEllipse(pen, 10, 10, 20, 20)
                Dim distance = Math.Sqrt(dx * dx + dy * dy)
                ' Matches the no-heading case of SymbolKey: movements of 0.5 or less draw no
                ' arrow.
                If distance > 0.5 Then
                    dx /= distance : dy /= distance
                    Using arrowPen As New Pen(Color.White, 2.3F)
                        ' The shaft runs 8 units either side of the centre (20,20); with dx=1,
                        ' dy=0 it goes from (12,20) to (28,20). Positive dy points down, as in
                        ' screen coordinates.
                        g.DrawLine(arrowPen, CSng(20 - dx * 8), CSng(20 - dy * 8), CSng(20 + dx * 8), CSng(20 + dy * 8))
                        ' Arrowhead: points 3 units along the shaft and 5 to each side, meeting at
                        ' the tip. For dx=1, dy=0 they are (23,25), (28,20) and (23,15).
                        g.DrawLines(arrowPen,
                            {New PointF(CSng(20 + dx * 3 - dy * 5), CSng(20 + dy * 3 + dx * 5)),
                             New PointF(CSng(20 + dx * 8), CSng(20 + dy * 8)),
                             New PointF(CSng(20 + dx * 3 + dy * 5), CSng(20 + dy * 3 - dx * 5))})
                    End Using
                End If
            End If
        End Using
        Return symbol
    End Function
    ''' <summary>
    ''' Draws a 40x40 picture for a type id the first time it is asked for and keeps it. Each
    ''' picture is a white disc with a grey rim, then a shape chosen by the id.
    ''' </summary>
    Public Shared Function GetImage(ByVal typeId As Integer) As Bitmap
        SyncLock Images
            Dim image As Bitmap = Nothing
            If Images.TryGetValue(typeId, image) Then Return image
            image = New Bitmap(40, 40)
            Using g = Graphics.FromImage(image),
                  pen As New Pen(Color.FromArgb(35, 40, 45), 1.8F),
                  body As New SolidBrush(Color.FromArgb(247, 184, 38)),
                  glass As New SolidBrush(Color.FromArgb(105, 198, 223))
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.FillEllipse(Brushes.White, 1, 1, 38, 38)
                g.DrawEllipse(Pens.DimGray, 1, 1, 38, 38)
                Select Case typeId
                    Case 16
                        g.FillEllipse(body, 15, 6, 10, 10) : g.DrawEllipse(pen, 15, 6, 10, 10)
                        g.FillRectangle(Brushes.Orange, 13, 18, 14, 12) : g.DrawLine(pen, 16, 29, 13, 36)
                        g.DrawLine(pen, 24, 29, 27, 36) : g.DrawLine(pen, 13, 20, 8, 28) : g.DrawLine(pen, 27, 20, 32, 28)
                    Case 2, 5, 8, 17
                        g.FillRectangle(Brushes.DimGray, 5, 29, 24, 6)
                        g.FillRectangle(body, 6, 20, 22, 9) : g.DrawRectangle(pen, 6, 20, 22, 9)
                        g.FillRectangle(glass, 10, 13, 10, 9) : g.DrawRectangle(pen, 10, 13, 10, 9)
                        Using arm As New Pen(body.Color, 5)
                            g.DrawLines(arm, {New Point(23, 21), New Point(29, 8), New Point(35, 22)})
                        End Using
                        g.DrawLines(pen, {New Point(23, 21), New Point(29, 8), New Point(35, 22), New Point(31, 27), New Point(37, 27)})
                    Case 6, 9
                        Wheels(g, 8, 29, 24)
                        g.FillRectangle(body, 6, 20, 21, 9)
                        g.DrawRectangle(pen, 6, 20, 21, 9)
                        g.FillRectangle(glass, 10, 12, 10, 10)
                        g.DrawRectangle(pen, 10, 12, 10, 10) : g.DrawLines(pen, {New Point(23, 23), New Point(31, 29), New Point(36, 23), New Point(36, 33), New Point(29, 33)})
                    Case 3, 13, 15
                        g.FillRectangle(Brushes.DimGray, 5, 28, 26, 7)
                        g.FillRectangle(body, 8, 19, 21, 10) : g.DrawRectangle(pen, 8, 19, 21, 10)
                        g.FillRectangle(glass, 10, 11, 10, 10) : g.DrawRectangle(pen, 10, 11, 10, 10)
                        g.DrawLine(pen, 25, 25, 34, 31) : g.FillRectangle(body, 33, 22, 4, 13)
                    Case 11
                        g.FillRectangle(Brushes.DimGray, 7, 29, 25, 6)
                        g.FillRectangle(body, 8, 22, 20, 7) : g.DrawRectangle(pen, 8, 22, 20, 7)
                        g.FillRectangle(glass, 10, 14, 10, 9) : g.DrawRectangle(pen, 10, 14, 10, 9)
                        g.DrawLine(pen, 29, 6, 29, 30) : g.DrawLine(pen, 25, 6, 33, 6)
                        g.DrawLine(pen, 24, 13, 29, 9) : g.DrawLine(pen, 24, 19, 29, 15)
                    Case 12
                        Wheels(g, 7, 29, 28)
                        g.FillRectangle(body, 5, 23, 30, 5) : g.DrawRectangle(pen, 5, 23, 30, 5)
                        g.FillRectangle(glass, 10, 13, 9, 11) : g.DrawRectangle(pen, 10, 13, 9, 11)
                        g.DrawLine(pen, 20, 29, 27, 34)
                    Case 19
                        g.FillEllipse(Brushes.DimGray, 23, 24, 13, 12) : g.FillRectangle(body, 5, 21, 27, 8)
                        g.DrawRectangle(pen, 5, 21, 27, 8) : g.FillRectangle(glass, 10, 12, 10, 10)
                        g.DrawRectangle(pen, 10, 12, 10, 10) : g.FillEllipse(Brushes.Black, 7, 27, 10, 10)
                    ' Shared base for every id not listed above: wheels, a long body and a window
                    ' on the right. The inner Select then adds a shape on the left, or a trapezoid
                    ' for ids it does not list.
                    Case Else
                        Wheels(g, 9, 29, 25)
                        g.FillRectangle(body, 5, 21, 30, 9) : g.DrawRectangle(pen, 5, 21, 30, 9)
                        g.FillRectangle(glass, 25, 13, 9, 10) : g.DrawRectangle(pen, 25, 13, 9, 10)
                        Select Case typeId
                            Case 10, 14
                                g.FillEllipse(If(typeId = 10, Brushes.DodgerBlue, Brushes.OrangeRed), 5, 12, 20, 14)
                                g.DrawEllipse(pen, 5, 12, 20, 14)
                            Case 20
                                g.FillEllipse(Brushes.LightGray, 7, 10, 17, 17) : g.DrawEllipse(pen, 7, 10, 17, 17)
                                g.DrawLine(pen, 10, 13, 21, 24)
                            Case 21
                                g.DrawLine(pen, 10, 20, 27, 5) : g.DrawLine(pen, 27, 5, 34, 5) : g.DrawLine(pen, 34, 5, 34, 15)
                            Case 4, 7
                                g.FillRectangle(body, 7, 15, 15, 9) : g.DrawRectangle(pen, 7, 15, 15, 9)
                            Case 22, 23
                                g.FillRectangle(Brushes.DimGray, 5, 13, 18, 10) : g.DrawRectangle(pen, 5, 13, 18, 10)
                            Case Else
                                Dim cab = {New Point(4, 12), New Point(25, 12), New Point(22, 23), New Point(8, 23)}
                                g.FillPolygon(body, cab) : g.DrawPolygon(pen, cab)
                        End Select
                End Select
            End Using
            Images.Add(typeId, image)
            Return image
        End SyncLock
    End Function

    ''' <summary>
    ''' Draws two wheels on one row, at x and secondX. Each is a black disc 9 across with its
    ''' top-left at (x-4, y-2) and a grey hub 3 across, both centred near (x+0.5, y+2.5).
    ''' </summary>
    Private Shared Sub Wheels(g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal secondX As Integer)
        For Each wheelX In {x, secondX}
            g.FillEllipse(Brushes.Black, wheelX - 4, y - 2, 9, 9)
            g.FillEllipse(Brushes.LightGray, wheelX - 1, y + 1, 3, 3)
        Next
    End Sub
End Class

''' <summary>
''' Base for tool windows: each instance follows the shared theme and the service culture.
''' Subclasses override RefreshToolLanguage and ApplyToolPresentation to update their own text and
''' look.
''' </summary>
Public Class LocalizedToolForm
    Inherits Form

    Private Delegate Sub ThemeChangedEventHandler()
    ''' <summary>
    ''' Being Shared, this event holds a reference to each subscribed form until that form's Dispose
    ''' removes the handler.
    ''' </summary>
    Private Shared Event ThemeChanged As ThemeChangedEventHandler

    Private Shared _darkMode As Boolean

    Public Shared Sub SetDarkMode(ByVal dark As Boolean)
        ' An unchanged value returns before raising, so open forms are not repainted for nothing.
        ' Otherwise the event runs on the caller's thread, and each form moves to its own.
        If _darkMode = dark Then Return

        _darkMode = dark

        RaiseEvent ThemeChanged()
    End Sub
    Public Sub New()
        ' OnLoad calls DialogLayout.Complete only while the mode is still None, so a subclass that
        ' sets another mode skips it.
        AutoScaleMode = AutoScaleMode.None
        AddHandler ThemeChanged, AddressOf RefreshToolTheme
        AddHandler RMFreeCore.Localization.LocalizationService.CultureChanged, AddressOf CultureChanged
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If AutoScaleMode = AutoScaleMode.None Then QuavaRex.Display.DialogLayout.Complete(Me)
        ' Applies the current theme once at load, since a form created after the last SetDarkMode
        ' call receives no event.
        RefreshToolTheme()

        MyBase.OnLoad(e)
    End Sub

    Private Sub CultureChanged(ByVal sender As Object, ByVal e As EventArgs)
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            ' Culture changes may be raised off the UI thread; BeginInvoke re-enters this method
            ' on it without blocking the raiser.
            BeginInvoke(Sub() CultureChanged(sender, e))
            Return
        End If

        RefreshToolLanguage()
        Invalidate(True)
    End Sub
    ''' <summary>
    ''' Empty hook, called on the UI thread after each culture change.
    ''' </summary>
    Protected Overridable Sub RefreshToolLanguage()
    End Sub
    Public Sub RefreshToolTheme()
        If IsDisposed OrElse Disposing Then Return

        If InvokeRequired Then
            ' Posts back to the UI thread, as CultureChanged does, since SetDarkMode raises the
            ' event on whatever thread calls it.
            BeginInvoke(New MethodInvoker(AddressOf RefreshToolTheme))
            Return
        End If

        ApplyColors(Me, _darkMode)
        ' Three named dialog types also get RecMinFormStyle on top of the base colours.
        If TypeOf Me Is MissingDrawingCoordinateDialog OrElse TypeOf Me Is SondeoZoneIntersectionDialog OrElse TypeOf Me Is BlockSectionsWindow Then _
            RecMinFormStyle.Apply(Me, _darkMode)
        ApplyToolPresentation(_darkMode)
        Invalidate(True)
    End Sub

    Protected Overridable Sub ApplyToolPresentation(ByVal dark As Boolean)
    End Sub

    ''' <summary>
    ''' Walks the control tree. Each control gets the panel back colour and the text colour, input
    ''' controls then take the input colour, buttons go flat in dark mode, and a DataGridView is
    ''' styled cell by cell.
    ''' </summary>
    Private Shared Sub ApplyColors(ByVal control As Control, ByVal dark As Boolean)
        Dim panelColor = If(dark, Color.FromArgb(32, 32, 32), SystemColors.Control)
        Dim inputColor = If(dark, Color.FromArgb(45, 45, 48), SystemColors.Window)
        Dim textColor = If(dark, Color.FromArgb(235, 235, 235), SystemColors.ControlText)
        control.BackColor = panelColor
        control.ForeColor = textColor

        If TypeOf control Is TextBoxBase OrElse
           TypeOf control Is ComboBox OrElse
           TypeOf control Is ListBox OrElse
           TypeOf control Is NumericUpDown Then
            control.BackColor = inputColor
        ElseIf TypeOf control Is Button Then
            Dim button = DirectCast(control, Button)
            ' The visual-style back colour would hide the dark BackColor, so it is turned off only
            ' in dark mode.
            button.UseVisualStyleBackColor = Not dark
            button.FlatStyle = If(dark, FlatStyle.Flat, FlatStyle.Standard)
        ElseIf TypeOf control Is DataGridView Then
            Dim grid = DirectCast(control, DataGridView)
            grid.BackgroundColor = inputColor
            grid.EnableHeadersVisualStyles = False
            grid.DefaultCellStyle.BackColor = inputColor
            grid.DefaultCellStyle.ForeColor = textColor
            grid.DefaultCellStyle.SelectionBackColor = If(dark, Color.FromArgb(54, 83, 110), SystemColors.Highlight)
            grid.DefaultCellStyle.SelectionForeColor = If(dark, textColor, SystemColors.HighlightText)
            grid.ColumnHeadersDefaultCellStyle.BackColor = panelColor
            grid.ColumnHeadersDefaultCellStyle.ForeColor = textColor
            grid.RowHeadersDefaultCellStyle.BackColor = panelColor
            grid.RowHeadersDefaultCellStyle.ForeColor = textColor
            grid.GridColor = If(dark, Color.FromArgb(80, 80, 80), SystemColors.ControlDark)
            ' Returns without visiting the grid's own child controls.
            Return
        End If

        For Each child As Control In control.Controls
            ApplyColors(child, dark)
        Next
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Detaches from both events using the same method addresses the constructor attached,
            ' so neither event keeps this form or calls it after disposal.
            RemoveHandler ThemeChanged, AddressOf RefreshToolTheme
            RemoveHandler RMFreeCore.Localization.LocalizationService.CultureChanged, AddressOf CultureChanged
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class
