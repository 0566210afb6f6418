' A modal form for one hole lets the user record a depth interval against a zone, and edit or
' delete the intervals the hole already has. Reading and writing go through four delegates; any
' the caller omits default to SondeoZoneIntersectionService calls bound to a cloned data source
' and the hole id. Loading starts only when the form is shown, and editing stays locked until it
' succeeds. While any background call runs, _busy holds its cancellation source, and closing the
' form cancels it. A successful save or delete closes the form with OK and leaves its outcome in
' SavedIntersection (create) or SavedZoneState (update or delete).
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Localization
Imports RMFreeCore.Models

Public Class SondeoZoneIntersectionDialog
    Inherits LocalizedToolForm

    ''' <summary>
    ''' Cloned in the constructor, so later changes to the caller's context do not reach this
    ''' dialog's default delegates.
    ''' </summary>
    Private ReadOnly _source As SondeoDataSourceContext
    Private ReadOnly _holeId As Integer
    Private ReadOnly _holeName As String
    Private ReadOnly _initialFrom As String
    Private ReadOnly _initialTo As String
    Private ReadOnly _updater As Func(Of SondeoDefinedZone, Double, Double, Threading.CancellationToken, SondeoZoneDeletionResult)
    Private ReadOnly _deleter As Func(Of SondeoDefinedZone, Threading.CancellationToken, SondeoZoneDeletionResult)
    Private ReadOnly _confirmDelete As Func(Of SondeoDefinedZone, Boolean)
    Private ReadOnly _newIntersection As New Button()
    Private ReadOnly _deleteIntersection As New Button()
    ''' <summary>
    ''' Nothing means create mode; otherwise the grid row being edited, which switches save to the
    ''' updater and locks the zone choice.
    ''' </summary>
    Private _editing As SondeoDefinedZone
    ''' <summary>
    ''' The depth texts as shown when the row was picked; SaveIntersection compares against them to
    ''' tell whether the user changed a depth.
    ''' </summary>
    Private _editFromText As String
    Private _editToText As String
    ''' <summary>
    ''' Set by the updater or the deleter, while _result is set only by the writer, so after an OK
    ''' close only one of the two public results comes from this session.
    ''' </summary>
    Private _SavedZoneState As SondeoZoneDeletionResult
    Public ReadOnly Property SavedZoneState As SondeoZoneDeletionResult
        Get
            Return _SavedZoneState
        End Get
    End Property

    Private ReadOnly _loader As Func(Of Threading.CancellationToken, SondeoZoneCatalog)
    Private ReadOnly _writer As Func(Of Double, Double, Integer?, String, Threading.CancellationToken, SondeoZoneIntersectionResult)
    Private ReadOnly _from As New TextBox()
    Private ReadOnly _to As New TextBox()
    Private ReadOnly _name As New TextBox()
    Private ReadOnly _zones As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _newZone As New CheckBox() With {.AutoSize = True, .Dock = DockStyle.Fill}
    Private ReadOnly _save As New Button()
    Private ReadOnly _cancelButton As New Button()
    Private ReadOnly _status As New Label() With {.AutoSize = True, .Dock = DockStyle.Top, .MaximumSize = New Size(620, 0)}
    Private ReadOnly _hint As New Label() With {.AutoSize = True, .MaximumSize = New Size(620, 0)}
    Private ReadOnly _labels As New Dictionary(Of String, Label)()
    Private ReadOnly _existingInfo As New Label() With {.AutoSize = True, .MaximumSize = New Size(620, 0), .Margin = New Padding(0, 10, 0, 6)}
    Private ReadOnly _existing As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .RowHeadersVisible = False, .AutoGenerateColumns = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .MinimumSize = New Size(0, 120)}
    ''' <summary>
    ''' Non-Nothing exactly while a load, save or delete is running; it serves both as the busy flag
    ''' and as the source to cancel on close.
    ''' </summary>
    Private _busy As Threading.CancellationTokenSource
    ''' <summary>
    ''' Becomes True only after a successful load; if loading fails it stays False, and saving stays
    ''' disabled for the life of the form.
    ''' </summary>
    Private _ready As Boolean
    Private _result As SondeoZoneIntersectionResult

    Public ReadOnly Property SavedIntersection As SondeoZoneIntersectionResult
        Get
            Return _result
        End Get
    End Property

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("ZoneIntersection", key, args)
    End Function

    Public Sub New(source As SondeoDataSourceContext,
                   holeId As Integer,
                   holeName As String,
                   depthFrom As Double,
                   depthTo As Double,
                   Optional loader As Func(Of Threading.CancellationToken, SondeoZoneCatalog) = Nothing,
                   Optional writer As Func(Of Double, Double, Integer?, String, Threading.CancellationToken, SondeoZoneIntersectionResult) = Nothing,
                   Optional updater As Func(Of SondeoDefinedZone, Double, Double, Threading.CancellationToken, SondeoZoneDeletionResult) = Nothing,
                   Optional deleter As Func(Of SondeoDefinedZone, Threading.CancellationToken, SondeoZoneDeletionResult) = Nothing,
                   Optional confirmDelete As Func(Of SondeoDefinedZone, Boolean) = Nothing)
        ' The default lambdas below read _source and _holeId when they are called, so these fields
        ' must be set before any delegate runs.
        _source = source.Clone()
        _holeId = holeId
        _holeName = holeName
        _updater = If(updater, Function(selected As SondeoDefinedZone, first As Double, last As Double, token As Threading.CancellationToken) SondeoZoneIntersectionService.UpdateDepths(_source, _holeId, selected, first, last, token))
        _deleter = If(deleter, Function(selected As SondeoDefinedZone, token As Threading.CancellationToken) SondeoZoneIntersectionService.DeleteDefined(_source, _holeId, selected, token))
        _confirmDelete = confirmDelete
        _loader = If(loader, Function(token As Threading.CancellationToken) SondeoZoneIntersectionService.LoadForHole(_source, _holeId, token))
        _writer = If(writer, Function(f As Double, tto As Double, zone As Integer?, name As String, token As Threading.CancellationToken) SondeoZoneIntersectionService.Save(_source, _holeId, f, tto, zone, name, token))
        Font = New Font("Segoe UI", 10!)
        ClientSize = New Size(680, 720)
        MinimumSize = New Size(650, 750)
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        MaximizeBox = False
        MinimizeBox = False
        ' Rounded to two decimals in the current culture, for example 12.345 shows as "12.35"; a
        ' new intersection is saved from this rounded text, not from depthFrom.
        _from.Text = depthFrom.ToString("0.00", Globalization.CultureInfo.CurrentCulture)
        _to.Text = depthTo.ToString("0.00", Globalization.CultureInfo.CurrentCulture)
        ' Kept so NewIntersection can restore the depths the dialog was opened with.
        _initialFrom = _from.Text
        _initialTo = _to.Text

        ' Ten rows: title, hint, depths, zone, new-zone box, name, grid caption, grid, hole
        ' actions, dialog buttons.
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(22), .ColumnCount = 2, .RowCount = 10}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50!))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50!))
        Dim holeLabel As New Label() With {.Text = holeName, .Font = New Font(Font.FontFamily, 17!, FontStyle.Bold), .AutoSize = True, .Margin = New Padding(0, 0, 0, 12)}
        layout.Controls.Add(holeLabel, 0, 0)
        layout.SetColumnSpan(holeLabel, 2)
        _hint.Margin = New Padding(0, 0, 0, 16)
        layout.Controls.Add(_hint, 0, 1)
        layout.SetColumnSpan(_hint, 2)

        layout.Controls.Add(Field("From", _from), 0, 2)
        layout.Controls.Add(Field("To", _to), 1, 2)
        layout.Controls.Add(Field("Zone", _zones), 0, 3)
        ' Field wraps the combo in a panel, so the span goes on that panel, fetched back from its
        ' cell.
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 3), 2)
        _newZone.Margin = New Padding(0, 12, 0, 8)
        layout.Controls.Add(_newZone, 0, 4)
        layout.SetColumnSpan(_newZone, 2)
        layout.Controls.Add(Field("NewName", _name), 0, 5)
        layout.SetColumnSpan(layout.GetControlFromPosition(0, 5), 2)
        _existingInfo.Text = T("ExistingLoading")
        layout.Controls.Add(_existingInfo, 0, 6)
        layout.SetColumnSpan(_existingInfo, 2)
        ' Each column Name doubles as its localization key, and RefreshToolLanguage relies on
        ' this; the zone column gets weight 64 against 18 for each depth.
        For Each name As String In {"Zone", "From", "To"}
            Dim column As New DataGridViewTextBoxColumn() With {
                .Name = name,
                .HeaderText = T(name),
                .FillWeight = If(name = "Zone", 64, 18),
                .SortMode = DataGridViewColumnSortMode.NotSortable}
            If name <> "Zone" Then
                column.ValueType = GetType(Double)
                column.DefaultCellStyle.Format = "0.00"
                column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            _existing.Columns.Add(column)
        Next
        layout.Controls.Add(_existing, 0, 7)
        layout.SetColumnSpan(_existing, 2)
        Dim holeActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .Margin = New Padding(0, 8, 0, 0)}
        For Each button As Button In {_newIntersection, _deleteIntersection}
            button.AutoSize = True
            button.Padding = New Padding(10, 5, 10, 5)
            button.Margin = New Padding(0, 0, 8, 0)
            holeActions.Controls.Add(button)
        Next
        layout.Controls.Add(holeActions, 0, 8)
        layout.SetColumnSpan(holeActions, 2)
        ' Only row 7, the grid, takes a percent share (all of it), so the grid absorbs any
        ' resizing while the other rows size to their content.
        For index = 0 To 9
            layout.RowStyles.Add(New RowStyle(If(index = 7, SizeType.Percent, SizeType.AutoSize), If(index = 7, 100, 0)))
        Next
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 14, 0, 0)}
        For Each button As Button In {_save, _cancelButton}
            button.AutoSize = True
            button.Padding = New Padding(14, 6, 14, 6)
            button.Margin = New Padding(6, 0, 0, 0)
            buttons.Controls.Add(button)
        Next
        layout.Controls.Add(buttons, 0, 9)
        layout.SetColumnSpan(buttons, 2)
        Dim statusPanel As New Panel() With {.Dock = DockStyle.Bottom, .Height = 60, .Padding = New Padding(22, 5, 22, 8)}
        statusPanel.Controls.Add(_status)
        ' The fill layout is added before the bottom-docked status panel, so docking places the
        ' status panel first and the layout fills only the space above it.
        Controls.Add(layout)
        Controls.Add(statusPanel)
        ' With Id as the value member, SelectExistingIntersection can pick a zone by assigning a
        ' ZoneId to SelectedValue.
        _zones.DisplayMember = NameOf(SondeoZoneChoice.Caption)
        _zones.ValueMember = NameOf(SondeoZoneChoice.Id)
        _name.Enabled = False
        AcceptButton = _save
        CancelButton = _cancelButton
        AddHandler _cancelButton.Click, AddressOf Close
        ' Toggling the check box switches input between the name box and the zone list, and drops
        ' any stale message.
        AddHandler _newZone.CheckedChanged, Sub()
                                                UpdateEnabled()
                                                ClearValidation(Me, EventArgs.Empty)
                                            End Sub
        For Each box As TextBox In {_from, _to, _name}
            AddHandler box.TextChanged, AddressOf ClearValidation
        Next
        AddHandler _zones.SelectedIndexChanged, AddressOf ClearValidation
        AddHandler _existing.SelectionChanged, AddressOf SelectExistingIntersection
        AddHandler _newIntersection.Click, AddressOf NewIntersection
        AddHandler _deleteIntersection.Click, AddressOf DeleteExistingIntersection
        AddHandler _save.Click, AddressOf SaveIntersection
        ' Loading waits for Shown, so the form is already visible with its loading text while the
        ' catalog is fetched.
        AddHandler Shown, AddressOf LoadZones
        ' Cancels the running call; its handler then sees the disposed form and skips touching
        ' controls.
        AddHandler FormClosing, Sub() _busy?.Cancel()
        RefreshToolLanguage()
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Builds a bold label above the control and registers that label under key, so
    ''' RefreshToolLanguage can set its text from the same key.
    ''' </summary>
    Private Function Field(key As String, control As Control) As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 0, 12, 6)}
        Dim label As New Label() With {.AutoSize = True, .Margin = New Padding(0, 0, 0, 5), .Font = New Font(Font, FontStyle.Bold)}
        _labels(key) = label
        control.Dock = DockStyle.Top
        control.Margin = Padding.Empty
        panel.Controls.Add(label)
        panel.Controls.Add(control)
        Return panel
    End Function

    ''' <summary>
    ''' Hint and save texts depend on create versus edit mode, and the grid caption depends on
    ''' whether loading finished and found rows.
    ''' </summary>
    Protected Overrides Sub RefreshToolLanguage()
        Text = T("Title")
        _hint.Text = T(If(_editing Is Nothing, "Hint", "EditHint"))
        _newZone.Text = T("CreateZone")
        _save.Text = T(If(_editing Is Nothing, "Save", "SaveChanges"))
        _cancelButton.Text = T("Cancel")
        _newIntersection.Text = T("NewIntersection")
        _deleteIntersection.Text = T("DeleteMenu")
        For Each column As DataGridViewColumn In _existing.Columns
            column.HeaderText = T(column.Name)
        Next
        _existingInfo.Text = T(If(Not _ready, "ExistingLoading",
                                  If(_existing.Rows.Count = 0, "NoExisting", "Existing")))
        For Each entry In _labels
            entry.Value.Text = T(entry.Key)
        Next
    End Sub

    ''' <summary>
    ''' Everything is disabled while busy or before a successful load; new and delete need a
    ''' selected row; zone and name inputs stay locked in edit mode, since the updater only receives
    ''' new depths. The cancel button is never disabled.
    ''' </summary>
    Private Sub UpdateEnabled()
        Dim idle = _busy Is Nothing AndAlso _ready
        _save.Enabled = idle
        _from.Enabled = idle
        _to.Enabled = idle
        _existing.Enabled = idle
        _newIntersection.Enabled = idle AndAlso Not _editing Is Nothing
        _deleteIntersection.Enabled = idle AndAlso Not _editing Is Nothing
        _newZone.Enabled = idle AndAlso _editing Is Nothing
        _save.Text = T(If(_editing Is Nothing, "Save", "SaveChanges"))
        _name.Enabled = idle AndAlso _editing Is Nothing AndAlso _newZone.Checked
        _zones.Enabled = idle AndAlso _editing Is Nothing AndAlso Not _newZone.Checked
    End Sub

    ''' <summary>
    ''' Rows added during LoadZones raise selection changes while _busy is set, and they are ignored
    ''' here; clearing the selection returns early too, so edit mode ends only through
    ''' NewIntersection.
    ''' </summary>
    Private Sub SelectExistingIntersection(sender As Object, e As EventArgs)
        If Not _ready OrElse Not _busy Is Nothing OrElse _existing.SelectedRows.Count <> 1 Then
            Return
        End If
        _editing = TryCast(_existing.SelectedRows(0).Tag, SondeoDefinedZone)
        If _editing Is Nothing Then
            Return
        End If
        ' A missing depth shows as empty text, which SaveIntersection rejects as an invalid
        ' interval until the user types a value.
        _from.Text = If(_editing.From.HasValue, _editing.From.Value.ToString("0.00", Globalization.CultureInfo.CurrentCulture), "")
        _to.Text = If(_editing.To.HasValue, _editing.To.Value.ToString("0.00", Globalization.CultureInfo.CurrentCulture), "")
        _editFromText = _from.Text
        _editToText = _to.Text
        _newZone.Checked = False
        ' Only mirrors the row's zone in the list; the list is disabled in edit mode and the
        ' update does not use it.
        _zones.SelectedValue = _editing.ZoneId
        _hint.Text = T("EditHint")
        _status.Text = ""
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Returns to create mode with the dialog's opening depths, and preselects creating a zone when
    ''' the catalog has no zones.
    ''' </summary>
    Private Sub NewIntersection(sender As Object, e As EventArgs)
        If Not _busy Is Nothing Then
            Return
        End If
        _editing = Nothing
        _existing.ClearSelection()
        _from.Text = _initialFrom
        _to.Text = _initialTo
        _hint.Text = T("Hint")
        _status.Text = ""
        _newZone.Checked = _zones.Items.Count = 0
        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Clears only when idle, so progress texts such as Loading stay visible, and so do the text
    ''' changes the constructor makes before loading finishes.
    ''' </summary>
    Private Sub ClearValidation(sender As Object, e As EventArgs)
        If _ready AndAlso _busy Is Nothing Then
            _status.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Tries the current culture first, then swaps commas for dots and tries the invariant culture;
    ''' for example, under en-US "1,5" fails the first parse (Float does not allow group separators)
    ''' and then reads as 1.5. The value must also pass IsFinite.
    ''' </summary>
    Private Shared Function ParseDepth(text As String, ByRef value As Double) As Boolean
        Return (Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) OrElse
                Double.TryParse(text.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)) AndAlso
               IsFinite(value)
    End Function

    ''' <summary>
    ''' Exception messages are treated as localization keys: a message in this list shows its
    ''' localized text, and any other message shows the generic "Failed" text rather than the raw
    ''' message.
    ''' </summary>
    Private Sub ShowError(ex As Exception)
        Dim keys = New String() {"InvalidInterval", "ZoneRequired", "MissingTable", "MissingField", "MissingHole", "MissingZone", "AmbiguousZone", "DuplicateInterval", "NonTransactionalTable", "Changed", "AmbiguousIntersection"}
        _status.Text = T(If(keys.Contains(ex.Message), ex.Message, "Failed"))
    End Sub

    Private Async Sub LoadZones(sender As Object, e As EventArgs)
        Dim cancel As New Threading.CancellationTokenSource()
        _busy = cancel
        _status.Text = T("Loading")
        UpdateEnabled()
        Try
            Dim catalog = Await Task.Run(Function() _loader(cancel.Token),
                                         cancel.Token)
            ' The form may have been closed during the await; the Return still runs Finally, which
            ' checks IsDisposed again.
            If IsDisposed OrElse Disposing Then
                Return
            End If
            _zones.DataSource = catalog.Zones
            ' Selects the first zone, or nothing when the catalog is empty.
            _zones.SelectedIndex = If(catalog.Zones.Count > 0, 0, -1)
            _existing.Rows.Clear()
            For Each item In catalog.Intersections
                ' An intersection whose zone name is blank shows its id in brackets instead, for
                ' example "[7]".
                Dim zone = If(String.IsNullOrWhiteSpace(item.ZoneName), "[" & item.ZoneId.ToString(Globalization.CultureInfo.InvariantCulture) & "]", item.ZoneName)
                Dim row = _existing.Rows.Add(zone, If(item.From.HasValue, CObj(item.From.Value), Nothing), If(item.To.HasValue, CObj(item.To.Value), Nothing))
                ' The row keeps its catalog item in Tag, which SelectExistingIntersection reads
                ' back to enter edit mode.
                DirectCast(_existing.Rows(row), DataGridViewBand).Tag = item
            Next
            _existing.ClearSelection()
            _existingInfo.Text = T(If(_existing.Rows.Count = 0, "NoExisting", "Existing"))
            _name.MaxLength = catalog.MaxNameLength
            _ready = True
            _status.Text = ""
            ' With no zones to choose from, the only way to save is to create one, so the new-zone
            ' mode is forced on.
            If catalog.Zones.Count = 0 Then
                _newZone.Checked = True
            End If
        Catch _ex As OperationCanceledException
        Catch ex As Exception
            ' The colon keeps both statements under the single-line If.
            If Not IsDisposed Then _existingInfo.Text = "" : ShowError(ex)
        Finally
            ' _busy is cleared before UpdateEnabled so controls can re-enable; after a failure
            ' _ready is still False, so they stay disabled.
            _busy = Nothing
            cancel.Dispose()
            If Not IsDisposed Then UpdateEnabled()
        End Try
    End Sub

    Private Async Sub DeleteExistingIntersection(sender As Object, e As EventArgs)
        ' Copied from _editing before any await, so the row that was confirmed is the one deleted.
        Dim selected = _editing
        If Not _busy Is Nothing OrElse selected Is Nothing Then
            Return
        End If
        ' An injected confirmDelete replaces the message box; the box defaults to No and shows "—"
        ' for a missing depth.
        Dim confirmed = If(_confirmDelete Is Nothing,
                           MessageBox.Show(Me,
                                           T("ConfirmDelete",
                                             _holeName,
                                             If(String.IsNullOrWhiteSpace(selected.ZoneName), "[" & selected.ZoneId & "]", selected.ZoneName),
                                             If(selected.From.HasValue, selected.From.Value.ToString("0.00", Globalization.CultureInfo.CurrentCulture), "—"),
                                             If(selected.To.HasValue, selected.To.Value.ToString("0.00", Globalization.CultureInfo.CurrentCulture), "—")),
                                           T("DeleteMenu"),
                                           MessageBoxButtons.YesNo,
                                           MessageBoxIcon.Question,
                                           MessageBoxDefaultButton.Button2) = DialogResult.Yes,
                           _confirmDelete(selected))
        If Not confirmed Then
            Return
        End If
        Dim cancel As New Threading.CancellationTokenSource()
        _busy = cancel
        UpdateEnabled()
        _status.Text = T("Deleting")
        Try
            _SavedZoneState = Await Task.Run(Function() _deleter(selected, cancel.Token),
                                             cancel.Token)
            If IsDisposed OrElse Disposing Then
                Return
            End If
            ' Success closes the dialog with OK; the caller reads SavedZoneState.
            DialogResult = DialogResult.OK
            Close()
        Catch _ex As OperationCanceledException
        Catch ex As Exception
            If Not IsDisposed Then ShowError(ex)
        Finally
            _busy = Nothing
            cancel.Dispose()
            If Not IsDisposed Then UpdateEnabled()
        End Try
    End Sub

    Private Async Sub SaveIntersection(sender As Object, e As EventArgs)
        If Not _busy Is Nothing OrElse Not _ready Then
            Return
        End If
        Dim editFrom As Double
        Dim editTo As Double
        ' The interval must start at zero or deeper and end strictly below its start: 0 to 2.5
        ' passes, while 5 to 5 or -1 to 3 fails.
        If Not ParseDepth(_from.Text, editFrom) OrElse
           Not ParseDepth(_to.Text, editTo) OrElse
           editFrom < 0 OrElse editTo <= editFrom Then
            _status.Text = T("InvalidInterval")
            Return
        End If
        If Not _editing Is Nothing Then
            ' An untouched depth keeps the stored unrounded value: a stored 12.345 shows as
            ' "12.35", and if left as is, 12.345 is sent rather than 12.35.
            If _editing.From.HasValue AndAlso _from.Text = _editFromText Then editFrom = _editing.From.Value
            If _editing.To.HasValue AndAlso _to.Text = _editToText Then editTo = _editing.To.Value
        End If
        Dim selected = TryCast(_zones.SelectedItem, SondeoZoneChoice)
        ' A zone id is sent only when an existing zone is chosen; in new-zone mode the trimmed
        ' name is sent instead, and the writer gets Nothing for the id.
        Dim zone = If(Not _newZone.Checked AndAlso Not selected Is Nothing, CType(selected.Id, Integer?), Nothing)
        Dim name = If(_newZone.Checked, _name.Text.Trim(), "")
        ' Creating needs either a chosen zone or a nonblank name; edits skip this check because
        ' the updater does not take a zone.
        If _editing Is Nothing AndAlso zone Is Nothing AndAlso name.Length = 0 Then
            _status.Text = T("ZoneRequired")
            Return
        End If
        Dim cancel As New Threading.CancellationTokenSource()
        _busy = cancel
        UpdateEnabled()
        _status.Text = T("Saving")
        Try
            If _editing IsNot Nothing Then
                ' Captured in a local so the lambda running on the worker thread uses the zone
                ' being edited even if _editing later changes.
                Dim editedZone = _editing
                _SavedZoneState = Await Task.Run(Function() _updater(editedZone, editFrom, editTo, cancel.Token),
                                                 cancel.Token)
            Else
                _result = Await Task.Run(Function() _writer(editFrom, editTo, zone, name, cancel.Token),
                                         cancel.Token)
            End If
            If IsDisposed OrElse Disposing Then
                Return
            End If
            ' Both branches close with OK on success; the caller reads SavedZoneState after an
            ' edit and SavedIntersection after a create.
            DialogResult = DialogResult.OK
            Close()
        Catch _ex As OperationCanceledException
        Catch ex As Exception
            If Not IsDisposed Then ShowError(ex)
        Finally
            _busy = Nothing
            cancel.Dispose()
            If Not IsDisposed Then UpdateEnabled()
        End Try
    End Sub
End Class
