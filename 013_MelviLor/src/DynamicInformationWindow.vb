Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Models
Imports RMFreeCore.Localization
Imports GalvaRo.Capas
Imports GarmeRen
Imports QuavaRex.Display

''' <summary>
''' Window dedicated to the display of information on graphic and geometric entities under the mouse.
''' </summary>
Partial Public Class DynamicInformationWindow : Inherits LocalizedToolForm
    ' Geometric project from which information is obtained.
    Private ReadOnly _proyecto As ProyectoGeom
    ' Graphical sequence of geometric groups supported in the window.
    Private ReadOnly _kinds() As TipoEntidad = {TipoEntidad.Linea, TipoEntidad.Superficie, TipoEntidad.Triangulo, TipoEntidad.Bloque, TipoEntidad.Punto, TipoEntidad.Capa}
    ' Last information refresh time, which hinders an excessive update of the window.
    Private _lastUpdate As Long
    ' Last position of the mouse that must be processed.
    Private _mouse As PointF
    ' Transformation from the spatial coordinate of the geometric world to graphic coordinates.
    Private _project As Func(Of Point3D, PointF)
    ' Reader of the database blocks associated with the block under the mouse.
    Private ReadOnly _blockReader As BlockRecordReader
    ' Last consulted block, used to discard responses made obsolete by a change of element.
    Private _currentLookup As BlockLookup
    ' Pending block queued for being consulted in the database.
    Private _pendingLookup As BlockLookup
    ' Block record read from the database for the active consultation.
    Private _databaseRow As BlockRow
    ' State that avoids launching overlapping database reads in the window.
    Private _readingBlock As Boolean
    ' State necessary to interrupt the database reading during the disposal of the window.
    Private _closing As Boolean
    ' State that qualifies the usability of the delivered or pending database consultation.
    Private _blockStatus As String
    ' Moment in which the most recent active block consultation concluded, independent of its result.
    Private _lastLookupFinished As Long
    ' List of information pairs finally projected in the existing order.
    Private ReadOnly _displayRows As New List(Of (Name As String, Value As String))
    ' Database fields whose schema has been available for the last visible block read.
    Private _databaseFieldNames() As String = Array.Empty(Of String)()
    ' Database context that generates the columns maintained in the cache of displayed fields.
    Private _databaseSchemaContext As BlockDataSourceContext
    ' Element used by the geometric table and its coordinates.
    Private _currentVertex As DynamicInformationHitTest.Result
    ' Indicates whether the window is in direct geometric edition mode.
    Private _editingCoordinates As Boolean
    ' Prevents reentrant updates during the safe change applied by the window.
    Private _applyingCoordinates As Boolean

    ' Requests the translated text of the information sequence.
    Public Shared Function T(key As String) As String
        Return LocalizationService.T("DynamicInformation", key)
    End Function

    ''' <summary>
    ''' Inicia la ventana opcionalmente con un lector de bloques adicional.
    ''' </summary>
    Public Sub New(proyecto As ProyectoGeom, Optional blockReader As BlockRecordReader = Nothing)
        _proyecto = proyecto
        ' When no reader is given a default one is created, so _blockReader is never Nothing.
        _blockReader = If(blockReader, New BlockRecordReader(Nothing))
        Me.Text = T("Title")
        Width = 520
        Height = 660
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        MinimumSize = New Size(400, 500)
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        Me.DoubleBuffered = True
        AddHandler _pendingUpdate.Tick, Sub()
                                            _pendingUpdate.Stop()
                                            ' Zeroing the last update time lets the throttle check
                                            ' pass, so the stored mouse position is evaluated at
                                            ' once; stopping the timer makes each tick fire only
                                            ' once.
                                            _lastUpdate = 0
                                            If _project IsNot Nothing Then UpdateInformation(_mouse, _project)
                                        End Sub
        _grid.Columns.Add("Name", T("Name"))
        _grid.Columns.Add("Value", T("Value"))
        For Each c As DataGridViewColumn In _grid.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' Options shown in the window selector.
        _selector.Items.AddRange({T("Lines"), T("Surfaces"), T("Triangles"), T("Blocks"), T("Points"), LocalizationService.T("Capas", "Title")})
        ' Graphical fields of editing coordinates.
        For i = 0 To 2
            _coordinateFields.Controls.Add(New Label() With {.Text = {"X", "Y", "Z"}(i), .AutoSize = True, .Margin = New Padding(3, 7, 0, 0)})
            _coordinateFields.Controls.Add(_coordinates(i))
            _coordinateFields.SetFlowBreak(_coordinates(i), True)
        Next
        _coordinateFields.Controls.Add(_applyCoordinates)
        _coordinateFields.Controls.Add(_cancelCoordinates)
        _coordinateBar.Controls.Add(_editCoordinates)
        _coordinateBar.Controls.Add(_coordinateFields)
        BuildModernWorkspace()
        AddHandler _editCoordinates.Click, AddressOf BeginCoordinateEditing
        AddHandler _applyCoordinates.Click, AddressOf ApplyCoordinateEditing
        AddHandler _cancelCoordinates.Click, Sub() EndCoordinateEditing()
        AddHandler _proyecto.ProyectoModificado, AddressOf CoordinateGeometryChanged
        RefreshCoordinateLanguage()
        AddHandler Me.SizeChanged, Sub() ResizeCoordinateFields()
        ResizeCoordinateFields()
        ' A change of selector explicitly reloads the new group.
        AddHandler _selector.SelectedIndexChanged, Sub()
                                                       _lastUpdate = 0
                                                       If _project Is Nothing Then
                                                           ClearInformation()
                                                           Return
                                                       End If
                                                       UpdateInformation(_mouse, _project)
                                                   End Sub
        ' The initial group is the first kind that has a group not marked deleted; when there is
        ' none, Lines is selected.
        Dim selectedIndex = 0
        For i = 0 To _kinds.Length - 1
            If proyecto.GetGroups(_kinds(i)).Any(Function(g) Not g.Deleted) Then
                selectedIndex = i
                Exit For
            End If
        Next
        ' Changing the index raises SelectedIndexChanged, which clears the window because no
        ' projection has been received yet.
        _selector.SelectedIndex = selectedIndex
    End Sub

    ' Prevents the tool window from being maximized from the system menu or by double-clicking its caption.
    Protected Overrides Sub WndProc(ByRef message As Message)
        ' WM_SYSCOMMAND with SC_MAXIMIZE; the low four bits of WParam are masked off because
        ' Windows uses them internally.
        If message.Msg = &H112 AndAlso (message.WParam.ToInt64() And &HFFF0L) = &HF030L Then Return
        ' WM_NCLBUTTONDBLCLK on HTCAPTION (2), the caption double-click that would otherwise
        ' maximize the window.
        If message.Msg = &HA3 AndAlso message.WParam.ToInt64() = 2 Then Return
        MyBase.WndProc(message)
    End Sub

    ' Allows external menu "Blocks / Datos de bloque / Information" to select this sequence.
    Public Sub SelectBlocks()
        _selector.SelectedIndex = Array.IndexOf(_kinds, TipoEntidad.Bloque)
    End Sub

    ''' <summary>
    ''' Updates the localized texts visible in the window body and the references loaded with the last queried information.
    ''' </summary>
    Protected Overrides Sub RefreshToolLanguage()
        Me.Text = T("Title")
        RefreshWorkspaceLanguage()
        RefreshCoordinateLanguage()
        _grid.Columns(0).HeaderText = T("Name")
        _grid.Columns(1).HeaderText = T("Value")
        ' Same order as _kinds; the items are replaced in place so the current selection index is
        ' kept.
        Dim options = {T("Lines"), T("Surfaces"), T("Triangles"), T("Blocks"), T("Points"), LocalizationService.T("Capas", "Title")}
        For i = 0 To options.Length - 1
            _selector.Items(i) = options(i)
        Next
        _lastUpdate = 0
        If _project Is Nothing Then
            _status.Text = T("Hint")
            Return
        End If
        UpdateInformation(_mouse, _project)
    End Sub

    ' Resets the displayed reference and geometric markers.
    Public Sub ClearInformation()
        ' Editing is ended without redisplay, because the vertex is about to be cleared.
        EndCoordinateEditing(False)
        _currentVertex = Nothing
        _editCoordinates.Enabled = False
        _pendingUpdate.Stop()
        _project = Nothing
        _grid.Rows.Clear()
        ResetBlockLookup()
        _proyecto.SetDynamicInformationPoint(Nothing)
        _status.Text = T("Hint")
    End Sub

    ''' <summary>
    ''' Processes the last requested query and drops the queued updates without clearing the dynamic geometry marker when the window closes.
    ''' </summary>
    Public Sub SuspendInformation()
        ' The last deferred position is evaluated before the timer stops, so the marker shows the
        ' final mouse position and is not cleared.
        If _pendingUpdate.Enabled AndAlso _project IsNot Nothing Then
            _lastUpdate = 0
            UpdateInformation(_mouse, _project)
        End If
        _pendingUpdate.Stop()
    End Sub

    ''' <summary>
    ''' Receives the last position of the mouse and limits the evaluation frequency of the geometric search.
    ''' </summary>
    Public Sub UpdateInformation(mouse As PointF, project As Func(Of Point3D, PointF))
        ' While coordinates are being edited, mouse movement is ignored so the vertex being edited
        ' is not replaced.
        If _editingCoordinates Then Return
        ' The last position of the mouse is preserved and valued at the most at 13 FPS.
        _mouse = mouse
        _project = project
        Dim currentTick = TickCount64()
        ' 75 ms between evaluations gives at most about 13 per second (1000 / 75 ≈ 13.3); a
        ' skipped position is evaluated later by the timer tick.
        If currentTick - _lastUpdate < 75 Then
            _pendingUpdate.Start()
            Return
        End If
        _pendingUpdate.Stop()
        _lastUpdate = currentTick
        ' SelectedIndex is always valid here because the constructor sets it before any update can
        ' arrive.
        Dim result = DynamicInformationHitTest.FindNearest(_proyecto, _kinds(_selector.SelectedIndex), mouse, project)
        If result IsNot Nothing AndAlso result.Block.HasValue Then
            QueueBlockLookup(result)
        Else
            ResetBlockLookup()
        End If
        DisplayInformation(result)
        ' A running loop takes the new pending lookup when its current read returns, so a read is
        ' started here only when none is running.
        If _pendingLookup IsNot Nothing AndAlso Not _readingBlock Then ReadPendingBlock()
    End Sub

    ' Projects a consistent information set: Geometric element, Spatial coordinates and associated fields.
    Private Sub DisplayInformation(result As DynamicInformationHitTest.Result)
        _currentVertex = result
        _editCoordinates.Enabled = GeometryElementEditor.CanEditCoordinates(_proyecto, result)
        ' The cast to Point3D? is required: without it, If() types Nothing as Point3D and passes a
        ' default point instead of clearing the marker.
        _proyecto.SetDynamicInformationPoint(If(result Is Nothing, CType(Nothing, Point3D?), result.Position))
        _displayRows.Clear()
        ' Finally keeps the grid in sync with whatever rows were built, even if building them
        ' throws part way.
        Try
            BuildInformationRows(result)
        Finally
            ApplyInformationRows()
        End Try
    End Sub

    ' Completes the pending rows before the final synchronization with the graphic grid.
    Private Sub BuildInformationRows(result As DynamicInformationHitTest.Result)
        If result Is Nothing Then
            _status.Text = T("Empty")
            Return
        End If
        AddValue(T("Entity"), result.Group.Name)
        AddValue(T("East"), result.Position.X.ToString("F2", Globalization.CultureInfo.CurrentCulture))
        AddValue(T("North"), result.Position.Y.ToString("F2", Globalization.CultureInfo.CurrentCulture))
        AddValue(T("Elevation"), result.Position.Z.ToString("F2", Globalization.CultureInfo.CurrentCulture))
        Dim zIncrement As Double
        If TypeOf result.Group Is LineGroup Then zIncrement = DirectCast(result.Group, LineGroup).ZIncrement
        If TypeOf result.Group Is SurfaceGroup Then zIncrement = DirectCast(result.Group, SurfaceGroup).ZIncrement
        If TypeOf result.Group Is TriangleGroup Then zIncrement = DirectCast(result.Group, TriangleGroup).ZIncrement
        ' A zero visual offset is not listed.
        If zIncrement <> 0 Then
            AddValue(T("VisualZOffset"), zIncrement)
        End If
        If result.Capa IsNot Nothing Then
            Dim g = DirectCast(result.Group, CapaGroup)
            Dim s = result.Capa
            For Each field In g.Fields.OrderBy(Function(f) f.Index)
                ' A field index outside the stored values shows the "NoValue" text.
                AddValue(field.Name, If(field.Index >= 0 AndAlso field.Index < s.Values.Length, s.Values(field.Index), Nothing))
            Next
            AddValue("P_R1", g.Vertices(s.V0).Thickness)
            AddValue("P_R2", g.Vertices(s.V1).Thickness)
            AddValue("P_R3", g.Vertices(s.V2).Thickness)
            AddValue(LocalizationService.T("Capas", "Volume"), CapaGeometry.Volume(g, s))
            AddValue(LocalizationService.T("Capas", "Weight"), CapaGeometry.Weight(g, s))
            AddValue(LocalizationService.T("Capas", "EvaluationVolume"), s.EvaluationVolume)
            _status.Text = T("LoadedFields")
            Return
        End If
        If result.Point.HasValue Then
            Dim p = result.Point.Value
            Dim g = DirectCast(result.Group, PointGroup)
            AddValue(T("PointNumber"), result.PointNumber)
            For Each field In g.Fields.OrderBy(Function(f) f.Index)
                AddValue(field.Name, PointDisplay.Value(p, field.Index))
            Next
            ' A group with no defined fields but with point data shows one value, labelled with
            ' the color field name or, when that is empty, with "PointValue".
            If g.Fields.Count = 0 AndAlso p.HasData Then AddValue(If(String.IsNullOrEmpty(g.ColorFieldName), T("PointValue"), g.ColorFieldName), PointDisplay.Value(p, -1))
            _status.Text = T("LoadedFields")
            Return
        End If
        If result.Block.HasValue Then
            If _databaseRow IsNot Nothing Then
                For Each item In _databaseRow.Values
                    AddValue(item.Key, item.Value)
                Next
                AddCalculatedBlockFields(result)
                _status.Text = T("DatabaseFields")
                Return
            End If
            ' Placeholders are shown only when the cached field names came from the same data
            ' source context, so the grid keeps the rows of the previous read while the new one
            ' loads.
            If _blockStatus = "DatabaseLoading" AndAlso _currentLookup IsNot Nothing AndAlso _currentLookup.Context Is _databaseSchemaContext AndAlso _databaseFieldNames.Length > 0 Then
                For Each fieldName In _databaseFieldNames
                    AddValue(fieldName, "…")
                Next
                AddCalculatedBlockFields(result)
                _status.Text = T("DatabaseLoading")
                Return
            End If
            Dim b = result.Block.Value
            AddValue(T("SizeX"), b.SizeX)
            AddValue(T("SizeY"), b.SizeY)
            AddValue(T("SizeZ"), b.SizeZ)
            AddValue("Idx", b.Idx)
            AddValue("Idy", b.Idy)
            AddValue("Idz", b.Idz)
            Dim g = DirectCast(result.Group, BlockGroup)
            For Each field In g.Fields.OrderBy(Function(f) f.Index)
                If b.Values IsNot Nothing AndAlso field.Index >= 0 AndAlso field.Index < b.Values.Length Then
                    Dim value = b.Values(field.Index)
                    If field.DisplayAsPercentage AndAlso value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                        ' "P2" multiplies by 100, so a stored 0.1234 is shown as 12.34 with the
                        ' current culture's percent format.
                        AddValue(field.Name, Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture).ToString("P2", Globalization.CultureInfo.CurrentCulture))
                    Else
                        AddValue(field.Name, value)
                    End If
                End If
            Next
            If b.HasColorValue AndAlso Not String.IsNullOrWhiteSpace(g.ColorFieldName) Then
                Dim fieldIndex = g.GetFieldIndex(g.ColorFieldName)
                ' The color value is added only when the field loop above could not show it,
                ' because Values is missing or the field index is out of range.
                If b.Values Is Nothing OrElse fieldIndex < 0 OrElse fieldIndex >= b.Values.Length Then AddValue(g.ColorFieldName, If(b.ColorTextValue, CObj(b.ColorNumericValue)))
            End If
            ' A null status shows "LoadedFields"; "DatabaseFallback" reaches here after a failed
            ' read and shows the block's own values.
            _status.Text = T(If(_blockStatus, "LoadedFields"))
            Return
        End If
        AddValue(T("VertexNumber"), VertexNumber(result))
        _status.Text = T("Vertex")
    End Sub

    ' Eliminates the status associated with the consultation currently being processed.
    Private Sub ResetBlockLookup()
        _currentLookup = Nothing
        _pendingLookup = Nothing
        _databaseRow = Nothing
        _blockStatus = Nothing
    End Sub

    ' Records the block under the mouse to obtain its fields of database when the most recent reading ends.
    Private Sub QueueBlockLookup(result As DynamicInformationHitTest.Result)
        Dim context = TryCast(DirectCast(result.Group, BlockGroup).DataSourceContext, BlockDataSourceContext)
        If _currentLookup IsNot Nothing AndAlso _currentLookup.Result.Group Is result.Group AndAlso _currentLookup.Context Is context Then
            Dim lastBlock = _currentLookup.Result.Block.Value
            Dim currentBlock = result.Block.Value
            ' Block.Value is always present here, because a lookup is only created for results
            ' that have a block.
            If lastBlock.Idx = currentBlock.Idx AndAlso lastBlock.Idy = currentBlock.Idy AndAlso lastBlock.Idz = currentBlock.Idz AndAlso (_blockStatus <> "DatabaseFallback" OrElse TickCount64() - _lastLookupFinished < 5000) Then
                ' Keeps the database fields already obtained while the mouse stays over the same block;
                ' after a failed read, the block is queried again once 5 seconds have passed.
                _currentLookup.Result = result
                Return
            End If
        End If
        _databaseRow = Nothing
        _currentLookup = New BlockLookup() With {.Result = result, .Context = context}
        ' Without a data source context nothing is queued for reading and the block's own fields
        ' are shown at once.
        _pendingLookup = If(context Is Nothing, Nothing, _currentLookup)
        _blockStatus = If(context Is Nothing, "LoadedFields", "DatabaseLoading")
    End Sub

    ' Adds the calculated block fields without waiting for the database access to conclude.
    Private Sub AddCalculatedBlockFields(result As DynamicInformationHitTest.Result)
        Dim block = result.Block.Value
        Dim g = DirectCast(result.Group, BlockGroup)
        For Each field In g.Fields.Where(Function(f) f.CalculationMethod = "T3ColumnQuadrature")
            ' A calculated field replaces any database column of the same name, compared without
            ' case, and is moved to the end with the block's in-memory value.
            _displayRows.RemoveAll(Function(row) String.Equals(row.Name, field.Name, StringComparison.OrdinalIgnoreCase))
            Dim value = If(block.Values IsNot Nothing AndAlso field.Index >= 0 AndAlso field.Index < block.Values.Length, block.Values(field.Index), Nothing)
            If field.DisplayAsPercentage AndAlso value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                AddValue(field.Name, Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture).ToString("P2", Globalization.CultureInfo.CurrentCulture))
            Else
                AddValue(field.Name, value)
            End If
        Next
    End Sub

    ' Convierte un valor técnico en la cadena mostrada por la ventana.
    Private Sub AddValue(name As String, value As Object)
        Dim displayText As String
        ' Both null and DBNull are shown as the "NoValue" text.
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            displayText = T("NoValue")
        Else
            displayText = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
        End If
        _displayRows.Add((name, displayText))
    End Sub

    ' Updates the existing grid rows instead of recalculating their content completely in each movement.
    Private Sub ApplyInformationRows()
        _grid.SuspendLayout()
        Try
            For index = 0 To _displayRows.Count - 1
                Dim row = _displayRows(index)
                ' Existing rows are reused and only changed cells are assigned; surplus rows are
                ' removed afterwards.
                If index >= _grid.Rows.Count Then
                    _grid.Rows.Add(row.Name, row.Value)
                    Continue For
                End If
                Dim gridRow = _grid.Rows(index)
                If Not Object.Equals(gridRow.Cells(0).Value, row.Name) Then gridRow.Cells(0).Value = row.Name
                If Not Object.Equals(gridRow.Cells(1).Value, row.Value) Then gridRow.Cells(1).Value = row.Value
            Next
            While _grid.Rows.Count > _displayRows.Count
                _grid.Rows.RemoveAt(_grid.Rows.Count - 1)
            End While
        Finally
            _grid.ResumeLayout()
        End Try
    End Sub

    ' Reloads the texts of the coordinate editor.
    Private Sub RefreshCoordinateLanguage()
        _editCoordinates.Text = T("EditCoordinates")
        _applyCoordinates.Text = T("ApplyCoordinates")
        _cancelCoordinates.Text = T("CancelCoordinates")
        If _editingCoordinates Then _status.Text = T("EditingCoordinates")
    End Sub

    ' Applies simple limits to the active bar to avoid that the coordinate fields are eaten by the window.
    Private Sub ResizeCoordinateFields()
        ' The fields are at least 200 wide and the boxes at least 120; a bar 412 wide gives fields
        ' 400 and boxes 362.
        Dim fieldWidth = Math.Max(200, _coordinateBar.ClientSize.Width - 12)
        _coordinateFields.MaximumSize = New Size(fieldWidth, 0)
        For Each coordinateBox In _coordinates
            coordinateBox.Width = Math.Max(120, fieldWidth - 38)
        Next
        _status.MaximumSize = New Size(Math.Max(200, ClientSize.Width - 36), 80)
    End Sub

    ' 1 based number that syncs the graphic indicator with the geometric element that is actually modified.
    Private Function VertexNumber(hit As DynamicInformationHitTest.Result) As Integer
        Dim vertices As IEnumerable(Of Point3D) = Enumerable.Empty(Of Point3D)()
        Select Case hit.Kind
            Case TipoEntidad.Linea
                vertices = _proyecto.Lineas.Segments.Where(Function(s) _proyecto.GetGroup(hit.Kind, s.GroupIndex) Is hit.Group).SelectMany(Function(s) {s.StartPoint, s.EndPoint})
            Case TipoEntidad.Superficie
                vertices = _proyecto.Superficies.Segments.Where(Function(s) _proyecto.GetGroup(hit.Kind, s.GroupIndex) Is hit.Group).SelectMany(Function(s) {s.StartPoint, s.EndPoint})
            Case TipoEntidad.Triangulo
                ' Triangles number distinct vertex indices in order of first appearance within the
                ' group; a vertex not found gives 0.
                Return _proyecto.Triangulos.Triangles.Where(Function(tri) _proyecto.GetGroup(hit.Kind, tri.GroupIndex) Is hit.Group).SelectMany(Function(tri) {tri.V0, tri.V1, tri.V2}).Distinct().ToList().IndexOf(hit.VertexIndex) + 1
        End Select
        ' Segment ends are collected in order and duplicates removed, so for segments A-B and B-C
        ' the list is A, B, C and a hit at C gives 3; a position not found, or any other kind,
        ' gives 0.
        Return vertices.Distinct().ToList().IndexOf(hit.Position) + 1
    End Function

    ' Begins the direct edition when the current element allows changes.
    Private Sub BeginCoordinateEditing(sender As Object, e As EventArgs)
        If Not GeometryElementEditor.CanEditCoordinates(_proyecto, _currentVertex) Then Return
        _pendingUpdate.Stop()
        _editingCoordinates = True
        _selector.Enabled = False
        _editCoordinates.Visible = False
        _coordinateFields.Visible = True
        Dim p = _currentVertex.Position
        Dim values = {p.X, p.Y, p.Z}
        For i = 0 To 2
            ' "G17" formats each double so that it parses back to the same value, so applying
            ' unchanged text does not move the vertex.
            _coordinates(i).Text = values(i).ToString("G17", Globalization.CultureInfo.CurrentCulture)
        Next
        _status.Text = T("EditingCoordinates")
        _coordinates(0).Focus()
        _coordinates(0).SelectAll()
    End Sub

    Private Sub EndCoordinateEditing(Optional redisplay As Boolean = True)
        _editingCoordinates = False
        _selector.Enabled = True
        _coordinateFields.Visible = False
        _editCoordinates.Visible = True
        If redisplay AndAlso _currentVertex IsNot Nothing Then DisplayInformation(_currentVertex)
    End Sub

    Private Sub ApplyCoordinateEditing(sender As Object, e As EventArgs)
        If Not _editingCoordinates Then Return
        Dim values(2) As Double
        For i = 0 To 2
            ' Float parsing also accepts NaN and infinity symbols, so non-finite results are
            ' rejected separately.
            If Not Double.TryParse(_coordinates(i).Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, values(i)) OrElse Not IsFinite(values(i)) Then
                _status.Text = T("InvalidCoordinates")
                _coordinates(i).Focus()
                _coordinates(i).SelectAll()
                Return
            End If
        Next
        Dim message = ""
        Dim updated As DynamicInformationHitTest.Result = Nothing
        ' TrySetCoordinates can raise ProyectoModificado, and the flag makes
        ' CoordinateGeometryChanged ignore it, so the window is not cleared in the middle of
        ' applying.
        _applyingCoordinates = True
        Try
            If Not GeometryElementEditor.TrySetCoordinates(_proyecto, _currentVertex, New Point3D(values(0), values(1), values(2)), message, updated) Then
                _status.Text = message
                Return
            End If
        Finally
            _applyingCoordinates = False
        End Try
        ' ClearInformation ends editing without redisplaying the old vertex and drops _project, so
        ' the updated hit stays shown until the mouse moves again.
        ClearInformation()
        DisplayInformation(updated)
        _status.Text = T("CoordinatesApplied")
    End Sub

    Private Sub CoordinateGeometryChanged()
        If _closing OrElse IsDisposed OrElse _applyingCoordinates Then Return
        If InvokeRequired Then
            ' ProyectoModificado may be raised off the UI thread; the call is re-entered on the UI
            ' thread, where the closing and disposed checks run again.
            BeginInvoke(New Action(AddressOf CoordinateGeometryChanged))
            Return
        End If
        ClearInformation()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Enter and Escape are intercepted only while editing; returning True keeps the key from
        ' reaching the text box or the form.
        If _editingCoordinates AndAlso keyData = Keys.Enter Then
            ApplyCoordinateEditing(Me, EventArgs.Empty)
            Return True
        End If
        If _editingCoordinates AndAlso keyData = Keys.Escape Then
            EndCoordinateEditing()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub BuildModernWorkspace()
        AutoScaleMode = AutoScaleMode.None
        Font = New Font("Segoe UI", 9.5F)
        Dim contentScroll As RecMinCardPanel
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(10)}
        For Each rowType In {SizeType.AutoSize, SizeType.AutoSize, SizeType.Percent, SizeType.AutoSize, SizeType.AutoSize}
            root.RowStyles.Add(New RowStyle(rowType, If(rowType = SizeType.Percent, 100, 0)))
        Next
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim header As New TableLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Dock = DockStyle.Fill, .ColumnCount = 1, .Margin = New Padding(0, 0, 0, 6)}
        _workspaceTitle.Font = New Font(Font.FontFamily, 16, FontStyle.Bold)
        header.Controls.Add(_workspaceTitle)
        header.Controls.Add(_workspaceHint)
        root.Controls.Add(header, 0, 0)
        Dim summaryCard As New RecMinCardPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(8), .Margin = New Padding(0, 0, 0, 6)}
        Dim selectorHost As New TableLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Dock = DockStyle.Top, .ColumnCount = 1}
        selectorHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        _workspaceEntity.Font = New Font(Font, FontStyle.Bold)
        selectorHost.Controls.Add(_workspaceEntity)
        _selector.Dock = DockStyle.Top
        selectorHost.Controls.Add(_selector)
        summaryCard.Controls.Add(selectorHost)
        root.Controls.Add(summaryCard, 0, 1)
        Dim gridCard As New RecMinCardPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(6), .Margin = New Padding(0, 0, 0, 6)}
        _grid.BorderStyle = BorderStyle.None
        _grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        _grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        _grid.ColumnHeadersHeight = 32
        _grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        _grid.RowTemplate.Height = 28
        _grid.DefaultCellStyle.Padding = New Padding(5, 3, 5, 3)
        _grid.Columns(0).FillWeight = 44
        _grid.Columns(1).FillWeight = 56
        gridCard.Controls.Add(_grid)
        root.Controls.Add(gridCard, 0, 2)
        contentScroll = New RecMinCardPanel() With {.Dock = DockStyle.Fill}
        contentScroll.AutoScroll = True
        contentScroll.Margin = New Padding(0, 0, 0, 10)
        contentScroll.Padding = New Padding(10)
        ' The absolute height of this row is set by layoutContent on every resize.
        root.RowStyles(3).SizeType = SizeType.Absolute
        _coordinateBar.Padding = New Padding(0)
        _coordinateBar.Dock = DockStyle.Top
        For Each coordinateButton In {_editCoordinates, _applyCoordinates, _cancelCoordinates}
            coordinateButton.MinimumSize = New Size(100, 34)
            coordinateButton.Padding = New Padding(10, 5, 10, 5)
        Next
        contentScroll.Controls.Add(_coordinateBar)
        root.Controls.Add(contentScroll, 0, 3)
        _status.Dock = DockStyle.Fill
        _status.AutoSize = True
        _status.Padding = New Padding(0)
        root.Controls.Add(_status, 0, 4)
        Controls.Add(root)
        RecMinDpiLayout.Complete(Me)
        Dim workingArea = Screen.FromControl(Me).WorkingArea
        ' 520 x 660 logical pixels scaled for DPI, but never larger than the screen working area
        ' minus 24.
        Size = New Size(Math.Min(RecMinDpiLayout.Pixels(Me, 520), workingArea.Width - 24), Math.Min(RecMinDpiLayout.Pixels(Me, 660), workingArea.Height - 24))
        Dim layoutContent As Action =
        Sub()
            ' On short windows the introductory hint is hidden so that it does not take space from the content area.
            _workspaceHint.Visible = ClientSize.Height >= RecMinDpiLayout.Pixels(Me, 600)
            _workspaceEntity.Visible = _workspaceHint.Visible
            ' The vertical scroll bar width is always reserved, whether or not the bar is shown.
            Dim newWidth = Math.Max(100, contentScroll.ClientSize.Width - contentScroll.Padding.Horizontal - SystemInformation.VerticalScrollBarWidth)
            _coordinateBar.Width = newWidth
            Dim preferredHeight = _coordinateBar.GetPreferredSize(New Size(newWidth, 0)).Height + contentScroll.Padding.Vertical
            ' The coordinate row takes its preferred height, capped at the larger of 54 scaled
            ' pixels and 30% of the client height; a 600 high client caps it at 180.
            root.RowStyles(3).Height = Math.Min(preferredHeight, Math.Max(RecMinDpiLayout.Pixels(Me, 54), CInt(ClientSize.Height * 0.3R)))
        End Sub
        ' Every resize recalculates the limits of the visible content for the available client area.
        AddHandler Me.Resize, Sub()
                                  _workspaceHint.MaximumSize = New Size(Math.Max(200, ClientSize.Width - 40), 0)
                                  ResizeCoordinateFields()
                                  layoutContent()
                              End Sub
        ' Recalculate whenever dynamic fields are shown or hidden, because the preferred height depends on real text.
        AddHandler _coordinateFields.VisibleChanged, Sub() layoutContent()
        AddHandler _coordinateBar.SizeChanged, Sub() layoutContent()
        RefreshWorkspaceLanguage()
        layoutContent()
    End Sub

    Private Sub RefreshWorkspaceLanguage()
        _workspaceTitle.Text = T("Title")
        _workspaceHint.Text = LocalizationService.T("InformationWorkspace", "DynamicIntro")
        _workspaceEntity.Text = LocalizationService.T("InformationWorkspace", "EntityType")
        _workspaceTitle.MaximumSize = New Size(Math.Max(200, ClientSize.Width - 40), 0)
        _workspaceHint.MaximumSize = New Size(Math.Max(200, ClientSize.Width - 40), 0)
    End Sub

    Protected Overrides Sub ApplyToolPresentation(dark As Boolean)
        RecMinFormStyle.Apply(Me, dark)
        RecMinFormStyle.PrimaryAction(_applyCoordinates)
        ' Selection colors of the headers match their normal colors so headers never appear
        ' highlighted.
        _grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = _grid.ColumnHeadersDefaultCellStyle.BackColor
        _grid.ColumnHeadersDefaultCellStyle.SelectionForeColor = _grid.ColumnHeadersDefaultCellStyle.ForeColor
    End Sub

    ' Double buffered grid avoids flickering when an entire row changes during the continuous movement of the mouse.
    Private Class BufferedInformationGrid : Inherits DataGridView
        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class

    ' State associated with the consultation of a specific block.
    Private Class BlockLookup
        Public Property Result As DynamicInformationHitTest.Result
        Public Property Context As BlockDataSourceContext
    End Class

    ' The database reading is independent from the GDI drawing and only resolves the last pending consultation.
    Private Async Sub ReadPendingBlock()
        ' The flag stays set for the whole loop, so UpdateInformation never starts a second loop
        ' while a read is running.
        _readingBlock = True
        Try
            While Not _closing AndAlso _pendingLookup IsNot Nothing
                Dim lookup = _pendingLookup
                ' The pending slot is cleared before the await, so a lookup queued during the read
                ' is picked up by the next loop pass rather than lost.
                _pendingLookup = Nothing
                Dim block = lookup.Result.Block.Value
                ' The work is executed outside the UI thread; the result returns to the window to be projected.
                Dim row As BlockRow = Nothing
                Try
                    row = Await Task.Run(Function() _blockReader.Read(lookup.Context, block.Idx, block.Idy, block.Idz))
                Catch ex As Exception
                    ' Any failure reading the database is treated as no row, which sets the
                    ' "DatabaseFallback" status and shows the block's own values.
                    row = Nothing
                End Try
                ' The task and window could have ended or changed selection during the consultation.
                If _closing OrElse IsDisposed Then Exit While
                ' Results for a lookup that has since been replaced or reset are dropped, so a
                ' slow read never overwrites the fields of a newer block.
                If _currentLookup Is lookup Then
                    _lastLookupFinished = TickCount64()
                    _databaseRow = row
                    If row IsNot Nothing Then
                        ' The field names and their context are cached together so that loading
                        ' placeholders are never taken from a different data source.
                        _databaseFieldNames = row.Values.Keys.ToArray()
                        _databaseSchemaContext = lookup.Context
                    End If
                    _blockStatus = If(row Is Nothing, "DatabaseFallback", "DatabaseFields")
                    DisplayInformation(lookup.Result)
                End If
            End While
        Finally
            _readingBlock = False
            ' When the window was disposed during a read, Dispose skips the reader because
            ' _readingBlock is set, so the reader is disposed here once the last read has
            ' returned.
            If _closing Then _blockReader.Dispose()
        End Try
    End Sub
End Class
