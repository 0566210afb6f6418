' Collects one planned drill hole from a modal dialog and writes it through SondeoPlanningService.
' The start point comes from the caller's draft and the end point is a private copy of it. Editing
' a start coordinate recomputes azimuth, inclination and length from the draft, while editing
' those three recomputes the end point. A shared _updating flag stops these two paths from
' triggering each other. Sectors load in the background once the form is shown, and saving runs
' off the UI thread. A successful save updates the project group and copies the coordinates back
' into the caller's draft.
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports GarmeRen
Imports QuavaRex.Display

Public NotInheritable Class SondeoPlanningWindow
    Inherits Form

    ''' <summary>
    ''' Looks up a localized string in the "SondeoPlanning" section, passing args through for
    ''' placeholders.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("SondeoPlanning", key, args)
    End Function

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _groupIndex As Integer
    Private ReadOnly _draft As SondeoPlanningDraft
    Private ReadOnly _source As SondeoDataSourceContext
    ''' <summary>
    ''' Working copy of the draft's end point; CalculateEndPoint rewrites it, and it reaches the
    ''' caller's draft only after a successful save.
    ''' </summary>
    Private ReadOnly _endCoordinates As Double?()
    Private ReadOnly _fields As New Dictionary(Of String, TextBox)
    Private ReadOnly _sector As New PlanningSectorBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _save As New Button With {.AutoSize = True}
    Private ReadOnly _status As New Label() With {.AutoSize = True, .MaximumSize = New Size(330, 0), .Visible = False}
    ''' <summary>
    ''' Set while code writes field text, so TextChanged handlers skip recalculating and the two
    ''' calculation paths don't loop.
    ''' </summary>
    Private _updating As Boolean
    ''' <summary>
    ''' True while a save is in flight; it blocks re-entry into SaveHole and blocks closing the
    ''' form.
    ''' </summary>
    Private _saving As Boolean

    Public Sub New(project As ProyectoGeom, groupIndex As Integer, draft As SondeoPlanningDraft, source As SondeoDataSourceContext, dark As Boolean)
        _project = project
        _groupIndex = groupIndex
        _draft = draft
        ' The source and the end coordinates are cloned, so edits stay local until SaveHole copies
        ' results back.
        _source = source.Clone()
        _endCoordinates = DirectCast(draft.End.Clone(), Double?())
        Text = T("Title")
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AutoScaleMode = AutoScaleMode.None
        Font = New Font("Segoe UI", 9.0F)
        ClientSize = New Size(370, 360)
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        MinimumSize = New Size(386, 0)

        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 2, .Padding = New Padding(16, 14, 16, 14)}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 164.0F))

        Dim row = 0
        ' Adds a label in column 0 and the control in column 1 of the next auto-sized row, then
        ' advances the captured row counter.
        Dim add = Sub(label As String, control As Control)
                      body.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                      body.Controls.Add(New Label() With {.Text = label, .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 4, 8, 4)}, 0, row)
                      control.Margin = New Padding(3, 3, 3, 5)
                      body.Controls.Add(control, 1, row)
                      row += 1
                  End Sub

        For Each key In New String() {"Name", "Sector", "StartE", "StartN", "StartZ", "Azimuth", "Inclination", "Length", "Priority"}
            If key = "Sector" Then
                _sector.AccessibleName = T(key)
                add(T(key), _sector)
            Else
                Dim textBox = New TextBox With {.Dock = DockStyle.Fill, .AccessibleName = T(key)}
                _fields.Add(key, textBox)
                add(T(key), textBox)
            End If
        Next

        _fields("Priority").Text = "1"
        ' The start fields are filled before any handlers are attached, so these assignments
        ' trigger no recalculation.
        For axis = 0 To 2
            Dim key = (New String() {"E", "N", "Z"})(axis)
            _fields($"Start{key}").Text = FormatCoordinate(draft.Start(axis))
        Next

        Dim warning = New Label() With {.Text = T("Hint"), .AutoSize = True, .MaximumSize = New Size(330, 0), .Margin = New Padding(0, 10, 0, 0)}
        body.Controls.Add(warning, 0, row)
        body.SetColumnSpan(warning, 2)
        row += 1
        body.Controls.Add(_status, 0, row)
        body.SetColumnSpan(_status, 2)
        row += 1

        Dim buttons = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .WrapContents = False, .FlowDirection = FlowDirection.RightToLeft, .Margin = New Padding(0, 14, 0, 0)}
        Dim cancel = New Button With {.Text = T("Cancel"), .DialogResult = DialogResult.Cancel, .AutoSize = True, .Padding = New Padding(8, 3, 8, 3)}
        _save.Padding = cancel.Padding
        _save.Text = T("Save")
        buttons.Controls.AddRange(New Control() {cancel, _save})
        body.Controls.Add(buttons, 0, row)
        body.SetColumnSpan(buttons, 2)
        Controls.Add(body)
        AcceptButton = _save
        CancelButton = cancel

        ' The status label shows only when it has text, so assigning "" hides it.
        AddHandler _status.TextChanged, Sub() _status.Visible = _status.Text.Length > 0
        For Each key In New String() {"StartE", "StartN", "StartZ"}
            AddHandler _fields(key).TextChanged, Sub() CalculateFromCoordinates()
        Next
        For Each key In New String() {"StartE", "StartN", "StartZ", "Azimuth", "Inclination", "Length"}
            AddHandler _fields(key).Leave, Sub() FormatNumberField(key)
        Next
        For Each key In New String() {"Azimuth", "Inclination", "Length"}
            AddHandler _fields(key).TextChanged, Sub() CalculateEndPoint()
        Next
        ' The initial pass fills azimuth, inclination and length from the draft's start and end
        ' points. Their own TextChanged handlers are already attached here but return early
        ' because of _updating.
        CalculateFromCoordinates()
        AddHandler _save.Click, AddressOf SaveHole

        ' Sectors load on Shown rather than in the constructor, so the dialog appears before the
        ' background query runs.
        AddHandler Me.Shown, Sub() LoadSectors()
        If dark Then
            ApplyDarkTheme(Me)
        End If
        RecMinFormStyle.Apply(Me, dark)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Blocks every close while a save is in flight, including Cancel and Escape. SaveHole
        ' clears _saving just before its own Close.
        If _saving Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Recolours this control and all its descendants recursively. Text boxes and combo boxes get a
    ''' lighter background than other controls, and the sector box switches to owner drawing.
    ''' </summary>
    Private Shared Sub ApplyDarkTheme(control As Control)
        control.BackColor = If(TypeOf control Is TextBox OrElse TypeOf control Is ComboBox, Color.FromArgb(45, 45, 48), Color.FromArgb(30, 30, 30))
        control.ForeColor = Color.FromArgb(240, 240, 240)
        Dim button = TryCast(control, Button)
        If button IsNot Nothing Then
            button.FlatStyle = FlatStyle.Flat
            button.BackColor = Color.FromArgb(51, 51, 55)
            button.FlatAppearance.BorderColor = Color.FromArgb(85, 85, 90)
        End If
        Dim combo = TryCast(control, ComboBox)
        If combo IsNot Nothing Then
            combo.FlatStyle = FlatStyle.Flat
        End If
        Dim planningSector = TryCast(control, PlanningSectorBox)
        If planningSector IsNot Nothing Then
            planningSector.DarkTheme = True
            planningSector.DrawMode = DrawMode.OwnerDrawFixed
        End If
        Dim text = TryCast(control, TextBox)
        If text IsNot Nothing Then
            text.BorderStyle = BorderStyle.FixedSingle
        End If
        For Each child As Control In control.Controls
            ApplyDarkTheme(child)
        Next
    End Sub

    Private Shared Function FormatCoordinate(value As Double?) As String
        ' Empty for a missing value, otherwise one decimal in the current culture, e.g. 12.34
        ' gives "12.3".
        Return If(value Is Nothing, "", value.Value.ToString("F1", Globalization.CultureInfo.CurrentCulture))
    End Function

    ''' <summary>
    ''' Rewrites a numeric field in canonical one-decimal form when focus leaves it. Text that can't
    ''' be parsed is left unchanged so the user can correct it.
    ''' </summary>
    Private Sub FormatNumberField(key As String)
        Dim value = Number(key)
        If value Is Nothing Then
            Return
        End If
        _updating = True
        _fields(key).Text = FormatCoordinate(value)
        _updating = False
    End Sub

    Private Function Number(key As String) As Double?
        Dim value As Double
        Dim text = _fields(key).Text.Trim()
        ' The current culture is tried first, then invariant rules. This way, text the current
        ' culture rejects, such as a period decimal in a comma culture, can still parse.
        If (Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) OrElse
            Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)) AndAlso
           IsFinite(value) Then
            ' Numbers are rounded to one decimal, away from zero, so "12.35" yields 12.4 and
            ' "-12.35" yields -12.4.
            Return Math.Round(value, 1, MidpointRounding.AwayFromZero)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a draft whose start point comes from the current field text and whose end point comes
    ''' from the working copy.
    ''' </summary>
    Private Function ReadDraft() As SondeoPlanningDraft
        Dim result = New SondeoPlanningDraft()
        For axis = 0 To 2
            Dim key = (New String() {"E", "N", "Z"})(axis)
            result.Start(axis) = Number($"Start{key}")
            result.End(axis) = _endCoordinates(axis)
        Next
        Return result
    End Function

    Private Sub CalculateFromCoordinates()
        If _updating Then
            Return
        End If
        Dim draft = ReadDraft()
        Dim azimuth As Double
        Dim inclination As Double
        Dim length As Double
        ' The Azimuth, Inclination and Length writes fire CalculateEndPoint, which returns because
        ' _updating is set. Without this guard, the end point would be rebuilt from rounded
        ' values.
        If draft.TryCalculate(azimuth, inclination, length) Then
            _updating = True
            _fields("Azimuth").Text = FormatCoordinate(azimuth)
            _fields("Inclination").Text = FormatCoordinate(inclination)
            _fields("Length").Text = FormatCoordinate(length)
            _updating = False
        ElseIf draft.Start.All(Function(value) value IsNot Nothing) AndAlso draft.End.All(Function(value) value IsNot Nothing) Then
            _updating = True
            _fields("Length").Text = FormatCoordinate(0)
            _updating = False
        End If
    End Sub

    Private Sub CalculateEndPoint()
        If _updating Then
            Return
        End If

        Dim draft = ReadDraft()
        Dim azimuth = Number("Azimuth")
        Dim inclination = Number("Inclination")
        Dim length = Number("Length")
        ' It does nothing unless the start point is complete and the values are in range: azimuth
        ' 0–360, inclination -90–90, and a positive length.
        If draft.Start.Any(Function(value) value Is Nothing) OrElse
           azimuth Is Nothing OrElse
           inclination Is Nothing OrElse
           length Is Nothing OrElse
           azimuth < 0 OrElse
           azimuth > 360 OrElse
           inclination < -90 OrElse
           inclination > 90 OrElse
           length <= 0 Then
            Return
        End If

        Dim azimuthRadians = azimuth.Value * Math.PI / 180
        Dim inclinationRadians = inclination.Value * Math.PI / 180
        ' Azimuth is measured from north toward east, and inclination is positive upward. For
        ' example, with a start of (100, 200, 50), azimuth 90, inclination -45 and length 10: E =
        ' 100 + 10·0.7071·1 = 107.1, N = 200 + 0 = 200.0, and Z = 50 − 7.071 = 42.9.
        Dim values = New Double() {
            draft.Start(0).Value + length.Value * Math.Cos(inclinationRadians) * Math.Sin(azimuthRadians),
            draft.Start(1).Value + length.Value * Math.Cos(inclinationRadians) * Math.Cos(azimuthRadians),
            draft.Start(2).Value + length.Value * Math.Sin(inclinationRadians)}
        For axis = 0 To 2
            _endCoordinates(axis) = Math.Round(values(axis), 1, MidpointRounding.AwayFromZero)
        Next
    End Sub

    Private NotInheritable Class PlanningSectorBox
        Inherits ComboBox

        Public Property DarkTheme As Boolean

        Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
            Using brush = New SolidBrush(BackColor)
                e.Graphics.FillRectangle(brush, e.Bounds)
            End Using
            ' An index of -1 is the closed box's edit area, so the control's own Text is drawn
            ' there instead of an item.
            Dim text = If(e.Index >= 0 AndAlso e.Index < Items.Count, GetItemText(If(e.Index >= 0, Items(e.Index), Nothing)), Me.Text)
            TextRenderer.DrawText(e.Graphics, text, e.Font, e.Bounds, ForeColor, TextFormatFlags.VerticalCenter)
            If (e.State And DrawItemState.Focus) <> 0 Then
                e.DrawFocusRectangle()
            End If
        End Sub

        Protected Overrides Sub WndProc(ByRef message As Message)
            MyBase.WndProc(message)
            ' After default painting, only the three listed messages are handled, and only in dark
            ' mode.
            If Not DarkTheme OrElse message.Msg <> &HF AndAlso message.Msg <> &H317 AndAlso message.Msg <> &H318 Then
                Return
            End If
            ' For the first message, or when WParam is zero, it draws on the window. Otherwise
            ' WParam is used as the device context to draw on.
            Using canvas = If(message.Msg = &HF OrElse message.WParam = IntPtr.Zero, Graphics.FromHwnd(Handle), Graphics.FromHdc(message.WParam))
                ' Covers the 19-pixel drop button strip at the right edge, then draws a one-pixel
                ' border and an 8×4 downward triangle centred in the strip.
                Dim buttonBounds = New Rectangle(ClientSize.Width - 20, 1, 19, ClientSize.Height - 2)
                Using brush = New SolidBrush(BackColor), pen = New Pen(Color.FromArgb(90, 90, 95)), arrow = New SolidBrush(ForeColor)
                    canvas.FillRectangle(brush, buttonBounds)
                    canvas.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
                    Dim cx = buttonBounds.Left + buttonBounds.Width \ 2
                    Dim cy = buttonBounds.Top + buttonBounds.Height \ 2
                    canvas.FillPolygon(arrow, {New Point(cx - 4, cy - 2), New Point(cx + 4, cy - 2), New Point(cx, cy + 2)})
                End Using
            End Using
        End Sub
    End Class

    Private Async Sub SaveHole(sender As Object, e As EventArgs)
        If _saving Then
            Return
        End If
        Dim draft = ReadDraft()
        Dim name = _fields("Name").Text.Trim()
        Dim sector = TryCast(_sector.SelectedItem, SondeoPlanningSector)
        Dim priority As Integer
        ' Every required input is checked before any range test. An empty sector list leaves
        ' sector as Nothing, which lands here too.
        If name.Length = 0 OrElse
           draft.Start.Any(Function(value) value Is Nothing) OrElse
           Number("Azimuth") Is Nothing OrElse
           Number("Inclination") Is Nothing OrElse
           Number("Length") Is Nothing OrElse
           Not Integer.TryParse(_fields("Priority").Text, priority) OrElse
           sector Is Nothing Then _status.Text = T("Required") : Return
        Dim azimuth = Number("Azimuth").Value
        Dim inclination = Number("Inclination").Value
        Dim length = Number("Length").Value
        If azimuth < 0 OrElse azimuth > 360 OrElse inclination < -90 OrElse inclination > 90 OrElse length <= 0 Then _status.Text = T("Invalid") : Return
        ' A vertical hole has no meaningful direction, so its azimuth is stored as 0.
        If Math.Abs(inclination) = 90 Then azimuth = 0
        Dim planned = New PlannedSondeo(name, sector.Id, draft.Start(0).Value, draft.Start(1).Value, draft.Start(2).Value, azimuth, inclination, length, priority)
        _saving = True
        _save.Enabled = False
        UseWaitCursor = True
        Try
            Dim overwrite As Integer?
            Dim id As Integer
            ' The first attempt passes no overwrite id. On a name clash, the user is asked with No
            ' as the default. Yes retries with the existing id, and No returns, letting Finally
            ' restore the button and cursor.
            Do
                Try
                    id = Await Task.Run(Function() SondeoPlanningService.Save(_source, planned, overwrite))
                    Exit Do
                Catch ex As SondeoNameExistsException
                    UseWaitCursor = False
                    If MessageBox.Show(Me, T("Overwrite", name), T("Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                        Return
                    End If
                    overwrite = ex.Id
                    UseWaitCursor = True
                End Try
            Loop
            ' A local copy of the saved hole is built as a straight trace. It has two deviation
            ' stations, at 0 and at full length, with the same angles. Mod 360 turns an azimuth of
            ' 360 into 0.
            Dim sondeo = New Sondeo() With {.Id = id.ToString(Globalization.CultureInfo.InvariantCulture), .Nombre = name, .IsPlanned = True, .X0 = planned.East, .Y0 = planned.North, .Z0 = planned.Elevation, .LongitudTotal = length}
            sondeo.Desviaciones.Add(New SondeoDesviacion() With {.Distancia = 0, .Azimut = azimuth Mod 360, .Inclinacion = inclination})
            sondeo.Desviaciones.Add(New SondeoDesviacion() With {.Distancia = length, .Azimut = azimuth Mod 360, .Inclinacion = inclination})
            sondeo.Puntos3D = SondeoTrajectory.Calculate(sondeo.X0, sondeo.Y0, sondeo.Z0, sondeo.Desviaciones, False)
            _project.ApplyPlannedSondeo(_groupIndex, sondeo)
            ' The caller's draft is updated only here, so a cancelled or failed save leaves it
            ' untouched.
            For axis = 0 To 2
                _draft.Start(axis) = draft.Start(axis)
                _draft.End(axis) = _endCoordinates(axis)
            Next
            ' Cleared before Close so that OnFormClosing doesn't cancel the close.
            _saving = False
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' Any other failure, including from the service, is shown in the status label and the
            ' dialog stays open.
            _status.Text = ex.Message
        Finally
            _saving = False
            UseWaitCursor = False
            _save.Enabled = True
        End Try
    End Sub

    Private Async Sub LoadSectors()
        ' Save stays disabled until sectors arrive, so a save can't run without a sector list.
        _save.Enabled = False
        _status.Text = T("Loading")
        Try
            Dim sectors = Await Task.Run(Function() SondeoPlanningService.Sectors(_source))
            ' The form may have been closed while the query ran, so controls are left alone once
            ' it is disposed.
            If IsDisposed Then Return
            _sector.DisplayMember = "Name"
            _sector.ValueMember = "Id"
            _sector.DataSource = sectors.ToList()
            ' The first sector is selected by default. With no sectors, nothing is selected and
            ' SaveHole reports the missing input.
            If sectors.Count > 0 Then
                _sector.SelectedIndex = 0
            End If
            _status.Text = ""
            _save.Enabled = True
        Catch ex As Exception
            If IsDisposed Then Return
            ' On failure Save remains disabled, so the dialog can only be cancelled.
            _status.Text = ex.Message
        End Try
    End Sub
End Class
