' The window builds a slice session from the blocks of the anchor's group. The axis list and the
' arrow buttons drive that session, and its Changed event runs ApplySlice, which writes the
' session filter to the group and notifies the project. Project edits reach SourceChanged, which
' checks the group again and refreshes the session, closing the window when the group is gone.
' Closing or disposing runs Restore once, which unhooks the handlers and writes back the slice
' saved at construction.
Imports System.Windows.Forms
Imports RMFreeCore.Localization
Imports GarmeRen

''' <summary>Section tool of a selected block: it steps the slice plane through the block's group and shows each step in the drawing, and restores the group's original slice when it is closed. Only the group's own DisplaySlice is changed, so the other groups stay as they are.</summary>
Public NotInheritable Class BlockSectionsWindow
    Inherits LocalizedToolForm

    ''' <summary>
    ''' Looks up keys in the BlockSections localization section, formatting the given values into
    ''' the text.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray values As Object()) As String
        Return LocalizationService.T("BlockSections", key, values)
    End Function

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _group As BlockGroup
    Private ReadOnly _previous As BlockDisplaySlice
    Private ReadOnly _groupIndex As Integer
    Private ReadOnly _session As BlockSliceSession
    Private ReadOnly _name As New Label() With {.AutoSize = True, .MaximumSize = New Drawing.Size(330, 32)}
    Private ReadOnly _axis As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly _position As New Label() With {.Dock = DockStyle.Fill, .AutoSize = True, .Padding = New Padding(4, 8, 4, 8)}
    Private ReadOnly _previousButton As New Button() With {.Text = "←", .AutoSize = True}
    Private ReadOnly _nextButton As New Button() With {.Text = "→", .AutoSize = True}
    Private _restored As Boolean

    Public Sub New(project As ProyectoGeom, anchor As BlockEntity, dark As Boolean)
        _project = project
        _groupIndex = anchor.GroupIndex
        _group = project.Bloques.Groups(_groupIndex)
        ' This is saved before the first ApplySlice so that Restore can put it back.
        _previous = _group.DisplaySlice
        _session = New BlockSliceSession(project.Bloques.GetBlocksOfGroup(_groupIndex), anchor)
        Text = T("Title")
        ShowInTaskbar = False : FormBorderStyle = FormBorderStyle.FixedToolWindow : StartPosition = FormStartPosition.CenterScreen : AutoScaleMode = AutoScaleMode.None : ClientSize = New Drawing.Size(360, 170)
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(10)}
        _name.Text = _group.Name : layout.Controls.Add(_name)
        ' This index is set before the handlers are hooked, so it does not call SelectAxis.
        _axis.Items.AddRange(New Object() {T("AxisX"), T("AxisY"), T("AxisZ")}) : _axis.SelectedIndex = 2
        _axis.AccessibleName = T("Axis") : layout.Controls.Add(_axis)
        layout.Controls.Add(_position)
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .WrapContents = False}
        Dim closeButton As New Button() With {.Text = T("Finish"), .AutoSize = True}
        ' Making it the CancelButton lets Escape close the window. RefreshToolLanguage later casts
        ' it back to a Button.
        CancelButton = closeButton
        _previousButton.AccessibleName = T("Previous") : _nextButton.AccessibleName = T("Next")
        buttons.Controls.AddRange(New Control() {_previousButton, _nextButton, closeButton}) : layout.Controls.Add(buttons)
        Controls.Add(layout)
        ' Item positions 0, 1 and 2 are cast directly to the axis enum values with those numbers,
        ' so the item order must stay X, Y, Z.
        AddHandler _axis.SelectedIndexChanged, Sub() _session.SelectAxis(CType(_axis.SelectedIndex, BlockSliceAxis))
        AddHandler _previousButton.Click, Sub() _session.Move(-1)
        AddHandler _nextButton.Click, Sub() _session.Move(1)
        AddHandler closeButton.Click, Sub() Close()
        ' The buttons and the axis list only drive the session. Display updates arrive through
        ' this event.
        AddHandler _session.Changed, AddressOf ApplySlice
        AddHandler project.ProyectoModificado, AddressOf SourceChanged
        ' FormClosed and Dispose can both restore, and the _restored flag lets only the first call
        ' act.
        AddHandler FormClosed, Sub() Restore()
        If dark Then
            BackColor = Drawing.Color.FromArgb(35, 39, 44) : ForeColor = Drawing.Color.White
            _axis.BackColor = Drawing.Color.FromArgb(48, 48, 48) : _axis.ForeColor = Drawing.Color.White
            For Each button As Button In buttons.Controls
                button.BackColor = Drawing.Color.FromArgb(55, 55, 55) : button.ForeColor = Drawing.Color.White : button.FlatStyle = FlatStyle.Flat
            Next
        End If
        ' Applying here makes the drawing show the anchor's slice as soon as the window opens.
        ApplySlice()
    End Sub

    Private Sub ApplySlice()
        _group.DisplaySlice = _session.Filter
        ' At row 0 the previous button is disabled. With a single row both buttons are disabled.
        _previousButton.Enabled = _session.RowIndex > 0 : _nextButton.Enabled = _session.RowIndex < _session.Count - 1
        _position.Text = T("Position", _session.RowIndex + 1, _session.Count, _session.Axis.ToString(), _session.Filter.Coordinate)
        ' The project is notified after the slice is set, so redraws see the new filter.
        _project.NotifyBlockSliceChanged()
    End Sub

    Protected Overrides Sub RefreshToolLanguage()
        Text = T("Title") : Dim axisLabels As String() = {T("AxisX"), T("AxisY"), T("AxisZ")}
        ' Texts are replaced in place, which keeps the item order that the axis cast relies on.
        For axisIndex As Integer = 0 To axisLabels.Length - 1 : _axis.Items(axisIndex) = axisLabels(axisIndex) : Next
        _axis.AccessibleName = T("Axis") : _previousButton.AccessibleName = T("Previous") : _nextButton.AccessibleName = T("Next") : CType(CancelButton, Button).Text = T("Finish")
        _position.Text = T("Position", _session.RowIndex + 1, _session.Count, _session.Axis.ToString(), _session.Filter.Coordinate)
    End Sub

    Private Sub SourceChanged()
        ' Calls already queued with BeginInvoke can still arrive after Restore, so they are
        ' ignored here.
        If IsDisposed OrElse Disposing OrElse _restored Then Return
        ' Calls are marshalled to the UI thread, and the checks run again there.
        If InvokeRequired Then BeginInvoke(New System.Action(AddressOf SourceChanged)) : Return
        ' The window closes if the project is disposed, the index is out of range, another group
        ' object now sits at the index, or the group is deleted. Closing triggers Restore on the
        ' original group object.
        If _project.IsDisposed OrElse _groupIndex >= _project.Bloques.Groups.Count OrElse Not ReferenceEquals(_project.Bloques.Groups(_groupIndex), _group) OrElse _group.Deleted Then Close() : Return
        _name.Text = _group.Name
        If Not _session.Refresh(_project.Bloques.GetBlocksOfGroup(_groupIndex)) Then Close() : Return
        ' The slice is reapplied only when the group's slice differs from the session filter.
        ' Object.Equals also handles Nothing.
        If Not Object.Equals(_group.DisplaySlice, _session.Filter) Then ApplySlice()
    End Sub

    Private Sub Restore()
        If _restored Then Return
        ' The handlers are removed before the write-back, so notifications from it no longer reach
        ' this window.
        _restored = True : RemoveHandler _project.ProyectoModificado, AddressOf SourceChanged : RemoveHandler _session.Changed, AddressOf ApplySlice
        _group.DisplaySlice = _previous : _project.NotifyBlockSliceChanged()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposing without a prior close still restores the slice.
        If disposing Then Restore()
        MyBase.Dispose(disposing)
    End Sub

End Class
