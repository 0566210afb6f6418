' Walks a form's control tree to recolor every reachable control for a light or dark palette, and
' attaches custom Paint handlers to text-only buttons and to check boxes the first time each is
' seen. Per-control flags live in a ConditionalWeakTable keyed by the control, which is how Apply,
' PrimaryAction and the two paint handlers share state. PrimaryAction only works on a button that
' Apply has already reached, and its mark survives later Apply calls. The paint handlers read the
' stored Dark flag and the control's current colors, so Apply must run again after switching
' themes.
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices

''' <summary>Applies a light or dark theme to a form, with owner-drawn buttons and check boxes.</summary>
Public NotInheritable Class RecMinFormStyle
    ''' <summary>
    ''' Marked records an explicit PrimaryAction request, Primary is the effective flag recomputed
    ''' by Apply, and Dark selects the palette used while painting.
    ''' </summary>
    Private NotInheritable Class Appearance
        Public Dark As Boolean
        Public Primary As Boolean
        Public Marked As Boolean
    End Class

    ''' <summary>
    ''' An entry here also means the Paint handler is already attached, so a repeated Apply never
    ''' subscribes the same control twice.
    ''' </summary>
    Private Shared ReadOnly States As New ConditionalWeakTable(Of Control, Appearance)
    Public Shared ReadOnly Accent As Color = Color.FromArgb(255, 140, 0)
    Public Shared Sub PrimaryAction(button As Button)
        Dim state As Appearance = Nothing
        ' A button that Apply skipped has no entry, so the call silently does nothing. Setting
        ' Marked makes later Apply calls keep the button primary.
        If States.TryGetValue(button, state) Then
            state.Marked = True : state.Primary = True : button.BackColor = Accent : button.ForeColor = Color.FromArgb(31, 31, 31) : button.Invalidate()
        End If
    End Sub

    Public Shared Sub Apply(form As Form, dark As Boolean, ParamArray preserve() As Control)
        Dim excluded As New HashSet(Of Control)(preserve.Where(Function(c) c IsNot Nothing))
        ' Invalidate(True) repaints every child, so the owner-drawn controls pick up their new
        ' Dark flag at once.
        ApplyControl(form, form, dark, excluded) : form.Invalidate(True)
    End Sub

    Private Shared Sub ApplyControl(form As Form, control As Control, dark As Boolean, excluded As HashSet(Of Control))
        ' A skipped control's whole subtree is left untouched, because the return comes before the
        ' recursion at the end.
        If excluded.Contains(control) OrElse TypeOf control.Tag Is Color OrElse
           control.GetType().Name.EndsWith("Preview", StringComparison.Ordinal) OrElse TypeOf control Is PictureBox Then Return
        Dim background = If(dark, Color.FromArgb(31, 31, 31), Color.FromArgb(245, 243, 239))
        Dim panel As Control = control
        ' The walk starts at the control itself, so a card panel and everything inside it get the
        ' card surface. For example, a dark-mode label inside a card gets (41,41,41) instead of
        ' (31,31,31).
        While panel IsNot Nothing
            If TypeOf panel Is RecMinCardPanel Then
                background = If(dark, Color.FromArgb(41, 41, 41), Color.White) : Exit While
            End If
            panel = panel.Parent
        End While
        Dim inputBack = If(dark, Color.FromArgb(52, 52, 52), Color.FromArgb(250, 249, 247))
        Dim foreground = If(dark, Color.FromArgb(240, 240, 240), Color.FromArgb(31, 31, 31))
        control.BackColor = background : control.ForeColor = foreground
        ' Editable and list controls override the surface color with the slightly different input
        ' shade.
        If TypeOf control Is TextBoxBase OrElse TypeOf control Is ComboBox OrElse
           TypeOf control Is NumericUpDown OrElse TypeOf control Is ListBox Then control.BackColor = inputBack
        If TypeOf control Is DataGridView Then
            Dim grid = DirectCast(control, DataGridView)
            grid.BackgroundColor = inputBack : grid.EnableHeadersVisualStyles = False
            grid.DefaultCellStyle.BackColor = inputBack : grid.DefaultCellStyle.ForeColor = foreground
            grid.DefaultCellStyle.SelectionBackColor = If(dark, Color.FromArgb(73, 65, 51), Color.FromArgb(255, 230, 194))
            grid.DefaultCellStyle.SelectionForeColor = foreground
            grid.ColumnHeadersDefaultCellStyle.BackColor = background : grid.ColumnHeadersDefaultCellStyle.ForeColor = foreground
            grid.RowHeadersDefaultCellStyle.BackColor = background : grid.RowHeadersDefaultCellStyle.ForeColor = foreground
            grid.GridColor = If(dark, Color.FromArgb(87, 89, 81), Color.FromArgb(212, 210, 204))
            ' Returning here means the grid's own child controls are never visited.
            Return
        ElseIf TypeOf control Is Button AndAlso DirectCast(control, Button).Image Is Nothing Then
            Dim button = DirectCast(control, Button) : Dim state As Appearance = Nothing
            If Not States.TryGetValue(button, state) Then
                state = New Appearance : States.Add(button, state) : AddHandler button.Paint, AddressOf PaintButton
            End If
            ' This recomputes Primary on every call, keeping a flag set earlier by
            ' PrimaryAction.
            state.Dark = dark : state.Primary = state.Marked OrElse ReferenceEquals(form.AcceptButton, button) OrElse button.DialogResult = DialogResult.OK
            ' With a flat style and no border, the rounded outline drawn by PaintButton is the
            ' only visible edge.
            button.FlatStyle = FlatStyle.Flat : button.FlatAppearance.BorderSize = 0 : button.UseVisualStyleBackColor = False
            button.BackColor = If(state.Primary, Accent, If(dark, Color.FromArgb(41, 41, 41), Color.White))
            button.ForeColor = If(state.Primary, Color.FromArgb(31, 31, 31), foreground)
        ElseIf TypeOf control Is CheckBox Then
            Dim check = DirectCast(control, CheckBox) : Dim state As Appearance = Nothing
            If Not States.TryGetValue(check, state) Then
                state = New Appearance : States.Add(check, state) : AddHandler check.Paint, AddressOf PaintCheck
            End If
            state.Dark = dark : check.FlatStyle = FlatStyle.Flat
        End If
        For Each child As Control In control.Controls : ApplyControl(form, child, dark, excluded) : Next
    End Sub
    ''' <summary>
    ''' Four quarter arcs are added clockwise from the top-left corner, and CloseFigure joins them
    ''' with straight edges. A radius of 5 gives 10-unit corner arcs.
    ''' </summary>
    Private Shared Function Rounded(bounds As RectangleF, radius As Single) As GraphicsPath
        Dim diameter = radius * 2 : Dim path As New GraphicsPath
        path.AddArc(bounds.X, bounds.Y, diameter, diameter, 180, 90) : path.AddArc(bounds.Right - diameter, bounds.Y, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0, 90) : path.AddArc(bounds.X, bounds.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure() : Return path
    End Function
    Private Shared Sub PaintButton(sender As Object, e As PaintEventArgs)
        ' The scale is DeviceDpiOf's result over 96, so 144 DPI gives 1.5 and a corner radius of
        ' 7.5. The GetValue factory covers a button that has no entry yet.
        Dim button = DirectCast(sender, Button), state = States.GetValue(button, Function(b) New Appearance), scale = DeviceDpiOf(button) / 96.0!
        ' Clearing to the parent's color makes the corners outside the rounded shape blend into
        ' the surroundings.
        e.Graphics.Clear(button.Parent.BackColor) : e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim fill = button.BackColor
        If Not button.Enabled Then
            ' A disabled button mixes one part fill with three parts parent. For example, Accent
            ' over the light background (245,243,239) gives (247,217,179).
            Dim f = button.Parent.BackColor : fill = Color.FromArgb((fill.R + f.R * 3) \ 4, (fill.G + f.G * 3) \ 4, (fill.B + f.B * 3) \ 4)
        End If
        ' The half-pixel inset keeps the one-pixel outline inside the client area, and Max(1, ...)
        ' keeps the size positive on tiny buttons.
        Using path = Rounded(New RectangleF(0.5!, 0.5!, Math.Max(1, button.Width - 1), Math.Max(1, button.Height - 1)), 5 * scale)
            Using brush As New SolidBrush(fill), pen As New Pen(If(button.Focused, Accent, If(state.Dark, Color.FromArgb(87, 89, 81), Color.FromArgb(212, 210, 204))))
                e.Graphics.FillPath(brush, path) : e.Graphics.DrawPath(pen, path)
            End Using
        End Using
        TextRenderer.DrawText(e.Graphics, button.Text, button.Font, button.ClientRectangle, If(button.Enabled, button.ForeColor, SystemColors.GrayText), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        If button.Focused Then ControlPaint.DrawFocusRectangle(e.Graphics, Rectangle.Inflate(button.ClientRectangle, -4, -4), button.ForeColor, button.BackColor)
    End Sub
    Private Shared Sub PaintCheck(sender As Object, e As PaintEventArgs)
        Dim check = DirectCast(sender, CheckBox), state = States.GetValue(check, Function(c) New Appearance), scale = DeviceDpiOf(check) / 96.0!
        ' The box is 14 pixels scaled, capped at Height - 2. At 96 DPI with a height of 13, size
        ' is 11. Below 6 the handler returns before clearing, so the default drawing stays
        ' visible.
        Dim size = Math.Min(CInt(14 * scale), check.Height - 2) : If size < 6 Then Return
        ' leftBox is true for right-side CheckAlign values or right-to-left layout. In that case
        ' the box is placed at Width - size - 1.
        Dim leftBox = check.CheckAlign = ContentAlignment.TopRight OrElse check.CheckAlign = ContentAlignment.MiddleRight OrElse check.CheckAlign = ContentAlignment.BottomRight OrElse check.RightToLeft = RightToLeft.Yes
        Dim box As New RectangleF(If(leftBox, check.Width - size - 1, 1), (check.Height - size) \ 2, size, size)
        e.Graphics.Clear(check.BackColor) : e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using path = Rounded(box, 4 * scale)
            ' The Checked and Indeterminate states both fill the box with Accent.
            Using brush As New SolidBrush(If(check.CheckState <> CheckState.Unchecked, Accent, If(state.Dark, Color.FromArgb(52, 52, 52), Color.FromArgb(250, 249, 247))))
                Using pen As New Pen(If(check.Focused, Accent, If(state.Dark, Color.FromArgb(110, 112, 104), Color.FromArgb(184, 186, 179))))
                    e.Graphics.FillPath(brush, path) : e.Graphics.DrawPath(pen, path)
                End Using
            End Using
        End Using
        Using pen As New Pen(Color.FromArgb(31, 31, 31), 2 * scale)
            If check.CheckState = CheckState.Checked Then
                ' The check mark's points are fractions of size. With size 14 and box.X 1, the x
                ' coordinates are 3.8, 7.02 and 12.2.
                e.Graphics.DrawLines(pen, {New PointF(box.X + size * 0.2!, box.Y + size * 0.5!), New PointF(box.X + size * 0.43!, box.Y + size * 0.73!), New PointF(box.X + size * 0.8!, box.Y + size * 0.25!)})
            ElseIf check.CheckState = CheckState.Indeterminate Then
                e.Graphics.DrawLine(pen, box.X + size * 0.25!, box.Y + size / 2.0!, box.Right - size * 0.25!, box.Y + size / 2.0!)
            End If
        End Using
        Dim textArea = check.ClientRectangle, gap = CInt(3 * scale)
        ' The text area gives up the box width plus a scaled gap on whichever side holds the box.
        If leftBox Then textArea.Width -= size + gap Else textArea.X += size + gap : textArea.Width -= size + gap
        TextRenderer.DrawText(e.Graphics, check.Text, check.Font, textArea, If(check.Enabled, check.ForeColor, SystemColors.GrayText), TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        ' The focus rectangle surrounds only the text, not the box.
        If check.Focused Then ControlPaint.DrawFocusRectangle(e.Graphics, textArea, check.ForeColor, check.BackColor)
    End Sub
End Class
