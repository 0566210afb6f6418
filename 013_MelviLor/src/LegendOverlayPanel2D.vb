' A floating legend box for a 2D drawing area, with a header holding the title and a close button,
' a scrolling list of colour swatch rows, and a corner resize grip. Configure stores the shared
' LegendOverlayState, then applies the theme, builds rows from the LegendDefinition and sizes the
' panel; ApplyStoredPosition then places it inside the parent. Dragging the header moves the
' control and dragging the grip resizes it, both from screen cursor deltas clamped to the parent
' client area. On release the size and a 0..1 position within the free travel range are written
' back to the state, so placement scales with the parent. A locked state blocks both gestures, and
' closing only raises CloseRequested for the subscriber to act on.
Imports MelviLor.ModeloGeometria

Public Class LegendOverlayPanel2D
    Inherits UserControl

    Private ReadOnly _headerPanel As Panel
    Private ReadOnly _titleLabel As Label
    Private ReadOnly _closeButton As Button
    Private ReadOnly _itemsPanel As FlowLayoutPanel
    ''' <summary>
    ''' Shared with the owner and Nothing until Configure runs; the drag, resize and close handlers
    ''' all do nothing while it is Nothing.
    ''' </summary>
    Private _state As LegendOverlayState
    Private ReadOnly _resizeGrip As Label
    Private _dragging As Boolean
    ''' <summary>
    ''' Screen coordinates are recorded because the control moves under the cursor, so
    ''' client-relative mouse positions would shift during the drag.
    ''' </summary>
    Private _dragStartMouse As Point
    Private _dragStartLocation As Point

    Private _resizing As Boolean
    Private _resizeStartMouse As Point
    Private _resizeStartSize As Size

    ''' <summary>
    ''' Raised only when a state is set; the panel never removes or hides itself.
    ''' </summary>
    Public Event CloseRequested(sender As LegendOverlayPanel2D, state As LegendOverlayState)

    Public Sub New()
        Width = 210
        Height = 180
        ' These bounds also clamp every size computed by auto-fit, stored-size restore and grip
        ' resizing.
        MinimumSize = New Size(120, 70)
        MaximumSize = New Size(480, 620)
        BorderStyle = BorderStyle.FixedSingle
        DoubleBuffered = True

        _headerPanel = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Cursor = Cursors.SizeAll
        }

        _titleLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(7, 0, 4, 0),
            .Cursor = Cursors.SizeAll,
            .Font = New Font(Font, FontStyle.Bold)
        }

        _closeButton = New Button() With {
            .Dock = DockStyle.Right,
            .Width = 28,
            .Text = "×",
            .FlatStyle = FlatStyle.Flat,
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        _closeButton.FlatAppearance.BorderSize = 0

        _itemsPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(6, 5, 6, 5)
        }

        ' Placed from the initial 210x180 size, giving (192, 162); the Bottom/Right anchor keeps
        ' it in the corner as the panel is resized.
        _resizeGrip = New Label() With {
            .Size = New Size(16, 16),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .Location = New Point(Width - 18, Height - 18),
            .Text = "◢",
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = Color.Transparent,
            .Cursor = Cursors.SizeNWSE,
            .TabStop = False
        }

        ' The Fill control is added before the edge-docked one in both containers, which puts the
        ' edge control lower in z-order, so WinForms docks it first and the Fill control gets only
        ' the remaining space.
        _headerPanel.Controls.Add(_titleLabel)
        _headerPanel.Controls.Add(_closeButton)
        Controls.Add(_itemsPanel)
        Controls.Add(_headerPanel)
        Controls.Add(_resizeGrip)
        ' The items panel fills the corner, so the grip must sit above it in z-order to stay
        ' visible and clickable.
        _resizeGrip.BringToFront()

        AddHandler _closeButton.Click, AddressOf CloseButton_Click
        AddHandler _headerPanel.MouseDown, AddressOf Drag_MouseDown
        AddHandler _headerPanel.MouseMove, AddressOf Drag_MouseMove
        AddHandler _headerPanel.MouseUp, AddressOf Drag_MouseUp
        AddHandler _titleLabel.MouseDown, AddressOf Drag_MouseDown
        AddHandler _titleLabel.MouseMove, AddressOf Drag_MouseMove
        AddHandler _titleLabel.MouseUp, AddressOf Drag_MouseUp

        ' Drag_MouseDown captures the mouse on this UserControl itself, so after the press, move
        ' and release messages arrive here rather than on the header or title.
        AddHandler MouseMove, AddressOf Drag_MouseMove
        AddHandler MouseUp, AddressOf Drag_MouseUp
        AddHandler MouseCaptureChanged, AddressOf Panel_MouseCaptureChanged

        AddHandler _resizeGrip.MouseDown, AddressOf ResizeGrip_MouseDown
        AddHandler _resizeGrip.MouseMove, AddressOf ResizeGrip_MouseMove
        AddHandler _resizeGrip.MouseUp, AddressOf ResizeGrip_MouseUp
        AddHandler _resizeGrip.MouseDoubleClick, AddressOf ResizeGrip_MouseDoubleClick
        AddHandler _resizeGrip.MouseCaptureChanged, AddressOf ResizeGrip_MouseCaptureChanged
    End Sub

    ''' <summary>
    ''' If capture is lost without a MouseUp, this ends the drag and still saves the position
    ''' reached.
    ''' </summary>
    Private Sub Panel_MouseCaptureChanged(sender As Object, e As EventArgs)
        If Not Capture AndAlso _dragging Then
            _dragging = False
            SaveNormalizedPosition()
        End If
    End Sub

    ''' <summary>
    ''' The title uses the definition name if it is not blank, otherwise the state's LegendName,
    ''' otherwise an empty string. The theme is applied before the rows are built because each row
    ''' copies the items panel colour when it is created. The auto-fit inside BuildLegendRows runs
    ''' first, so a saved size can then override it.
    ''' </summary>
    Public Sub Configure(state As LegendOverlayState, definition As LegendDefinition, darkMode As Boolean)
        _state = state
        If definition IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(definition.Name) Then
            _titleLabel.Text = definition.Name
        ElseIf state IsNot Nothing Then
            _titleLabel.Text = If(state.LegendName, "")
        Else
            _titleLabel.Text = ""
        End If

        ApplyTheme(darkMode)
        BuildLegendRows(definition)
        ApplyStoredSize()
    End Sub

    ''' <summary>
    ''' A stored dimension of zero or less keeps the auto-fitted value, and a stored value is
    ''' clamped, so a stored Width2D of 600 becomes 480.
    ''' </summary>
    Private Sub ApplyStoredSize()
        If _state Is Nothing Then Exit Sub

        Dim requestedWidth As Integer = Width
        Dim requestedHeight As Integer = Height
        If _state.Width2D > 0 Then requestedWidth = CInt(_state.Width2D)
        If _state.Height2D > 0 Then requestedHeight = CInt(_state.Height2D)

        requestedWidth = Math.Max(MinimumSize.Width, Math.Min(MaximumSize.Width, requestedWidth))
        requestedHeight = Math.Max(MinimumSize.Height, Math.Min(MaximumSize.Height, requestedHeight))

        Size = New Size(requestedWidth, requestedHeight)
        PerformLayout()
        _itemsPanel.PerformLayout()
        UpdateLegendRowWidths()
        _resizeGrip.BringToFront()
    End Sub


    ''' <summary>
    ''' The grip takes capture so that moves outside its 16-pixel area keep arriving.
    ''' </summary>
    Private Sub ResizeGrip_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _state Is Nothing OrElse _state.IsLocked Then
            Exit Sub
        End If

        _resizing = True
        _resizeStartMouse = Cursor.Position
        _resizeStartSize = Size
        _resizeGrip.Capture = True
        _resizeGrip.BringToFront()
    End Sub

    Private Sub ResizeGrip_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _resizing Then Exit Sub

        Dim currentScreen As Point = Cursor.Position
        ' For example, a start size of 210x180 with the cursor moving from (500,400) to (540,380)
        ' requests 250x160.
        Dim requestedWidth As Integer = _resizeStartSize.Width + currentScreen.X - _resizeStartMouse.X
        Dim requestedHeight As Integer = _resizeStartSize.Height + currentScreen.Y - _resizeStartMouse.Y
        Dim maxWidth As Integer = MaximumSize.Width
        Dim maxHeight As Integer = MaximumSize.Height

        ' Resize only grows/shrinks to the visible area inside the drawing zone.
        If Parent IsNot Nothing Then
            ' The limit is the distance from the panel's edge to the parent's far edge, but never
            ' less than the minimum. With a parent width of 600 and Left at 450 the limit is 150;
            ' with Left at 550 it becomes 120, so the panel can still overflow.
            maxWidth = Math.Min(maxWidth, Math.Max(MinimumSize.Width, Parent.ClientSize.Width - Left))
            maxHeight = Math.Min(maxHeight, Math.Max(MinimumSize.Height, Parent.ClientSize.Height - Top))
        End If

        requestedWidth = Math.Max(MinimumSize.Width, Math.Min(maxWidth, requestedWidth))
        requestedHeight = Math.Max(MinimumSize.Height, Math.Min(maxHeight, requestedHeight))
        Size = New Size(requestedWidth, requestedHeight)

        ' The state is updated on every move, so it is current even if the gesture ends by losing
        ' capture.
        _state.Width2D = requestedWidth
        _state.Height2D = requestedHeight

        PerformLayout()
        _itemsPanel.PerformLayout()
        UpdateLegendRowWidths()

        ' Invalidating the parent with its children and updating at once repaints the area a
        ' shrinking panel uncovers, with no lag.
        If Parent IsNot Nothing Then
            Parent.Invalidate(True)
            Parent.Update()
        End If
        BringToFront()
        _resizeGrip.BringToFront()
    End Sub

    Private Sub ResizeGrip_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not _resizing Then Exit Sub
        FinishResize()
    End Sub

    Private Sub ResizeGrip_MouseCaptureChanged(sender As Object, e As EventArgs)
        If Not _resizeGrip.Capture AndAlso _resizing Then
            FinishResize()
        End If
    End Sub

    ''' <summary>
    ''' The guard makes this safe to re-enter. Releasing capture below fires MouseCaptureChanged,
    ''' which calls back here, but by then _resizing is already False.
    ''' </summary>
    Private Sub FinishResize()
        If Not _resizing Then Exit Sub
        _resizing = False

        If _state IsNot Nothing Then
            _state.Width2D = Width
            _state.Height2D = Height
        End If

        ' The position is re-normalised because a new size changes the travel range that the
        ' stored fractions refer to.
        SaveNormalizedPosition()
        If _resizeGrip.Capture Then _resizeGrip.Capture = False

        If Parent IsNot Nothing Then
            Parent.Invalidate(True)
            Parent.Update()
        End If
        BringToFront()
        _resizeGrip.BringToFront()
    End Sub

    ''' <summary>
    ''' Zeroing the stored size makes later ApplyStoredSize calls keep the auto-fit, and
    ''' AdjustPanelSize refits to the current contents straight away.
    ''' </summary>
    Private Sub ResizeGrip_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _state Is Nothing OrElse _state.IsLocked Then Exit Sub
        _resizing = False
        _resizeGrip.Capture = False
        _state.Width2D = 0
        _state.Height2D = 0
        AdjustPanelSize()
        SaveNormalizedPosition()

        If Parent IsNot Nothing Then
            Parent.Invalidate(True)
            Parent.Update()
        End If
        BringToFront()
        _resizeGrip.BringToFront()
    End Sub

    ''' <summary>
    ''' Rows are rebuilt from scratch under suspended layout; an absent or empty item list produces
    ''' a single "-" row.
    ''' </summary>
    Private Sub BuildLegendRows(definition As LegendDefinition)
        _itemsPanel.SuspendLayout()
        _itemsPanel.Controls.Clear()

        If definition Is Nothing OrElse definition.Items Is Nothing OrElse definition.Items.Count = 0 Then
            AddTextRow("-")
            AdjustPanelSize()
            _itemsPanel.ResumeLayout()
            Exit Sub
        End If

        If definition.IsNumeric Then
            ' Numeric bands are ordered from the highest MinValue down. Each band runs from its
            ' own minimum up to the minimum of the band above it, and the top band is open-ended.
            Dim items = definition.Items.
                Where(Function(item) item IsNot Nothing).
                OrderByDescending(Function(item) Convert.ToDouble(item.MinValue, Globalization.CultureInfo.InvariantCulture)).
                ToList()

            For i As Integer = 0 To items.Count - 1
                Dim item = items(i)
                Dim text As String
                If i = 0 Then
                    ' With minimums of 10, 5 and 0 the rows read "≥ 10", "5 – 10", "0 – 5", and
                    ' then "< 0" in the null colour.
                    text = "≥ " & FormatLegendNumber2D(item.MinValue)
                Else
                    Dim previousValue As Double? = items(i - 1).MinValue
                    text = FormatLegendNumber2D(item.MinValue) & " – " & FormatLegendNumber2D(previousValue)
                End If
                AddColourRow(text, item.ColorArgb)
            Next

            If items.Count > 0 Then
                AddColourRow("< " & FormatLegendNumber2D(items.Last().MinValue), definition.NullColor)
            End If
        Else
            ' Nothing entries are skipped, and an item with no ExactValue shows an empty label.
            For Each item In definition.Items.Where(Function(candidate) candidate IsNot Nothing)
                AddColourRow(If(item.ExactValue, ""), item.ColorArgb)
            Next
            AddColourRow("Sin valor", definition.NullColor)
        End If

        AdjustPanelSize()
        _itemsPanel.ResumeLayout()
    End Sub

    ''' <summary>
    ''' The value is passed through an invariant-culture string so any numeric type parses. It is
    ''' then shown with six significant digits in the current culture: 1234567.8 becomes
    ''' "1.23457E+06", and 0.5 shows as "0,5" where the comma is the decimal separator. Text that is
    ''' not numeric is returned unchanged.
    ''' </summary>
    Private Shared Function FormatLegendNumber2D(value As Object) As String
        If value Is Nothing Then Return ""
        Dim text As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        Dim numericValue As Double
        If Double.TryParse(text, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands,
                           Globalization.CultureInfo.InvariantCulture, numericValue) Then
            Return numericValue.ToString("G6", Globalization.CultureInfo.CurrentCulture)
        End If
        Return text
    End Function

    ''' <summary>
    ''' The 180-pixel width is provisional, and UpdateLegendRowWidths later stretches each row and
    ''' label to the panel. The foreground colour is copied here, and ApplyTheme does not recolour
    ''' rows that already exist.
    ''' </summary>
    Private Sub AddColourRow(text As String, argb As Integer)
        Dim row As New Panel() With {
            .Width = 180,
            .Height = 23,
            .Margin = New Padding(0, 0, 0, 2)
        }
        Dim swatch As New Panel() With {
            .Location = New Point(1, 3),
            .Size = New Size(17, 17),
            .BackColor = Color.FromArgb(argb),
            .BorderStyle = BorderStyle.FixedSingle
        }
        Dim label As New Label() With {
            .Location = New Point(25, 1),
            .Size = New Size(150, 20),
            .Text = text,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = _itemsPanel.ForeColor
        }
        row.Controls.Add(swatch)
        row.Controls.Add(label)
        _itemsPanel.Controls.Add(row)
    End Sub

    Private Sub AddTextRow(text As String)
        Dim label As New Label() With {
            .Width = 180,
            .Height = 24,
            .Text = text,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = _itemsPanel.ForeColor
        }
        _itemsPanel.Controls.Add(label)
    End Sub

    ''' <summary>
    ''' The width is the widest of the title plus the close button plus 12, each plain label plus
    ''' 12, and each swatch label plus 33, which covers the 25-pixel label offset and spacing.
    ''' </summary>
    Private Sub AdjustPanelSize()
        Dim desiredWidth As Integer = 0
        Dim titleSize = TextRenderer.MeasureText(_titleLabel.Text, _titleLabel.Font)
        Dim titleWidth As Integer = titleSize.Width + _closeButton.Width + 12
        desiredWidth = Math.Max(desiredWidth, titleWidth)

        For Each control As Control In _itemsPanel.Controls
            If TypeOf control Is Label Then
                Dim label = DirectCast(control, Label)
                Dim textSize = TextRenderer.MeasureText(label.Text, label.Font)
                desiredWidth = Math.Max(desiredWidth, textSize.Width + 12)
            Else
                For Each inner As Label In control.Controls.OfType(Of Label)()
                    Dim textSize = TextRenderer.MeasureText(inner.Text, inner.Font)
                    desiredWidth = Math.Max(desiredWidth, textSize.Width + 33)
                Next
            End If
        Next

        Width = Math.Max(MinimumSize.Width, Math.Min(MaximumSize.Width, desiredWidth))

        ' For example, three colour rows give 10 + 3 × (23 + 2) = 85, and adding the 28-pixel
        ' header and 4 gives a height of 117.
        Dim desiredRowsHeight As Integer = _itemsPanel.Padding.Vertical
        desiredRowsHeight += _itemsPanel.Controls.Cast(Of Control)().Sum(Function(control) control.Height + control.Margin.Vertical)

        Dim desiredHeight As Integer = _headerPanel.Height + desiredRowsHeight + 4
        Height = Math.Max(MinimumSize.Height, Math.Min(MaximumSize.Height, desiredHeight))
        PerformLayout()
        _itemsPanel.PerformLayout()
        UpdateLegendRowWidths()
    End Sub

    ''' <summary>
    ''' Fits rows to the items panel's client width, taking off padding, 4 spare pixels, and the
    ''' scrollbar width when the rows are taller than the visible area. For example, a client width
    ''' of 208 leaves 192, so a swatch label gets 192 − 25 − 3 = 164.
    ''' </summary>
    Private Sub UpdateLegendRowWidths()
        Dim desiredRowsHeight As Integer = _itemsPanel.Padding.Vertical
        desiredRowsHeight += _itemsPanel.Controls.Cast(Of Control)().Sum(Function(control) control.Height + control.Margin.Vertical)

        Dim mustShowVerticalScroll As Boolean = desiredRowsHeight > _itemsPanel.ClientSize.Height
        Dim availableWidth As Integer = _itemsPanel.ClientSize.Width - _itemsPanel.Padding.Horizontal - 4
        If mustShowVerticalScroll Then
            availableWidth -= SystemInformation.VerticalScrollBarWidth
        End If
        availableWidth = Math.Max(40, availableWidth)

        For Each control As Control In _itemsPanel.Controls
            control.Width = availableWidth
            If TypeOf control Is Label Then
                control.Width = availableWidth
            Else
                For Each inner As Label In control.Controls.OfType(Of Label)()
                    inner.Width = Math.Max(20, availableWidth - inner.Left - 3)
                Next
            End If
        Next

        ' Setting the scroll minimum to the full row height keeps the scrollbar range in step with
        ' the content.
        _itemsPanel.AutoScrollMinSize = New Size(0, desiredRowsHeight)
    End Sub

    ''' <summary>
    ''' Only the chrome and the items panel are recoloured here, so it must run before
    ''' BuildLegendRows for the rows to pick up the colours.
    ''' </summary>
    Private Sub ApplyTheme(darkMode As Boolean)
        If darkMode Then
            BackColor = Color.FromArgb(42, 42, 46)
            ForeColor = Color.FromArgb(235, 235, 235)
            _headerPanel.BackColor = Color.FromArgb(55, 55, 60)
            _itemsPanel.BackColor = Color.FromArgb(42, 42, 46)
            _itemsPanel.ForeColor = Color.FromArgb(235, 235, 235)
            _titleLabel.ForeColor = Color.White
            _closeButton.BackColor = Color.FromArgb(55, 55, 60)
            _closeButton.ForeColor = Color.White
            _resizeGrip.ForeColor = Color.FromArgb(190, 190, 195)
        Else
            BackColor = Color.White
            ForeColor = Color.FromArgb(30, 30, 30)
            _headerPanel.BackColor = Color.FromArgb(235, 238, 242)
            _itemsPanel.BackColor = Color.White
            _itemsPanel.ForeColor = Color.FromArgb(30, 30, 30)
            _titleLabel.ForeColor = Color.FromArgb(30, 30, 30)
            _closeButton.BackColor = Color.FromArgb(235, 238, 242)
            _closeButton.ForeColor = Color.FromArgb(30, 30, 30)
            _resizeGrip.ForeColor = Color.FromArgb(95, 95, 100)
        End If
    End Sub

    ''' <summary>
    ''' This maps the stored fractions back to pixels within the travel range. With a parent 800
    ''' wide and a panel 200 wide, a Position2DX of 0.5 gives x = 300. It needs a parent and the
    ''' final size, so call it after the panel is added and configured.
    ''' </summary>
    Public Sub ApplyStoredPosition()
        If Parent IsNot Nothing AndAlso _state IsNot Nothing Then
            Dim maxX As Integer = Math.Max(0, Parent.ClientSize.Width - Width)
            Dim maxY As Integer = Math.Max(0, Parent.ClientSize.Height - Height)
            Dim x As Integer = CInt(maxX * Clamp01(_state.Position2DX))
            Dim y As Integer = CInt(maxY * Clamp01(_state.Position2DY))
            Location = New Point(x, y)
            BringToFront()
        End If
    End Sub

    Private Sub Drag_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _state Is Nothing OrElse _state.IsLocked Then
            Exit Sub
        End If

        _dragging = True
        _dragStartMouse = Cursor.Position
        _dragStartLocation = Location
        Capture = True
    End Sub

    Private Sub Drag_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _dragging OrElse Parent Is Nothing Then Exit Sub

        Dim currentScreen As Point = Cursor.Position
        ' The new location is the start location plus the cursor's screen delta since the press.
        Dim x As Integer = _dragStartLocation.X + currentScreen.X - _dragStartMouse.X
        Dim y As Integer = _dragStartLocation.Y + currentScreen.Y - _dragStartMouse.Y
        Dim maxX As Integer = Math.Max(0, Parent.ClientSize.Width - Width)
        Dim maxY As Integer = Math.Max(0, Parent.ClientSize.Height - Height)

        ' Constrain the manual legend panel to the drawing/clientRectangle area.
        x = Math.Max(0, Math.Min(maxX, x))
        y = Math.Max(0, Math.Min(maxY, y))
        Location = New Point(x, y)
        Parent.Invalidate(True)
        Parent.Update()
        BringToFront()
    End Sub

    ''' <summary>
    ''' _dragging is cleared before capture is released, so Panel_MouseCaptureChanged does not save
    ''' a second time.
    ''' </summary>
    Private Sub Drag_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not _dragging Then Exit Sub
        _dragging = False
        SaveNormalizedPosition()
        Capture = False
    End Sub

    ''' <summary>
    ''' VB's / yields a Double, so a Left of 300 with a maxX of 600 stores 0.5. When the panel is at
    ''' least as wide as the parent there is no travel, and 0 is stored.
    ''' </summary>
    Private Sub SaveNormalizedPosition()
        If Parent IsNot Nothing AndAlso _state IsNot Nothing Then
            Dim maxX As Integer = Math.Max(0, Parent.ClientSize.Width - Width)
            Dim maxY As Integer = Math.Max(0, Parent.ClientSize.Height - Height)
            If maxX > 0 Then
                _state.Position2DX = Clamp01(Left / maxX)
            Else
                _state.Position2DX = 0
            End If

            If maxY > 0 Then
                _state.Position2DY = Clamp01(Top / maxY)
            Else
                _state.Position2DY = 0
            End If
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs)
        If _state IsNot Nothing Then
            RaiseEvent CloseRequested(Me, _state)
        End If
    End Sub

    ''' <summary>
    ''' Pins stored or computed fractions into 0..1 so positions always land inside the travel
    ''' range.
    ''' </summary>
    Private Shared Function Clamp01(value As Double) As Double
        Return Math.Max(0.0, Math.Min(1.0, value))
    End Function

End Class
