Partial Public Class DynamicInformationWindow
    ' Graphical selector of the geometric group consulted by the user.
    Private ReadOnly _selector As New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    ' Status label shown below the grid.
    Private ReadOnly _status As New Label() With {.Dock = DockStyle.Bottom, .Height = 42, .Padding = New Padding(6)}
    ' Graphical grid for the presentation of the existing data in the located element.
    Private ReadOnly _grid As New BufferedInformationGrid() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AllowUserToResizeRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    ' Timer that buffers the successive movements of the mouse to reduce updates of the graphic interface.
    Private ReadOnly _pendingUpdate As New Timer() With {.Interval = 75}
    ' Button that activates the editing of the coordinates of the displayed element.
    Private ReadOnly _editCoordinates As New Button() With {.AutoSize = True, .Name = "EditCoordinates", .Enabled = False}
    ' Button that applies the edited coordinates.
    Private ReadOnly _applyCoordinates As New Button() With {.AutoSize = True, .Name = "ApplyCoordinates"}
    ' Button that discards local changes and leaves direct editing.
    Private ReadOnly _cancelCoordinates As New Button() With {.AutoSize = True, .Name = "CancelCoordinates"}
    ' Container that houses the button and editable fields of the coordinate editor.
    Private ReadOnly _coordinateBar As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(4)}
    ' Container that is visible only when the user is editing direct coordinates.
    Private ReadOnly _coordinateFields As New FlowLayoutPanel() With {.AutoSize = True, .Visible = False, .WrapContents = True}
    ' Textboxes designed for X, Y and Z.
    Private ReadOnly _coordinates() As TextBox = {
        New TextBox() With {.Name = "CoordinateX", .Width = 105},
        New TextBox() With {.Name = "CoordinateY", .Width = 105},
        New TextBox() With {.Name = "CoordinateZ", .Width = 105}}
    ' Title label of the window.
    Private ReadOnly _workspaceTitle As New Label() With {.AutoSize = True}
    ' Secondary explanation of the working sequence.
    Private ReadOnly _workspaceHint As New Label() With {.AutoSize = True, .Dock = DockStyle.Fill}
    ' Label of the entity type that accompanies the selector.
    Private ReadOnly _workspaceEntity As New Label() With {.AutoSize = True, .Dock = DockStyle.Top, .Padding = New Padding(0, 0, 0, 6)}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _closing = True
            RemoveHandler _proyecto.ProyectoModificado, AddressOf CoordinateGeometryChanged
            ResetBlockLookup()
            _pendingUpdate.Dispose()
            If Not _readingBlock Then _blockReader.Dispose()
            _proyecto.SetDynamicInformationPoint(Nothing)
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
