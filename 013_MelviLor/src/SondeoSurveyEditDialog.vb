' Edits one drill hole's collar position and survey stations as a dialog. When the form is first
' shown it runs the injected loader off the UI thread, puts the three coordinates in text boxes
' and the stations in a DataTable bound to the grid. Adding and removing stations only changes
' that table. Save parses the boxes, turns the rows into stations, checks them with
' SondeoSurveyEditService.ValidateChange, then runs the injected writer off the UI thread and
' exposes its result as SavedSurvey. The shared _busy flag blocks editing, removal, saving and
' closing while a load or save is running.
Imports System.ComponentModel
Imports System.Globalization
Imports RMFreeCore.Localization
Imports RMFreeCore.Data.Factory

Public Class SondeoSurveyEditDialog : Inherits LocalizedToolForm

    ''' <summary>
    ''' Exception messages are also passed through this lookup, so the ArgumentException messages
    ''' thrown in this class are localization keys such as "InvalidSurvey".
    ''' </summary>
    Public Shared Function T(key As String) As String
        Return LocalizationService.T("SondeoSurveyEdit", key)
    End Function

    ''' <summary>
    ''' The current culture is tried first, then commas are replaced by dots for an invariant parse,
    ''' and each attempt must also pass IsFinite. With en-US, "12,5" fails the first parse because
    ''' NumberStyles.Float has no thousands separator, then parses as 12.5. A failed attempt still
    ''' overwrites value.
    ''' </summary>
    Private Shared Function TryReadNumber(text As String, ByRef value As Double) As Boolean

        Return (Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso IsFinite(value)) _
            OrElse (Double.TryParse(text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) _
                    AndAlso IsFinite(value))

    End Function

    Private ReadOnly _loader As Func(Of SondeoSurveyEditSnapshot)
    ''' <summary>
    ''' Receives the loaded snapshot, the new collar position and the full station list, and returns
    ''' the snapshot that SavedSurvey will hold.
    ''' </summary>
    Private ReadOnly _writer As Func(Of SondeoSurveyEditSnapshot,
                                         SondeoCollarPosition, List(Of SondeoSurveyStation),
                                         SondeoSurveyEditSnapshot)
    Private ReadOnly _heading As Label = New Label() With {
        .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 17, FontStyle.Bold), .AutoSize = True
    }
    Private ReadOnly _hint As Label = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False}
    Private ReadOnly _east As TextBox = New TextBox(), _north As TextBox = New TextBox(), _elevation As TextBox = New TextBox()

    Private ReadOnly _grid As DataGridView = New DataGridView() With {
        .Dock = DockStyle.Fill, .AutoGenerateColumns = False,
        .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        .SelectionMode = DataGridViewSelectionMode.CellSelect,
        .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None
    }

    ''' <summary>
    ''' Cancel and remove do not cause validation, so they stay clickable while CellValidating is
    ''' holding focus on a bad cell.
    ''' </summary>
    Private ReadOnly _save As Button = New Button() With {.AutoSize = True, .MinimumSize = New Size(110, 32)},
                     _cancel As Button = New Button() With {.CausesValidation = False, .AutoSize = True,
                                                            .MinimumSize = New Size(110, 32)},
                     _add As Button = New Button() With {.AutoSize = True, .MinimumSize = New Size(140, 32)},
                     _remove As Button = New Button() With {
                         .CausesValidation = False, .AutoSize = True,
                         .MinimumSize = New Size(150, 32), .Enabled = False}
    Private ReadOnly _status As Label = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False}
    ''' <summary>
    ''' Keyed by localization key so RefreshToolLanguage can re-text each coordinate caption.
    ''' </summary>
    Private ReadOnly _labels As Dictionary(Of String, Label) = New Dictionary(Of String, Label)()

    ''' <summary>
    ''' _busy starts True, so validation, removal and Save do nothing until LoadSurvey finishes.
    ''' _snapshot stays Nothing if loading fails.
    ''' </summary>
    Private _snapshot As SondeoSurveyEditSnapshot, _table As DataTable, _busy As Boolean = True
    ''' <summary>
    ''' The loaded coordinates formatted as "0.00". SaveSurvey compares the boxes against these
    ''' strings to detect untouched values.
    ''' </summary>
    Private _initial() As String
    ''' <summary>
    ''' When set, this replaces the confirmation message box in RemoveStation and returns whether to
    ''' delete.
    ''' </summary>
    Private _confirmStationDeletion As Func(Of SondeoSurveyStation, Boolean)

    Public Sub New(holeName As String, loader As Func(Of SondeoSurveyEditSnapshot),
                   writer As Func(Of SondeoSurveyEditSnapshot, SondeoCollarPosition, List(Of SondeoSurveyStation),
                                     SondeoSurveyEditSnapshot))

        ' Inyección de dependencias: el diálogo está desacoplado de la base de datos
        _loader = loader
        _writer = writer
        Text = T("Title") & " · " & holeName
        _heading.Text = holeName
        Font = New Font("Segoe UI", 10)
        ClientSize = New Size(800, 600)
        MinimumSize = New Size(650, 480)
        Padding = New Padding(22)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ' Seven rows hold the heading, hint, coordinates, add/remove buttons, grid, status line
        ' and save/cancel buttons. The grid row is the only percent row, so it absorbs all spare
        ' height.
        Dim l As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 7
        }
        l.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        For Each r As Integer In {42, 66, 94, 42, 0, 50, 42}
            l.RowStyles.Add(New RowStyle(If(r = 0, SizeType.Percent, SizeType.Absolute), If(r = 0, 100F, r)))
        Next
        l.Controls.Add(_heading, 0, 0)
        l.Controls.Add(_hint, 0, 1)
        Dim pos As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 2, .Padding = New Padding(0, 12, 0, 12)
        }
        Dim boxes As TextBox() = New TextBox() {_east, _north, _elevation}
        Dim keys As String() = New String() {"East", "North", "Elevation"}
        For k As Integer = 0 To 2
            pos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.333F))
            Dim lbl As Label = New Label() With {
                .AutoSize = True, .Dock = DockStyle.Fill, .Font = New Font(Font, FontStyle.Bold)
            }
            _labels.Add(keys(k), lbl)
            pos.Controls.Add(lbl, k, 0)
            boxes(k).Dock = DockStyle.Fill
            boxes(k).Margin = New Padding(3, 4, 12, 3)
            pos.Controls.Add(boxes(k), k, 1)
        Next
        l.Controls.Add(pos, 0, 2)
        Dim act As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        act.Controls.Add(_add)
        act.Controls.Add(_remove)
        l.Controls.Add(act, 0, 3)
        ' DataPropertyName binds each column to the DataTable column of the same name that
        ' LoadSurvey creates. The same names are used as header localization keys.
        For Each f As String In {"Distance", "Direction", "Inclination"}
            _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
                .DataPropertyName = f, .HeaderText = T(f), .SortMode = DataGridViewColumnSortMode.Automatic,
                .DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "0.00",
                                                                    .Alignment = DataGridViewContentAlignment.MiddleRight}
            })
        Next
        _grid.RowTemplate.Height = 30
        l.Controls.Add(_grid, 0, 4)
        l.Controls.Add(_status, 0, 5)
        Dim acts As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        acts.Controls.Add(_cancel)
        acts.Controls.Add(_save)
        l.Controls.Add(acts, 0, 6)
        Controls.Add(l)
        AddHandler Me.Shown, AddressOf LoadSurvey
        AddHandler _save.Click, AddressOf SaveSurvey
        AddHandler _cancel.Click, Sub() Close()
        AddHandler _add.Click, AddressOf AddStation
        AddHandler _grid.CurrentCellChanged, Sub() UpdateRemoveEnabled()
        AddHandler _remove.Click, AddressOf RemoveStation
        ' Cancelling keeps the cell in edit mode until it holds a parsable number. This is skipped
        ' while _busy is set.
        AddHandler _grid.CellValidating,
        Sub(sender, e)
            Dim parsed As Double
            If (Not _busy AndAlso e.RowIndex >= 0 AndAlso
                    Not TryReadNumber(Convert.ToString(e.FormattedValue), parsed)) Then e.Cancel = True : _status.Text = T("InvalidSurvey")
        End Sub
        ' Lets the grid accept either decimal separator. When TryReadNumber fails, the default
        ' parsing runs and may raise DataError.
        AddHandler _grid.CellParsing,
        Sub(sender, e)
            Dim dbl As Double
            If TryReadNumber(Convert.ToString(e.Value), dbl) Then e.Value = dbl : e.ParsingApplied = True
        End Sub
        ' Suppresses the grid's exception dialog for values it cannot store and reports the
        ' problem in the status line.
        AddHandler _grid.DataError,
        Sub(sender, e)
            e.ThrowException = False : e.Cancel = True : _status.Text = T("InvalidSurvey")
        End Sub
        ' Only a save can have _busy set with a snapshot present, so closing is refused while the
        ' writer runs. Closing during the initial load is allowed.
        AddHandler FormClosing,
            Sub(sender, e) e.Cancel = (_busy AndAlso _snapshot IsNot Nothing)
        RefreshToolLanguage()
        ' Inputs stay disabled until LoadSurvey has filled them.
        SetEnabled(False)
    End Sub

    ''' <summary>
    ''' Rewrites every visible text from the current language. Grid headers are looked up by their
    ''' DataPropertyName.
    ''' </summary>
    Protected Overrides Sub RefreshToolLanguage()

        _hint.Text = T("Hint")
        _save.Text = T("Save")
        _cancel.Text = T("Cancel")
        _add.Text = T("Add")
        _remove.Text = T("RemoveNew")
        For Each lbl As KeyValuePair(Of String, Label) In _labels
            lbl.Value.Text = T(lbl.Key)
        Next
        For Each c As DataGridViewColumn In _grid.Columns
            c.HeaderText = T(c.DataPropertyName)
        Next
        UpdateRemoveEnabled()

    End Sub


    ''' <summary>
    ''' Rows that came from the snapshot have an OriginalIndex and are labelled "Delete". Rows added
    ''' in this session have a null OriginalIndex and are labelled "RemoveNew".
    ''' </summary>
    Private Sub UpdateRemoveEnabled()

        Dim row As DataRow = TryCast(_grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
        _remove.Enabled = (Not _busy AndAlso row IsNot Nothing)
        _remove.Text = T(If(row IsNot Nothing AndAlso Not row.IsNull("OriginalIndex"), "Delete", "RemoveNew"))

    End Sub

    ''' <summary>
    ''' Builds stations in table row order, skipping the row identical by reference to exclude. Any
    ''' null value throws the "InvalidSurvey" key, which callers catch and show. New rows keep a
    ''' Nothing OriginalIndex.
    ''' </summary>
    Private Function ReadStations(Optional exclude As DataRow = Nothing) As List(Of SondeoSurveyStation)
        Dim l As List(Of SondeoSurveyStation) = New List(Of SondeoSurveyStation)()
        For Each r As DataRow In _table.Rows

            If Not Object.ReferenceEquals(r, exclude) Then
                If New String() {"Distance", "Direction", "Inclination"}.Any(Function(n) r.IsNull(n)) Then Throw New ArgumentException("InvalidSurvey")
                l.Add(New SondeoSurveyStation(If(r.IsNull("OriginalIndex"), CType(Nothing, Integer?), Convert.ToInt32(r("OriginalIndex"))), Convert.ToDouble(r("Distance")),
                                              Convert.ToDouble(r("Direction")), Convert.ToDouble(r("Inclination"))))
            End If
        Next
        Return l

    End Function

    ' Eliminación local reversible. No se escribe hasta Save.
    Private Sub RemoveStation(sender As Object, e As EventArgs)

        If _busy Then Return
        Dim row As DataRow = TryCast(_grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
        If row Is Nothing Then Return
        ' Drops any pending cell edit first, so a half-typed value does not block the removal.
        _grid.CancelEdit()
        ' For a loaded station, the remaining set is validated before the prompt. If that throws,
        ' the message is shown and the row stays. New rows are removed without asking.
        If Not row.IsNull("OriginalIndex") Then
            Try

                SondeoSurveyEditService.ValidateChange(_snapshot, _snapshot.Position, ReadStations(row))
                Dim previous As SondeoSurveyStation = _snapshot.Stations(Convert.ToInt32(row("OriginalIndex")))
                ' The message box defaults to No (Button2) and shows the hole name and the
                ' station's distance.
                Dim remove As Boolean = If(_confirmStationDeletion IsNot Nothing,
                        _confirmStationDeletion(previous),
                        MessageBox.Show(Me, String.Format(T("ConfirmDelete"), _heading.Text,
                                                          previous.Distance.ToString("0.00")), T("Delete"),
                                         MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                         MessageBoxDefaultButton.Button2) = DialogResult.Yes)
                If Not remove Then Return
            Catch ex As Exception
                _status.Text = T("Failed") & " " & T(ex.Message) : Return
            End Try
        End If
        _table.Rows.Remove(row)
        _status.Text = T("PendingChanges")
        UpdateRemoveEnabled()

    End Sub

    ''' <summary>
    ''' Cancel is not touched here. The remove button follows UpdateRemoveEnabled, which also
    ''' requires _busy to be False.
    ''' </summary>
    Private Sub SetEnabled(isEnabled As Boolean)

        _grid.Enabled = isEnabled
        _east.Enabled = isEnabled
        _north.Enabled = isEnabled
        _elevation.Enabled = isEnabled
        _save.Enabled = isEnabled
        _add.Enabled = isEnabled
        UpdateRemoveEnabled()

    End Sub

    ' Añade una estación nueva en la cola: distancia siguiente al final existente, ángulos iguales
    Private Sub AddStation(sender As Object, e As EventArgs)
        ' EndEdit fails while a cell is invalid, and adding is then refused.
        If Not _grid.EndEdit() Then Return
        ' Picks the row with the largest distance, not the last row. For distances 0, 30 and 12.5,
        ' the new row gets 31 and copies the angles of the 30 row. With an empty table the new row
        ' gets 0, 0 and -90.
        Dim last As DataRow = _table.Rows.Cast(Of DataRow)().
            Where(Function(r) Not r.IsNull("Distance")).
            OrderBy(Function(r) Convert.ToDouble(r("Distance"))).ToArray().LastOrDefault()
        Dim row As DataRow = _table.Rows.Add(DBNull.Value, If(last Is Nothing, 0.0,
                                                              Convert.ToDouble(last("Distance")) + 1.0),
                                             If(last Is Nothing OrElse last.IsNull("Direction"), 0, last("Direction")),
                                             If(last Is Nothing OrElse last.IsNull("Inclination"), -90, last("Inclination")))
        ' The grid may be sorted, so the new row is found by reference rather than by index.
        ' Editing then starts in its Distance cell.
        For Each dgr As DataGridViewRow In _grid.Rows

            If Object.ReferenceEquals(TryCast(dgr.DataBoundItem, DataRowView)?.Row, row) Then

                _grid.CurrentCell = dgr.Cells(0)
                Exit For
            End If
        Next
        _grid.BeginEdit(True)
    End Sub

    Private Async Sub LoadSurvey(sender As Object, e As EventArgs)
        _status.Text = T("Loading")
        Dim snap As SondeoSurveyEditSnapshot
        Dim pos As SondeoCollarPosition
        Try
            ' Await returns to the UI thread. IsDisposed covers a dialog closed while loading.
            snap = Await Task.Run(_loader)
            If IsDisposed Then Exit Sub
            _snapshot = snap
            pos = snap.Position
            _initial = New String() {pos.East.ToString("0.00"), pos.North.ToString("0.00"), pos.Elevation.ToString("0.00")}
            _east.Text = _initial(0)
            _north.Text = _initial(1)
            _elevation.Text = _initial(2)
            ' The table uses the current culture so its values match what the grid shows and
            ' parses.
            _table = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
            _table.Columns.Add("OriginalIndex", GetType(Integer))
            For Each c As String In {"Distance", "Direction", "Inclination"}
                _table.Columns.Add(c, GetType(Double))
            Next
            For Each sta As SondeoSurveyStation In snap.Stations

                _table.Rows.Add(sta.OriginalIndex, sta.Distance, sta.Direction,
                                sta.Inclination)
            Next
            _grid.DataSource = _table
            _busy = False
            SetEnabled(True)
            _status.Text = ""
        Catch ex As Exception
            ' On failure the inputs stay disabled and _snapshot stays Nothing, so Save does
            ' nothing and the dialog can only be closed.
            If Not IsDisposed Then

                _busy = False
                _status.Text = T("Failed") & " " & T(ex.Message)
            End If
        End Try
    End Sub

    Private Async Sub SaveSurvey(sender As Object, e As EventArgs)
        If _busy OrElse _snapshot Is Nothing Then Return
        Try
            ' ValidateChildren runs CellValidating, EndEdit commits the cell, and EndCurrentEdit
            ' pushes the row edit into the DataTable before it is read.
            If Not ValidateChildren() OrElse Not _grid.EndEdit() Then Throw New ArgumentException("InvalidSurvey")
            BindingContext(_table).EndCurrentEdit()

            Dim ins() As TextBox = {_east, _north, _elevation}, bases() As Double = {_snapshot.Position.East, _snapshot.Position.North, _snapshot.Position.Elevation}, values(2) As Double
            For i As Integer = 0 To 2
                ' An untouched box keeps the exact loaded value instead of its two-decimal text.
                ' If East is 1234.5678, it shows "1234.57" and 1234.5678 is saved unless the user
                ' edits the box.
                If ins(i).Text = _initial(i) Then
                    values(i) = bases(i)
                ElseIf Not TryReadNumber(ins(i).Text, values(i)) Then
                    Throw New ArgumentException("InvalidCoordinates")
                End If
            Next
            Dim pos As SondeoCollarPosition = New SondeoCollarPosition(values(0), values(1), values(2)),
                stations As List(Of SondeoSurveyStation) = ReadStations()
            ' Validation runs before _busy is set, so a rejected change leaves the dialog
            ' editable.
            SondeoSurveyEditService.ValidateChange(_snapshot, pos, stations)
            _busy = True
            SetEnabled(False)
            ' Cancel is disabled too, and FormClosing refuses to close until the writer returns.
            _cancel.Enabled = False
            _status.Text = T("Saving")
            Dim snapshot As SondeoSurveyEditSnapshot = Await Task.Run(Function() _writer(_snapshot, pos, stations))
            If IsDisposed Then Exit Sub
            ' SavedSurvey is set before DialogResult, and _busy is cleared so FormClosing lets
            ' Close through.
            Me.SavedSurvey = snapshot
            _busy = False
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            If Not IsDisposed Then

                _busy = False
                ' Restores editing, and Cancel, after a validation or writer failure.
                SetEnabled(_snapshot IsNot Nothing)
                _cancel.Enabled = True
                _status.Text = T("Failed") & " " & T(ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stays Nothing unless a save completed.
    ''' </summary>
    Public Property SavedSurvey As SondeoSurveyEditSnapshot

End Class
