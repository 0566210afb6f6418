Partial Public Class SondeoInformationWindow
    Inherits LocalizedToolForm

    Private _printSampleLabels As Button
    Private _printSelectedSampleLabels As Button
    Private _editSurvey As Button
    Private ReadOnly _collar As New Label With {.Dock = DockStyle.Top, .Height = 48, .Padding = New Padding(6)}
    Private ReadOnly _status As New Label With {.Dock = DockStyle.Bottom, .Height = 30, .Padding = New Padding(6)}
    Private ReadOnly _grid As New DataGridView With {
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False,
        .AutoGenerateColumns = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
        .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None,
        .AllowUserToResizeRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .RowHeadersVisible = False}
    Private _zoneMenu As ContextMenuStrip
    Private _defineZone As ToolStripMenuItem
    Private _deleteZone As ToolStripMenuItem
End Class
