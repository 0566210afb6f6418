' Holds the tree-view helpers of the drawing view: editing a sondeo group's zone choice through
' the group edit service, running the surface boundary dialog and adding its result as new line
' groups, building and running the closed-line unit activation menus, and small utilities for
' menus, block fields, legends, texture layers, block indexing and triangle update flags.
' Operations that change the project follow the same order afterwards: rebuild the tree, mark the
' 3D view for refresh, redraw the 2D form, then notify the main window. Shared state includes
' _proyecto, _boundaryRunning, _view3DNeedsRefresh and _triangleGroupsUpdating.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO
Imports System.Data.Common
Imports System.Windows.Input
Imports Microsoft.Win32
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports RMFreeCore
Imports RMFreeCore.Configuration
Imports RMFreeCore.Common
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeCore.IO.Xml
Imports GarmeRen
Imports System.Linq
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class DrawViewWinForms
    Inherits UserControl

    ''' <summary>
    ''' Top-level tree nodes; SetShowActiveInTree reaches every node by walking down from this
    ''' collection.
    ''' </summary>
    Public ReadOnly Property RootNodes As New ObservableCollection(Of NodeVM)

    Public Property UpdateCoords As Action(Of Double, Double, Double, TipoVista, Boolean)

    ''' <summary>
    ''' Compares mode and names (null lists count as empty, names case-insensitive and
    ''' order-sensitive) and returns without calling the edit service when nothing would change. For
    ''' example, {"A","B"} versus {"b","a"} still counts as a change. The getter and setter passed
    ''' to ChangeProperty copy the name lists, so the stored choice never shares a list with the
    ''' caller or the group.
    ''' </summary>
    Private Sub ChangeSondeoZoneChoice(index As Integer, mode As SondeoZoneSelection, names As List(Of String))
        Dim group = _proyecto.Sondeos.Groups(index)
        If group.ZoneSelection = mode AndAlso
           Enumerable.SequenceEqual(If(group.SelectedZones, New List(Of String)()),
                                    names,
                                    StringComparer.OrdinalIgnoreCase) Then Return
        ProyectoGeom.GroupEditService.ChangeProperty(_proyecto,
                                       TipoEntidad.Sondeo,
                                       {index},
                                       Function(candidate)
                                           Dim sondeo = DirectCast(candidate, SondeoGroup)
                                           Return New ZoneChoice With {
                                               .Mode = sondeo.ZoneSelection,
                                               .Names = Enumerable.ToList(If(sondeo.SelectedZones, New List(Of String)()))}
                                       End Function,
                                       Sub(candidate, choice)
                                           Dim sondeo = DirectCast(candidate, SondeoGroup)
                                           sondeo.ZoneSelection = choice.Mode
                                           sondeo.SelectedZones = Enumerable.ToList(choice.Names)
                                       End Sub,
                                       New ZoneChoice With {.Mode = mode,
                                                            .Names = Enumerable.ToList(names)},
                                       ZoneText("Change"))
    End Sub

    ''' <summary>
    ''' Maps a choice index: 0 and 1 are cast directly to SondeoZoneSelection and keep the group's
    ''' current zone names, while 2 and above select one zone, so value 3 picks names(1) with mode
    ''' Selected. value - 2 must be a valid index into names.
    ''' </summary>
    Private Sub ApplySondeoZoneChoice(index As Integer, value As Integer, names As String())
        Dim group = _proyecto.Sondeos.Groups(index)
        If value < 2 Then
            ChangeSondeoZoneChoice(index, CType(value, SondeoZoneSelection), Enumerable.ToList(If(group.SelectedZones, New List(Of String)())))
        Else
            ChangeSondeoZoneChoice(index, SondeoZoneSelection.Selected, New List(Of String) From {names(value - 2)})
        End If
    End Sub

    ''' <summary>
    ''' Looks up a key in the "SurfaceBoundary" localization section, passing args through for
    ''' formatting.
    ''' </summary>
    Private Shared Function BoundaryText(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("SurfaceBoundary", key, args)
    End Function

    ''' <summary>
    ''' Requires no boundary run in progress, a loaded project, exactly one selected node, and
    ''' envelope operations available for that node's group; SelectedNodes is materialized once so
    ''' the length check and the element read agree.
    ''' </summary>
    Private Function CanGenerateSelectedBoundary() As Boolean
        Dim selected = SelectedNodes.ToArray()
        Return Not _boundaryRunning AndAlso _proyecto IsNot Nothing AndAlso
               selected.Length = 1 AndAlso
               SurfaceEnvelopeOperations.Available(_proyecto, New EntityRef With {.Tipo = selected(0).Tipo,
                                                                                  .GroupIndex = selected(0).GroupIndex})
    End Function

    ''' <summary>
    ''' Captures the source group object and the geometry revision before the modal dialog, and
    ''' rechecks them afterwards because the project can change while the dialog is open.
    ''' _boundaryRunning stays True for the whole call, which keeps CanGenerateSelectedBoundary
    ''' False, and Finally clears it on every exit path.
    ''' </summary>
    Private Sub ShowSurfaceBoundaryTrials(project As ProyectoGeom, source As EntityRef)
        _boundaryRunning = True
        Dim sourceGroup = project.GetGroup(source.Tipo, source.GroupIndex)
        Dim sourceRevision = project.GeometryRevision
        Try
            Dim segments As SurfaceSegment()
            ' Segments are copied into an array under the geometry lock, so the dialog works on a
            ' snapshot rather than on live project data.
            SyncLock project.SyncGeom
                segments = project.Superficies.GetSegmentsOfGroup(source.GroupIndex).ToArray()
            End SyncLock
            Dim dialog = New SurfaceBoundaryDialog(segments) With {.Owner = Window.GetWindow(Me)}
            If dialog.ShowDialog() <> True Then Return
            ' If the project was disposed or replaced while the dialog was open, the method
            ' returns silently without showing any message.
            If project.IsDisposed OrElse Not ReferenceEquals(project, _proyecto) Then Return
            ' A changed revision, a source that is no longer available, or a group object replaced
            ' at the same index all raise the "SourceChanged" marker that the Catch block
            ' recognizes.
            If sourceRevision <> project.GeometryRevision OrElse
               Not SurfaceEnvelopeOperations.Available(project, source) OrElse
               Not ReferenceEquals(sourceGroup, project.GetGroup(source.Tipo, source.GroupIndex)) Then
                Throw New ArgumentException("SourceChanged")
            End If
            ' AddResult returns the created groups; the first one becomes the tree selection, and
            ' the count appears in the finish message.
            Dim newGroups = SurfaceBoundaryOperations.AddResult(project, source, dialog.Result,
                                                               BoundaryText("Name", sourceGroup.Name),
                                                               BoundaryText("Menu"), dialog.HasWarnings)
            RebuildTreeFromProyecto(TipoEntidad.Linea, newGroups.First())
            MarkView3DForRefresh()
            _frm?.RefrescarDibujo()
            Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
            mainWindow?.RefreshAfterProjectChange(Me)
            mainWindow?.MostrarMensajeTemporal(BoundaryText(If(dialog.HasWarnings, "FinishedPartial", "Finished"),
                                                           newGroups.Count), 10)
        Catch ex As Exception
            ' Only an ArgumentException carrying exactly the "SourceChanged" message gets its own
            ' text; every other exception shows the generic "Failed" text.
            Dim key = If(TypeOf ex Is ArgumentException AndAlso ex.Message = "SourceChanged", "SourceChanged", "Failed")
            MessageBox.Show(Window.GetWindow(Me), BoundaryText(key), BoundaryText("Menu"), MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            _boundaryRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string unless smoothing is enabled, the mode is Angle and the count is at
    ''' least 100000. For example, 250000 triangles give "SmoothingAngle.Warning", 500000 or more
    ''' give "SmoothingAngle.WarningLarge", and 99999 gives "".
    ''' </summary>
    Public Shared Function TriangleAngleSmoothingNotice(triangleCount As Long, mode As TriangleSmoothingMode,
                                                        enabled As Boolean) As String
        If Not enabled OrElse mode <> TriangleSmoothingMode.Angle OrElse triangleCount < 100000 Then Return ""
        Return LocalizationService.T("DrawViewWinForms",
                                     If(triangleCount >= 500000, "SmoothingAngle.WarningLarge",
                                        "SmoothingAngle.Warning"), triangleCount)
    End Function

    ''' <summary>
    ''' Shows a warning box only when TriangleAngleSmoothingNotice produced text.
    ''' </summary>
    Private Sub ShowTriangleAngleSmoothingNotice(group As TriangleGroup, mode As TriangleSmoothingMode, enabled As Boolean)
        Dim message = TriangleAngleSmoothingNotice(group.Count, mode, enabled)
        If message <> "" Then _
            MessageBox.Show(Window.GetWindow(Me), message, TranslateDrawView("SmoothingMode.Angle"),
                            MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

    ''' <summary>
    ''' Uses the first selected triangle node and ignores the other selected types; with no triangle
    ''' node selected, nothing happens.
    ''' </summary>
    Private Sub CtxVolumenT3_Click(sender As Object, e As RoutedEventArgs)
        Dim first = SelectedNodes.FirstOrDefault(Function(n) n.Tipo = TipoEntidad.Triangulo)
        If first Is Nothing Then Return
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        mainWindow?.StartClosedTriangleVolume(Proyecto, first.GroupIndex)
    End Sub

    ''' <summary>
    ''' Collapses every separator, then shows at most one separator between two visible items, so
    ''' leading, trailing and repeated separators stay hidden. For example, [Sep, A, Sep, Sep,
    ''' hidden B, C, Sep] shows A, one separator, C. Items that are not FrameworkElements are
    ''' skipped.
    ''' </summary>
    Private Shared Sub NormalizeContextMenuSeparators(menu As ContextMenu)
        Dim hasPreviousVisibleElement = False
        Dim pendingSeparator As Separator = Nothing
        For Each element In menu.Items.OfType(Of FrameworkElement)()
            Dim separator = TryCast(element, Separator)
            If separator IsNot Nothing Then
                ' A separator stays eligible if it was visible or has no name; a named separator
                ' that was already collapsed stays hidden.
                Dim models = separator.Visibility = Visibility.Visible OrElse String.IsNullOrEmpty(separator.Name)
                separator.Visibility = Visibility.Collapsed
                If models AndAlso hasPreviousVisibleElement AndAlso pendingSeparator Is Nothing Then pendingSeparator = separator
            ElseIf element.Visibility = Visibility.Visible Then
                If pendingSeparator IsNot Nothing Then pendingSeparator.Visibility = Visibility.Visible
                pendingSeparator = Nothing
                hasPreviousVisibleElement = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the four parent menus (inside/outside, deactivate/activate). The header key is an
    ''' optional "Activate" followed by "Inside" or "Outside", so ctxActivarFuera gets
    ''' "ActivateOutside". Clearing the items first prevents duplicate children when this runs
    ''' again.
    ''' </summary>
    Private Sub InitializeUnitDeactivationMenus()
        Dim menus = {(ctxDesactivarDentro, True, False),
                     (ctxDesactivarFuera, False, False),
                     (ctxActivarDentro, True, True),
                     (ctxActivarFuera, False, True)}
        For Each item In menus
            Dim inside = item.Item2, activate = item.Item3
            Dim parent = item.Item1
            parent.Header = ClosedLineUnitDeactivation.T((If(activate, "Activate", "")) & (If(inside, "Inside", "Outside")))
            parent.Items.Clear()
            For Each kind In {TipoEntidad.Bloque, TipoEntidad.Sondeo, TipoEntidad.Capa, TipoEntidad.Punto}
                Dim child As New MenuItem With {.Header = ClosedLineUnitDeactivation.T(kind.ToString())}
                ' kind, inside and activate are fresh variables on each iteration, so each child's
                ' handler keeps its own combination.
                AddHandler child.Click, Sub() DeactivateSelectedLineUnits(kind, inside, activate)
                parent.Items.Add(child)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs only when CanClipSelectedClosedLine allows it, and reads the group index from the
    ''' single selected node. A Nothing command means nothing would change, so an information box is
    ''' shown and no command runs.
    ''' </summary>
    Private Sub DeactivateSelectedLineUnits(kind As TipoEntidad, inside As Boolean, Optional activate As Boolean = False)
        If Not CanClipSelectedClosedLine() Then Return
        Dim previousCursor = Mouse.OverrideCursor
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim command = ClosedLineUnitDeactivation.BuildCommand(_proyecto, SelectedNodes.Single().GroupIndex, kind, inside, activate)
            If command Is Nothing Then
                MessageBox.Show(Window.GetWindow(Me), ClosedLineUnitDeactivation.T("NoChanges"),
                                ClosedLineUnitDeactivation.T((If(activate, "Activate", "")) & (If(inside, "Inside", "Outside"))),
                                MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            _proyecto.EjecutarComando(command)
            ' Rebuilding with Nothing and -1 requests no particular selection after the command.
            RebuildTreeFromProyecto(Nothing, -1)
            MarkView3DForRefresh()
            _frm?.RefrescarDibujo()
            TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
        Catch ex As ArgumentException
            ' ArgumentException messages are treated as localization keys, while other exceptions
            ' show their raw message as an error.
            MessageBox.Show(Window.GetWindow(Me), ClosedLineClipOperations.T(ex.Message),
                            ClosedLineUnitDeactivation.T(If(inside, "Inside", "Outside")), MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Exception
            MessageBox.Show(Window.GetWindow(Me), ex.Message, ClosedLineUnitDeactivation.T(If(inside, "Inside", "Outside")),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Restores the cursor that was active before, including after the early Return.
            Mouse.OverrideCursor = previousCursor
        End Try
    End Sub

    Public ReadOnly Property TreeNodesView As ICollectionView
        Get
            Return _treeNodesView
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when the value is unchanged; otherwise it pushes the flag to every node in the
    ''' tree.
    ''' </summary>
    Public Sub SetShowActiveInTree(showActive As Boolean)
        If _showActiveInTree = showActive Then Return
        _showActiveInTree = showActive
        For Each item In GetAllNodes(RootNodes)
            item.ShowActiveInTree = showActive
        Next
    End Sub

    ''' <summary>
    ''' Forwards to View3D and re-renders triangles only while the 3D view is visible; FillEnabled
    ''' below follows the same pattern.
    ''' </summary>
    Public Property EdgeSameAsFill As Boolean
        Get
            Return View3D.EdgeSameAsFill
        End Get
        Set(value As Boolean)
            View3D.EdgeSameAsFill = value
            If View3D.Visibility = Visibility.Visible Then View3D.RefrescarTriangulos3D()
        End Set
    End Property

    Public Sub SetRasterTextureSourceAction(action As RasterTextureSourceAction)
        _rasterTextureSourceAction = action
    End Sub

    ''' <summary>
    ''' A missing node or an inactive node is not editable.
    ''' </summary>
    Private Shared Function IsNodeEditable(node As NodeVM) As Boolean
        Return node IsNot Nothing AndAlso node.IsActive
    End Function
    Public Property FillEnabled As Boolean
        Get
            Return View3D.FillEnabled
        End Get
        Set(value As Boolean)
            View3D.FillEnabled = value
            If View3D.Visibility = Visibility.Visible Then View3D.RefrescarTriangulos3D()
        End Set
    End Property

    ''' <summary>
    ''' Refreshes immediately when the 3D view is visible and clears the pending flag; otherwise it
    ''' sets _view3DNeedsRefresh so the refresh can be done later.
    ''' </summary>
    Public Sub MarkView3DForRefresh()
        If View3D.Visibility = Visibility.Visible Then View3D.RefreshProjectGeometry(False) : _view3DNeedsRefresh = False Else _view3DNeedsRefresh = True
    End Sub

    Private Function TranslateDrawView(key As String) As String
        Return LocalizationService.T("DrawViewWinForms", key)
    End Function

    ''' <summary>
    ''' Integer, Single and Double fields count as numeric; Nothing counts as non-numeric.
    ''' </summary>
    Private Shared Function IsNumericBlockField(field As BlockFieldDef) As Boolean
        Return field IsNot Nothing AndAlso
               (field.DataType = BlockFieldType.Integer OrElse
                field.DataType = BlockFieldType.Single OrElse
                field.DataType = BlockFieldType.Double)
    End Function

    ''' <summary>
    ''' Matches the field name exactly (ordinal, case-sensitive); a missing group, a missing field
    ''' list or a blank name returns Nothing.
    ''' </summary>
    Private Function GetBlockField(group As BlockGroup, fieldName As String) As BlockFieldDef
        If group Is Nothing OrElse group.Fields Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then Return Nothing
        Return group.Fields.FirstOrDefault(Function(field) String.Equals(field.Name, fieldName, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Clones each layer and skips Nothing entries; a Nothing source gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Private Shared Function CloneTextureLayers(source As IEnumerable(Of TriangleTextureLayer)) As List(Of TriangleTextureLayer)
        Dim cloned As New List(Of TriangleTextureLayer)()
        If source Is Nothing Then Return cloned
        For Each layer As TriangleTextureLayer In source
            If layer IsNot Nothing Then cloned.Add(layer.Clone())
        Next
        Return cloned
    End Function

    ''' <summary>
    ''' Keeps numeric legends for numeric fields and the rest for other fields, removes duplicates
    ''' by trimmed name ignoring case (the first one wins), and sorts by name. Any exception while
    ''' loading yields an empty list.
    ''' </summary>
    Private Function GetBlockLegendPreviews(group As BlockGroup, fieldName As String) As List(Of LegendPreviewData)
        Dim previews As New List(Of LegendPreviewData)()
        Dim field = GetBlockField(group, fieldName)
        If field Is Nothing Then Return previews

        Dim expectNumericRange = IsNumericBlockField(field)
        Try
            Return LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath) _
                 .Where(Function(r) r.IsNumeric = expectNumericRange) _
                 .GroupBy(Function(r) r.Name.Trim(), StringComparer.OrdinalIgnoreCase) _
                 .Select(Function(grouping) grouping.First()) _
                 .OrderBy(Function(r) r.Name, StringComparer.CurrentCultureIgnoreCase) _
                 .ToList()
        Catch
            Return previews
        End Try
    End Function

    ''' <summary>
    ''' TypeOf also matches derived types, so subclasses of these exceptions, such as
    ''' ArgumentNullException, are classified as the data source being unavailable.
    ''' </summary>
    Private Shared Function IsBlockDataSourceUnavailable(ex As Exception) As Boolean
        Return TypeOf ex Is DbException OrElse TypeOf ex Is IOException OrElse
               TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is TimeoutException OrElse
               TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
    End Function

    ''' <summary>
    ''' Maps each block's (Idx, Idy, Idz) to its offset within the group's run in manager.Blocks.
    ''' For example, firstIndex 100 and blockCount 3 map blocks 100..102 to 0..2. A block from
    ''' another group or a repeated key throws InvalidDataException; a blockCount of 0 gives an
    ''' empty dictionary.
    ''' </summary>
    Private Shared Function BuildBlockLogicalIndex(manager As BlockManager, groupIndex As Integer,
                                                   firstIndex As Integer, blockCount As Integer) As Dictionary(Of BlockLogicalKey, Integer)
        Dim values As New Dictionary(Of BlockLogicalKey, Integer)(blockCount)
        For i = 0 To blockCount - 1
            Dim block = manager.Blocks(firstIndex + i)
            If block.GroupIndex <> groupIndex Then Throw New InvalidDataException("Los bloques del grupo no son contiguos.")
            Dim key As New BlockLogicalKey(block.Idx, block.Idy, block.Idz)
            If values.ContainsKey(key) Then Throw New InvalidDataException("El grupo contiene índices de bloque duplicados.")
            values.Add(key, i)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Add and Remove report whether membership actually changed, so node properties are refreshed
    ''' only on a real transition and repeated calls with the same state do nothing.
    ''' </summary>
    Private Sub SetTriangleGroupUpdating(groupIndex As Integer, updating As Boolean)
        Dim changed As Boolean = If(updating, _triangleGroupsUpdating.Add(groupIndex), _triangleGroupsUpdating.Remove(groupIndex))

        If changed Then
            RefreshNodeProperties(TipoEntidad.Triangulo, groupIndex)
        End If
    End Sub

End Class
