' Handles drillhole groups in the drawing view: context-menu commands, property-grid editors and
' the spreading of edited catalogue data into the loaded groups. The catalogue command opens a
' dialog whose callback, ApplySondeoCatalogMetadata, rewrites the lithology, zone or assay-field
' metadata of every non-deleted group that reads the same deposit, then refreshes the project
' tree, 2D and 3D once. Each property editor builds a PropVM whose apply delegate re-checks the
' group index when it runs, because the grid may call it after the group list has changed. Zone
' edits are also deferred through the dispatcher and dropped if the group at that index is no
' longer the same object.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports GarmeRen
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Common
Imports RMFreeCore.Models
Imports System.Text.RegularExpressions
Imports RMFreeForms

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Draft rows are keyed by the snapshot's key column and matched to groups through
    ''' SameCatalogSource. Lithology drafts apply only to groups whose legend table, "idlitologia"
    ''' when unset, equals the snapshot table without regard to case. Element drafts work the same
    ''' way with "elementos". Zone drafts apply to every matching group whatever the table. The
    ''' views are refreshed once at the end, and only if some group was updated.
    ''' </summary>
    Friend Sub ApplySondeoCatalogMetadata(source As SondeoDataSourceContext, snapshot As SondeoCatalogSnapshot)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return

        ' A key value repeated in the draft makes ToDictionary throw, and so does a null key in
        ' Convert.ToInt32, before any group is touched.
        Dim draft As Dictionary(Of Integer, DataRow) = snapshot.Draft.Rows.Cast(Of DataRow)().ToDictionary(Function(row) Convert.ToInt32(row(snapshot.Key)))
        ' Returns "" when the column is absent or null, so an optional column missing from the
        ' table clears the target text instead of failing.
        Dim textAt = Function(row As DataRow, field As String) As String
                         Return If(row.Table.Columns.Contains(field) AndAlso Not row.IsNull(field), Convert.ToString(row(field)), "")
                     End Function
        Dim changed = False
        For groupIndex = 0 To _proyecto.Sondeos.Groups.Count - 1
            Dim group = _proyecto.Sondeos.Groups(groupIndex)
            Dim groupSource = TryCast(group.DataSourceContext, SondeoDataSourceContext)
            ' Deleted groups and groups that read another deposit keep their current metadata.
            If group.Deleted OrElse Not SameCatalogSource(groupSource, source) Then Continue For

            If snapshot.Kind = SondeoCatalogKind.Lithologies Then
                Dim tableName = If(String.IsNullOrWhiteSpace(groupSource.LithologyLegendTable), "idlitologia", groupSource.LithologyLegendTable)
                If Not tableName.Equals(snapshot.TableName, StringComparison.OrdinalIgnoreCase) Then Continue For

                changed = True
                ' The catalogue is rebuilt entirely from the draft, so an id removed in the dialog
                ' also disappears from the group's catalogue.
                group.LithologyCatalog = draft _
                    .Select(Function(item) New SondeoLithologyDefinition With {.Id = item.Key, .Name = textAt(item.Value, "lito"), .Description = textAt(item.Value, "descripcion"), .ColorArgb = textAt(item.Value, "colores")}) _
                    .ToList()
                Dim definitions = group.LithologyCatalog.ToDictionary(Function(d) d.Id)
                For Each hole In _proyecto.Sondeos.GetSondeosOfGroup(groupIndex)
                    For Each lithology In hole.Lithologias
                        Dim definition As SondeoLithologyDefinition = Nothing
                        ' A lithology interval whose id is no longer in the catalogue keeps its
                        ' previous name, description and colour.
                        If Not definitions.TryGetValue(lithology.IdItem, definition) Then Continue For
                        lithology.Valor = definition.Name
                        lithology.Descripcion = definition.Description
                        lithology.ColorArgb = definition.ColorArgb
                    Next
                Next
            ElseIf snapshot.Kind = SondeoCatalogKind.Zones Then
                changed = True
                ' Maps each old zone name to its new name, without regard to case. It must be
                ' built before ZoneCatalog is replaced, because it reads the old names. Example:
                ' old zone 4 "Oxide", draft row 4 now "Oxidized", so a selected "oxide" becomes
                ' "Oxidized".
                Dim descriptions = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each zone In group.ZoneCatalog
                    ' If two old zones share a name, the later one's new name wins.
                    If draft.ContainsKey(zone.Id) Then descriptions(zone.Name) = textAt(draft(zone.Id), snapshot.Name)
                Next
                ' Selected names with no entry in the map stay as they are.
                group.SelectedZones = group.SelectedZones.Select(Function(zoneName) If(descriptions.ContainsKey(zoneName), descriptions(zoneName), zoneName)).ToList()
                group.ZoneCatalog = draft.Select(Function(item) New SondeoZoneDefinition With {.Id = item.Key, .Name = textAt(item.Value, snapshot.Name)}).ToList()
                For Each hole In _proyecto.Sondeos.GetSondeosOfGroup(groupIndex)
                    For Each zone In hole.Zonas
                        If draft.ContainsKey(zone.IdItem) Then
                            ' The zone value comes from the snapshot's name column, and the
                            ' description always comes from "descripcion".
                            zone.Valor = textAt(draft(zone.IdItem), snapshot.Name)
                            zone.Descripcion = textAt(draft(zone.IdItem), "descripcion")
                        End If
                    Next
                Next
            ElseIf snapshot.Kind = SondeoCatalogKind.Elements Then
                Dim tableName = If(String.IsNullOrWhiteSpace(groupSource.AssayFieldsTable), "elementos", groupSource.AssayFieldsTable)
                If Not tableName.Equals(snapshot.TableName, StringComparison.OrdinalIgnoreCase) Then Continue For

                changed = True
                ' Called before RightAssayDisplay and LeftAssayDisplay are dereferenced further
                ' down in this loop.
                group.EnsureAssayDisplaySettings()
                For Each fieldDef In group.AssayFields
                    Dim catalogId = fieldDef.SourceElementId
                    If Not catalogId.HasValue Then
                        ' Without a stored element id, a column named like "Elemento 12" gives id
                        ' 12. Fields matching neither way are left unchanged.
                        Dim match = Regex.Match(If(fieldDef.SourceColumnName, ""), "(?i)^elemento\s+(\d+)$")
                        If match.Success Then catalogId = Integer.Parse(match.Groups(1).Value)
                    End If
                    If Not catalogId.HasValue OrElse Not draft.ContainsKey(catalogId.Value) Then Continue For
                    Dim row = draft(catalogId.Value)
                    ' The old name is kept so that colour fields and display settings that refer
                    ' to the field by name follow the rename. Example: renaming "Cu" to "Copper"
                    ' turns a ColorFieldName1 of "Cu" into "Copper".
                    Dim previousName = fieldDef.Name
                    Dim currentName = textAt(row, snapshot.Name)
                    fieldDef.Name = currentName
                    fieldDef.Unit = textAt(row, "unidad")
                    ' The legend name changes only when the draft has a "colores" column. Without
                    ' it the previous default legend stays, whereas Unit is cleared by textAt.
                    If row.Table.Columns.Contains("colores") Then
                        Dim legendName = If(row.IsNull("colores"), "", Convert.ToString(row("colores"))).Trim()
                        fieldDef.DefaultLegendName = legendName
                    End If
                    If group.ColorFieldName1 = previousName Then group.ColorFieldName1 = currentName
                    If group.ColorFieldName2 = previousName Then group.ColorFieldName2 = currentName
                    If group.RightAssayDisplay.FieldName = previousName Then group.RightAssayDisplay.FieldName = currentName
                    If group.LeftAssayDisplay.FieldName = previousName Then group.LeftAssayDisplay.FieldName = currentName

                    ' When the element catalog changes, repaint the existing samples of this field.
                    Dim legendFileName = MelviLor.SondeoSampleLegendResolver.GetLegendName(group, fieldDef)
                    ' A blank legend name passes Nothing to the colour resolver together with the
                    ' group colour.
                    Dim legend = If(String.IsNullOrWhiteSpace(legendFileName), Nothing,
                                    LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, legendFileName))
                    ' Assay values refer to their field by position, so this index selects which
                    ' sample values get a new colour.
                    Dim fieldIndex = group.AssayFields.IndexOf(fieldDef)
                    For Each hole In _proyecto.Sondeos.GetSondeosOfGroup(groupIndex)
                        For Each interval In hole.Assays
                            For Each value In interval.Valores
                                If value Is Nothing OrElse value.FieldIndex <> fieldIndex Then Continue For
                                value.ColorArgb = MelviLor.SondeoAssayColorResolver.ResolveColor(
                                    value.Value, legend, group.ColorArgb)
                            Next
                        Next
                    Next
                Next
            End If
        Next

        ' Marks the project as modified, then rebuilds the tree and properties, redraws 2D and
        ' flags 3D, once for all groups touched.
        If changed Then
            _proyecto.NotifyProyectoModificado()
            RefreshProjectInterface()
            Refresh2DAfterGeometryChange()
            MarkView3DForRefresh()
        End If
    End Sub

    Private Sub CtxSondeoGridPlanning_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If _proyecto Is Nothing Then Return
        Dim selection = SelectedNodes.ToList()
        ' Works only with exactly one selected node, and that node must be a drillhole group.
        If selection.Count <> 1 OrElse selection(0).Tipo <> TipoEntidad.Sondeo Then Return
        Dim owner = Window.GetWindow(Me)
        ' The owner handle is zero when the control is not hosted in a window.
        Dim handle = If(owner Is Nothing, IntPtr.Zero, (New System.Windows.Interop.WindowInteropHelper(owner)).Handle)
        _proyecto.ShowSondeoGridPlanning(selection(0).GroupIndex, handle)
    End Sub

    ''' <summary>
    ''' The options map onto two flags: 0 sets neither, 1 sets NamesAtStart and 2 sets
    ''' NamesAtBothEnds. When reading, NamesAtBothEnds is checked first, so a group with both flags
    ''' set shows 2.
    ''' </summary>
    Private Sub AddSondeoNamePositionProperty(properties As List(Of PropVM), index As Integer, group As SondeoGroup)
        Dim p As New PropVM With {.Name = TranslateDrawView("Property.SondeoNamePosition"), .IsSelectionEditor = True, .IsEnabled = group.Active}
        p.Options.Add(New PropOptionVM With {.Value = 0, .DisplayName = TranslateDrawView("SondeoNamePosition.End")})
        p.Options.Add(New PropOptionVM With {.Value = 1, .DisplayName = TranslateDrawView("SondeoNamePosition.Start")})
        p.Options.Add(New PropOptionVM With {.Value = 2, .DisplayName = TranslateDrawView("SondeoNamePosition.Both")})
        p.SelectedIntegerValue = If(group.NamesAtBothEnds, 2, If(group.NamesAtStart, 1, 0))
        p.ApplyIntegerToModel = Sub(value As Integer)
                                    ' Only the index range is checked here, not that the group at
                                    ' the index is still the same object.
                                    If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count Then Return
                                    ' Both flags are written on every apply, so at most one of
                                    ' them stays true.
                                    _proyecto.Sondeos.Groups(index).NamesAtStart = (value = 1)
                                    _proyecto.Sondeos.Groups(index).NamesAtBothEnds = (value = 2)
                                    _proyecto.NotifyProyectoModificado()
                                    RefreshProjectInterface()
                                    Refresh2DAfterGeometryChange()
                                    MarkView3DForRefresh()
                                End Sub
        properties.Add(p)
    End Sub

    Private Sub CtxSondeoSearch_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        Dim selection = SelectedNodes.ToArray()
        If selection.Length <> 1 OrElse selection(0).Tipo <> TipoEntidad.Sondeo Then Return
        Dim groupIndex = selection(0).GroupIndex
        ' Stops for an out-of-range or deleted group, so the dialog only ever lists the holes of a
        ' live group.
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count OrElse _proyecto.Sondeos.Groups(groupIndex).Deleted Then Return

        Dim holes = _proyecto.Sondeos.GetSondeosOfGroup(groupIndex).ToArray()
        Dim dialog = CreateSondeoSearchDialog(holes)
        dialog.Owner = Window.GetWindow(Me)
        ' Copies the view's theme brushes into the dialog so it matches the current theme. A key
        ' that cannot be found is skipped.
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            Dim color = TryFindResource(key)
            If color IsNot Nothing Then dialog.Resources(key) = color
        Next
        dialog.ShowDialog()
    End Sub
    ' Factory para mantener el contexto operativo (proyecto + locate) sin
    ' exponerlo en el XAML.
    Private Function CreateSondeoSearchDialog(holes As IEnumerable(Of Sondeo)) As SondeoSearchWindow
        ' The project is captured now, so closing the dialog clears the mark on the project that
        ' was open when the dialog was created, even if _proyecto has changed since.
        Dim proyecto = _proyecto
        ' A new object per dialog gives each dialog its own mark owner, which is passed both to
        ' every locate and to the clear on close.
        Dim markOwner As New Object()
        Dim dialog As New SondeoSearchWindow(holes, Sub(selectedHole) LocateSondeo(selectedHole, markOwner))
        AddHandler dialog.Closed, Sub(o, a) proyecto?.ClearSondeoIntervalMark(markOwner)
        Return dialog
    End Function

    ''' <summary>Centra el canvo sobre la perforacion indicada y dibuja su flecha.</summary>
    Public Sub LocateSondeo(hole As Sondeo)
        ' Callers outside the search dialog use the view itself as mark owner.
        LocateSondeo(hole, Me)
    End Sub

    Private Sub LocateSondeo(hole As Sondeo, markOwner As Object)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse hole Is Nothing Then Return
        Dim groupIndex = hole.GroupIndex
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count OrElse
           _proyecto.Sondeos.Groups(groupIndex).Deleted Then Return

        ' The mark is set first and then read back. The points of all its paths are flattened, and
        ' the active view, 3D or 2D, is focused on them.
        _proyecto.SetSondeoSearchMark(markOwner, hole)
        Dim mark = _proyecto.SondeoIntervalMark
        Dim markedPoints = mark.Paths.SelectMany(Function(path) path).ToArray()
        If EstaEnVista3D Then
            View3D.FocusGeometryPoints(markedPoints)
        Else
            Frm.FocusBenchedSurfaceDiagnostic(markedPoints)
        End If
    End Sub

    Private Sub CtxSaveSondeoSelection_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Marked handled first so that the click does not reach parent menu handlers, even when
        ' the command then does nothing.
        e.Handled = True
        If Not CanEditSondeoCatalog() Then Return
        Try
            ' Single cannot fail here, because CanEditSondeoCatalog has already required exactly
            ' one selected drillhole node.
            Dim groupIndex = SelectedNodes.Single().GroupIndex
            Dim ids = MelviLor.SondeoNamedSelectionOperations.ActiveIds(_proyecto, groupIndex)
            Dim source = DirectCast(_proyecto.Sondeos.Groups(groupIndex).DataSourceContext, SondeoDataSourceContext)
            Dim backgroundColor = TryCast(TryFindResource("AppBackgroundBrush"), System.Windows.Media.SolidColorBrush)
            ' The dialog gets a dark look when the themed background brush has a red channel below
            ' 128.
            Using dialog As New RMFreeForms.SondeoNamedSelectionsDialog(source, backgroundColor IsNot Nothing AndAlso backgroundColor.Color.R < 128, ids)
                dialog.ShowDialog(New SondeoSetOwner((New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me))).Handle))
            End Using
        Catch ex As Exception
            ' Any failure is shown as an information box with the translated exception message,
            ' instead of leaving the handler.
            System.Windows.MessageBox.Show(Window.GetWindow(Me), RMFreeForms.SondeoNamedSelectionsDialog.T(ex.Message), RMFreeForms.SondeoNamedSelectionsDialog.T("SaveTitle"), MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Shared Function SizingText(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoSizing", key)
    End Function

    Private Function CreateSondeoCollarRadiusProperty(index As Integer, group As SondeoGroup) As PropVM
        ' Three decimals with a minimum of 0.001. The grid's value goes through
        ' ApplySondeoCollarRadius, which checks it again.
        Return New PropVM With {.Name = SizingText("CollarRadius"), .IsNumericEditor = True, .NumericDecimals = 3, .NumericMinimum = 0.001R, .NumericValue = group.CollarRadius, .ApplyNumericToModel = Sub(radius) ApplySondeoCollarRadius(index, radius)}
    End Function

    Private Sub ApplySondeoCollarRadius(index As Integer, value As Double)
        If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count Then Return
        ' A NaN, infinite, zero or negative radius is rejected, and the refresh puts the stored
        ' value back into the grid.
        If Not IsFinite(value) OrElse value <= 0 Then RefreshProjectInterface() : Return
        ' The preference is saved even when the radius is unchanged. The group is changed through
        ' GroupEditService only when the value actually differs.
        _sondeoAppearancePreferences.SaveCollarRadius(value)
        If _proyecto.Sondeos.Groups(index).CollarRadius <> value Then ProyectoGeom.GroupEditService.ChangeProperty(_proyecto, TipoEntidad.Sondeo, {index}, Function(g) DirectCast(g, SondeoGroup).CollarRadius, Sub(g, radius) DirectCast(g, SondeoGroup).CollarRadius = radius, value, SizingText("ChangeCollarRadius"))
    End Sub

    Private Sub AddSondeoAssayRadiusProperties(properties As List(Of PropVM), index As Integer, settings As SondeoAssayDisplaySettings, right As Boolean)
        ' The radius editor is listed only while a fixed radius is used. The checkbox passes
        ' Nothing for the radius, and the radius editor passes Nothing for the flag.
        Dim fixedProperty As New PropVM With {.Name = SizingText(If(right, "RightFixed", "LeftFixed")), .IsBooleanEditor = True, .BoolValue = settings.UseFixedRadius, .ApplyBooleanToModel = Sub(fixed) ApplySondeoAssayRadius(index, right, fixed, Nothing)}
        properties.Add(fixedProperty)
        If settings.UseFixedRadius Then properties.Add(New PropVM With {.Name = SizingText(If(right, "RightRadius", "LeftRadius")), .IsNumericEditor = True, .NumericDecimals = 3, .NumericMinimum = 0.001R, .NumericValue = settings.FixedRadius, .ApplyNumericToModel = Sub(radius) ApplySondeoAssayRadius(index, right, Nothing, radius)})
    End Sub

    ''' <summary>
    ''' Exactly one of fixed or radius is expected. The missing one is kept from the current
    ''' settings.
    ''' </summary>
    Private Sub ApplySondeoAssayRadius(index As Integer, right As Boolean, fixed As Boolean?, radius As Double?)
        If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count Then Return
        If radius.HasValue AndAlso (Not IsFinite(radius.Value) OrElse radius.Value <= 0) Then RefreshProjectInterface() : Return
        Dim group = _proyecto.Sondeos.Groups(index)
        group.EnsureAssayDisplaySettings()
        Dim current = If(right, group.RightAssayDisplay, group.LeftAssayDisplay)
        ' Editing a clone leaves the current settings intact for the comparison below, and the
        ' whole settings object is then replaced through the edit service. Example: switching
        ' UseFixedRadius from false to true with the radius unchanged makes the objects differ and
        ' produces one change.
        Dim updated = current.Clone()
        If fixed.HasValue Then updated.UseFixedRadius = fixed.Value
        If radius.HasValue Then updated.FixedRadius = radius.Value
        If current.UseFixedRadius <> updated.UseFixedRadius OrElse current.FixedRadius <> updated.FixedRadius Then
            ProyectoGeom.GroupEditService.ChangeProperty(_proyecto, TipoEntidad.Sondeo, {index},
                Function(g) If(right, DirectCast(g, SondeoGroup).RightAssayDisplay, DirectCast(g, SondeoGroup).LeftAssayDisplay),
                Sub(g, settings)
                    If right Then
                        DirectCast(g, SondeoGroup).RightAssayDisplay = settings
                    Else
                        DirectCast(g, SondeoGroup).LeftAssayDisplay = settings
                    End If
                End Sub, updated, SizingText("ChangeAssayRadius"))
        End If
    End Sub

    Private Shared Function ZoneText(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoZones", key)
    End Function

    ''' <summary>
    ''' Option values are 0 for None, 1 for All, and 2 plus i for zone i. Example: with zones
    ''' ["A","B"] and a Selected group whose first selected zone is "b", the editor shows 3. Only
    ''' the first selected zone is considered.
    ''' </summary>
    Private Sub AddSondeoZoneProperties(properties As List(Of PropVM), index As Integer, group As SondeoGroup)
        Dim zoneNames = SondeoZoneDisplay.Available(_proyecto.Sondeos.GetSondeosOfGroup(index), group)
        Dim configuredZone = New HashSet(Of String)(If(group.SelectedZones, New List(Of String)()).Take(1), StringComparer.OrdinalIgnoreCase)
        Dim intersection = If(group.ZoneSelection = SondeoZoneSelection.All, 1, 0)
        Dim p As New PropVM With {.Name = ZoneText("Intersections"), .IsSelectionEditor = True}
        p.Options.Add(New PropOptionVM With {.Value = 0, .DisplayName = ZoneText("None")})
        p.Options.Add(New PropOptionVM With {.Value = 1, .DisplayName = ZoneText("All")})
        For i = 0 To zoneNames.Length - 1
            p.Options.Add(New PropOptionVM With {.Value = i + 2, .DisplayName = zoneNames(i)})
            If group.ZoneSelection = SondeoZoneSelection.Selected AndAlso configuredZone.Count = 1 AndAlso configuredZone.Contains(zoneNames(i)) Then intersection = i + 2
        Next
        p.SelectedIntegerValue = intersection
        p.ApplyIntegerToModel = Sub(value)
                                    ' The group must still sit at this index as the same object,
                                    ' or the request is treated as stale and the grid is simply
                                    ' rebuilt.
                                    If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count OrElse Not ReferenceEquals(_proyecto.Sondeos.Groups(index), group) Then
                                        RefreshProjectInterface()
                                        Return
                                    End If

                                    Dim selection As SondeoZoneSelection
                                    Dim zoneIndex As Integer
                                    ' None is never applied. Choosing it only refreshes the grid
                                    ' back to the stored choice.
                                    If value <= 0 Then
                                        ' Already displayed options cannot be removed in this editor;
                                        ' a stale notification must restore the current value.
                                        RefreshProjectInterface()
                                        Return
                                    ElseIf value = 1 Then
                                        selection = SondeoZoneSelection.All
                                        zoneIndex = 0
                                    Else
                                        selection = SondeoZoneSelection.Selected
                                        zoneIndex = value - 2
                                    End If

                                    ' AndAlso binds tighter than OrElse. A change is queued when
                                    ' the mode differs, or when Selected is asked for and the
                                    ' stored single zone is not the chosen one.
                                    If group.ZoneSelection <> selection OrElse selection = SondeoZoneSelection.Selected AndAlso
                                   (zoneNames.Length = 0 OrElse zoneIndex >= zoneNames.Length OrElse
                                    group.SelectedZones.Count <> 1 OrElse
                                    Not group.SelectedZones(0).Equals(zoneNames(zoneIndex), StringComparison.OrdinalIgnoreCase)) Then
                                        QueueSondeoZoneEdit(index, group, Sub()
                                                                              If selection = SondeoZoneSelection.All Then
                                                                                  ' All keeps a copy of the current selected zones, so
                                                                                  ' they are still there if a zone is chosen again
                                                                                  ' later.
                                                                                  ChangeSondeoZoneChoice(index, SondeoZoneSelection.All, Enumerable.ToList(group.SelectedZones))
                                                                              Else
                                                                                  ChangeSondeoZoneChoice(index, SondeoZoneSelection.Selected, New List(Of String) From {zoneNames(zoneIndex)})
                                                                              End If
                                                                          End Sub)
                                    End If
                                End Sub
        properties.Add(p)

        Dim zoneNamesProperty As New PropVM With {.Name = ZoneText("Names"), .IsBooleanEditor = True, .BoolValue = group.DrawZoneNames}
        zoneNamesProperty.ApplyBooleanToModel = Sub(value)
                                                    If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count OrElse Not ReferenceEquals(_proyecto.Sondeos.Groups(index), group) Then
                                                        RefreshProjectInterface()
                                                        Return
                                                    End If

                                                    ' A request equal to the stored value is not
                                                    ' applied. The refresh just redraws the checkbox.
                                                    If value = group.DrawZoneNames Then
                                                        ' A metadata side effect (for example leaving edit mode) can
                                                        ' create a stale request. Do not invert the current value.
                                                        RefreshProjectInterface()
                                                        Return
                                                    End If

                                                    ' The flag is set to the requested value; it is only
                                                    ' reached when the request differs from the current
                                                    ' state.
                                                    QueueSondeoZoneEdit(index, group, Sub()
                                                                                          ApplySondeoBooleanProperty(index, Function(g) g.DrawZoneNames, Sub(g, v) g.DrawZoneNames = v, value, "Command.ChangeSondeoZoneNames")
                                                                                      End Sub)
                                                End Sub
        properties.Add(zoneNamesProperty)

        If zoneNames.Length = 0 Then
            ' A status line is added when the group's holes offer no zone names, and the only
            ' choices left are None and All.
            properties.Add(New PropVM With {.Name = ZoneText("NoZones"), .IsStatusMessage = True})
        End If
    End Sub

    Private Sub QueueSondeoZoneEdit(index As Integer, expected As SondeoGroup, edit As Action)
        ' Background priority runs the edit after the current property-grid event has finished.
        ' The group check is repeated at that time, because the list may have changed in between.
        Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub()
                                   If _proyecto Is Nothing OrElse index < 0 OrElse index >= _proyecto.Sondeos.Groups.Count OrElse
                                  Not ReferenceEquals(_proyecto.Sondeos.Groups(index), expected) Then
                                       ' The request predates a structural edit. Rebuild the
                                       ' properties from current metadata without altering geometry.
                                       RefreshProjectInterface()
                                       Return
                                   End If

                                   edit()
                               End Sub))
    End Sub

    ''' <summary>
    ''' A saved sample control changes the assay fields a database offers: the properties of the
    ''' drillhole groups read from that source are rebuilt.
    ''' </summary>
    Friend Sub ApplySondeoSampleControl(source As SondeoDataSourceContext, snapshot As SondeoSampleControlSnapshot)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        ' Nothing is rebuilt unless at least one non-deleted group reads the same deposit.
        If _proyecto.Sondeos.Groups.Any(Function(g) Not g.Deleted AndAlso SameCatalogSource(TryCast(g.DataSourceContext, SondeoDataSourceContext), source)) Then RefreshProjectInterface()
    End Sub

    ''' <summary>Two drillhole sources share a catalogue when they read the same deposit.</summary>
    Private Shared Function SameCatalogSource(a As SondeoDataSourceContext, b As SondeoDataSourceContext) As Boolean
        ' A missing context or deposit never matches, not even another missing one. Name and
        ' FileAccess are compared without regard to case, BdGeodata with case, and TipoBd and
        ' IdConnection by equality.
        If a?.Deposit Is Nothing OrElse b?.Deposit Is Nothing Then Return False
        Return a.Deposit.TipoBd = b.Deposit.TipoBd AndAlso
               String.Equals(a.Deposit.Nombre, b.Deposit.Nombre, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(a.Deposit.FileAccess, b.Deposit.FileAccess, StringComparison.OrdinalIgnoreCase) AndAlso
               a.Deposit.IdConnection = b.Deposit.IdConnection AndAlso
               String.Equals(a.Deposit.BdGeodata, b.Deposit.BdGeodata, StringComparison.Ordinal)
    End Function

    ''' <summary>The single selected drillhole group's source, when it can be read and edited.</summary>
    Private Function SelectedSondeoCatalogSource() As SondeoDataSourceContext
        Dim nodes = SelectedNodes.ToArray()
        ' Requires a live project and exactly one selected drillhole node.
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse nodes.Length <> 1 OrElse nodes(0).Tipo <> TipoEntidad.Sondeo Then Return Nothing
        If nodes(0).GroupIndex < 0 OrElse nodes(0).GroupIndex >= _proyecto.Sondeos.Groups.Count Then Return Nothing
        Dim source = TryCast(_proyecto.Sondeos.Groups(nodes(0).GroupIndex).DataSourceContext, SondeoDataSourceContext)
        ' Sources reported unavailable are excluded, which hides and blocks the catalogue and
        ' saved-selection commands.
        If source Is Nothing OrElse SondeoSourceAvailability.IsUnavailable(source) Then Return Nothing
        Return source
    End Function

    Private Function CanEditSondeoCatalog() As Boolean
        Return SelectedSondeoCatalogSource() IsNot Nothing
    End Function

    ''' <summary>
    ''' The catalogue submenu offers one editor per catalogue kind: its first items are labelled
    ''' and tagged with the kinds, the rest are hidden.
    ''' </summary>
    Private Sub UpdateSondeoCatalogMenu()
        ' The menu items are paired with the enum values in order. For example, with three kinds
        ' and five menu items, items 0 to 2 get tags and headers, and items 3 and 4 are hidden.
        Dim kinds = DirectCast([Enum].GetValues(GetType(SondeoCatalogKind)), SondeoCatalogKind())
        Dim items = ctxSondeoCatalogs.Items.OfType(Of System.Windows.Controls.MenuItem)().ToArray()
        For i = 0 To items.Length - 1
            If i < kinds.Length Then
                items(i).Tag = kinds(i)
                items(i).Header = SondeoCatalogDialog.T(kinds(i).ToString())
            End If
            SetMenuItemVisible(items(i), i < kinds.Length)
        Next
        ' Every separator in the submenu is collapsed, whatever its position.
        For Each separator In ctxSondeoCatalogs.Items.OfType(Of System.Windows.Controls.Separator)()
            separator.Visibility = Visibility.Collapsed
        Next
        ' The whole submenu is hidden when the selection has no editable source.
        SetMenuItemVisible(ctxSondeoCatalogs, CanEditSondeoCatalog())
    End Sub

    Private Sub CtxSondeoCatalog_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim source = SelectedSondeoCatalogSource()
        Dim item = TryCast(sender, System.Windows.Controls.MenuItem)
        ' The catalogue kind comes from the Tag set by UpdateSondeoCatalogMenu, and an untagged
        ' item does nothing.
        If source Is Nothing OrElse item Is Nothing OrElse Not TypeOf item.Tag Is SondeoCatalogKind Then Return
        ' The saved snapshot is applied with the same source the dialog edited, so the change
        ' reaches every group that shares its deposit.
        Dim dialog As New SondeoCatalogDialog(source, DirectCast(item.Tag, SondeoCatalogKind),
                                              Sub(snapshot) ApplySondeoCatalogMetadata(source, snapshot)) With {.Owner = Window.GetWindow(Me)}
        dialog.ShowDialog()
    End Sub

    ''' <summary>The lithology colours of a drillhole group whose source is unavailable, edited in the project.</summary>
    Private Sub CtxLocalLithologyColors_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim nodes = SelectedNodes.ToArray()
        ' Runs only when LocalLithologyColorOperations reports local colours as available for the
        ' single selected group.
        If nodes.Length <> 1 OrElse nodes(0).Tipo <> TipoEntidad.Sondeo OrElse Not LocalLithologyColorOperations.Available(_proyecto, nodes(0).GroupIndex) Then Return
        Dim dialog As New LocalLithologyColorsDialog(_proyecto, nodes(0).GroupIndex,
                                                     Sub()
                                                         ' After each change the dialog reports, the tree is
                                                         ' rebuilt, 2D is redrawn and 3D is flagged. The
                                                         ' project is not marked as modified here.
                                                         RefreshProjectInterface()
                                                         Refresh2DAfterGeometryChange()
                                                         MarkView3DForRefresh()
                                                     End Sub) With {.Owner = Window.GetWindow(Me)}
        dialog.ShowDialog()
    End Sub

End Class
