' Builds and applies per-group colour values for block models, and handles several tree, toolbar
' and property-editor actions of the drawing view. LoadStoredBlockColourCache reads each block's
' field value into a BlockColourCache, with SetBlockColourCacheValue normalising each slot and
' tracking a numeric minimum and maximum. ApplyBlockColourCache copies that cache back onto the
' blocks, and RecolourBlockGroup turns the stored values into colours through a legend.
' Mouse-wheel edits of numeric properties share _numericWheelProperty and
' _numericWheelCommitTimer, so several wheel steps are committed together once the wheel stops.
' The remaining handlers set localized texts, expand or collapse tree roots, and show or hide
' filtered groups through edit commands.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports RMFreeCore.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo
Imports GarmeRen
Imports RMFreeForms
Imports RMFreeCore.Localization
Imports WpfRecMin.PitOptimizationText
Imports QuavaRex.PitOptimization

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fills one slot of the three parallel arrays, so relativeIndex is a position inside the
    ''' group, not in the whole block list. Booleans mark which slots hold data, because 0.0 and
    ''' Nothing are also valid stored values.
    ''' </summary>
    Private Shared Sub SetBlockColourCacheValue(cache As BlockColourCache, relativeIndex As Integer, rawValue As Object, numericField As Boolean)
        ' The slot is cleared first, so a null, unparsable or non-finite input leaves it empty
        ' rather than holding a value from an earlier load.
        cache.NumericValues(relativeIndex) = 0.0
        cache.TextValues(relativeIndex) = Nothing
        cache.HasValues(relativeIndex) = False

        If rawValue Is Nothing OrElse rawValue Is DBNull.Value Then Return

        If numericField Then
            Try
                Dim numericValue = If(TypeOf rawValue Is String,
                                      Double.Parse(CStr(rawValue), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture),
                                      Convert.ToDouble(rawValue, System.Globalization.CultureInfo.InvariantCulture))
                ' NaN and infinities are rejected, so such a slot counts as having no value and
                ' stays out of the minimum and maximum.
                If Not Double.IsNaN(numericValue) AndAlso Not Double.IsInfinity(numericValue) Then
                    cache.NumericValues(relativeIndex) = numericValue
                    cache.HasValues(relativeIndex) = True
                End If
            Catch
                ' When direct conversion throws, the text form is parsed with the invariant
                ' culture first, then the current one, and only then with invariant thousands
                ' separators, so "1,5" is 1.5 where the comma is the decimal separator.
                Dim inputText As String = Convert.ToString(rawValue, System.Globalization.CultureInfo.InvariantCulture)
                Dim numericValue As Double
                If Double.TryParse(inputText, Globalization.NumberStyles.Float,
                                   System.Globalization.CultureInfo.InvariantCulture, numericValue) _
                   OrElse Double.TryParse(inputText, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands,
                                          Globalization.CultureInfo.CurrentCulture, numericValue) _
                   OrElse Double.TryParse(inputText, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands,
                                          System.Globalization.CultureInfo.InvariantCulture, numericValue) Then
                    If Not Double.IsNaN(numericValue) AndAlso Not Double.IsInfinity(numericValue) Then
                        cache.NumericValues(relativeIndex) = numericValue
                        cache.HasValues(relativeIndex) = True
                    End If
                End If
            End Try
        Else
            ' Non-numeric fields keep the text formatted with the current culture, so a date or
            ' number shows as the user's locale writes it.
            cache.TextValues(relativeIndex) = Convert.ToString(rawValue, System.Globalization.CultureInfo.CurrentCulture)
            cache.HasValues(relativeIndex) = cache.TextValues(relativeIndex) IsNot Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a cache sized to the clamped group range, with MinimumValue and MaximumValue set
    ''' only from finite numeric values. Cancellation is checked once per block, so a long group can
    ''' be abandoned part way.
    ''' </summary>
    Private Function LoadStoredBlockColourCache(groupIndex As Integer,
                                                field As BlockFieldDef,
                                                cancellationToken As CancellationToken) As BlockColourCache
        Dim manager = _proyecto.Bloques
        Dim group = manager.Groups(groupIndex)
        ' The start is clamped to 0 and the count to the blocks that actually exist. For example,
        ' StartIndex 90 and Count 20 with 100 blocks gives groupCount 10.
        Dim groupStart = Math.Max(0, group.StartIndex)
        Dim groupCount = Math.Min(group.Count, manager.Blocks.Count - groupStart)
        If groupCount <= 0 Then
            Throw New InvalidOperationException("El grupo no contiene bloques.")
        End If

        Dim cache = New BlockColourCache() With {
            .NumericValues = New Double(groupCount - 1) {},
            .TextValues = New String(groupCount - 1) {},
            .HasValues = New Boolean(groupCount - 1) {}
        }
        Dim numericField = IsNumericBlockField(field)

        For i = 0 To groupCount - 1
            cancellationToken.ThrowIfCancellationRequested()
            Dim block = manager.Blocks(groupStart + i)
            ' For an IDW field in this group with a valid index but no stored value, the block is
            ' skipped and its slot stays empty. Every other block must have a readable value, or
            ' the check inside throws.
            If field.CalculationMethod <> "IDW" OrElse
               block.GroupIndex <> groupIndex OrElse
               field.Index < 0 OrElse
               (block.Values IsNot Nothing AndAlso field.Index < block.Values.Length) Then
                If block.GroupIndex <> groupIndex OrElse field.Index < 0 OrElse block.Values Is Nothing OrElse field.Index >= block.Values.Length Then
                    ' Raised when the block belongs to another group, the field index is negative,
                    ' or the values array is missing or too short for the index.
                    Throw New OperationCanceledException("No está disponible el valor del campo en el modelo ni su origen de datos.")
                End If
                SetBlockColourCacheValue(cache, i, block.Values(field.Index), numericField)
                If numericField AndAlso cache.HasValues(i) Then
                    Dim numericValue = cache.NumericValues(i)
                    ' The first stored value seeds both bounds, and later values widen them. For
                    ' example, values 3, -1 and 7 give a minimum of -1 and a maximum of 7. Blocks
                    ' without a value never touch the bounds.
                    If Not cache.HasStatistics Then
                        cache.MinimumValue = numericValue
                        cache.MaximumValue = numericValue
                        cache.HasStatistics = True
                    Else
                        cache.MinimumValue = Math.Min(cache.MinimumValue, numericValue)
                        cache.MaximumValue = Math.Max(cache.MaximumValue, numericValue)
                    End If
                End If
            End If
        Next

        Return cache
    End Function

    ''' <summary>
    ''' Writes a cache back onto the blocks of its group. It returns quietly when the project, the
    ''' blocks or the cache is missing, or when the index is out of range.
    ''' </summary>
    Private Sub ApplyBlockColourCache(groupIndex As Integer, cache As BlockColourCache)
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing OrElse cache Is Nothing Then Return
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then Return

        Dim manager = _proyecto.Bloques
        Dim group = manager.Groups(groupIndex)
        Dim groupStart = Math.Max(0, group.StartIndex)
        Dim groupCount = Math.Min(group.Count, manager.Blocks.Count - groupStart)
        ' The cache must have been built for the same clamped range; a group that grew or shrank
        ' since loading makes the slot positions meaningless.
        If cache.HasValues Is Nothing OrElse cache.HasValues.Length <> groupCount Then
            Throw New InvalidOperationException("La caché no coincide con el grupo.")
        End If

        For i = 0 To groupCount - 1
            Dim blockIndex = groupStart + i
            Dim block = manager.Blocks(blockIndex)
            block.ColorNumericValue = cache.NumericValues(i)
            block.ColorTextValue = cache.TextValues(i)
            block.HasColorValue = cache.HasValues(i)
            ' Each block is read, updated and stored back through the list indexer, so the change
            ' is kept even where indexing returns a copy.
            manager.Blocks(blockIndex) = block
        Next
    End Sub

    ''' <summary>
    ''' Works out colours for a group from its colour field and its colour legend. Nothing happens
    ''' if either name is blank, or if the field or the legend cannot be found.
    ''' </summary>
    Private Sub RecolourBlockGroup(groupIndex As Integer)
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing _
           OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then
            Return
        End If

        Dim manager = _proyecto.Bloques
        Dim group = manager.Groups(groupIndex)
        If String.IsNullOrWhiteSpace(group.ColorFieldName) _
           OrElse String.IsNullOrWhiteSpace(group.ColorLegendName) Then
            Return
        End If

        Dim field = GetBlockField(group, group.ColorFieldName)
        If field Is Nothing Then Return
        Dim legend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, group.ColorLegendName)
        If legend Is Nothing Then Return

        Dim numericField = IsNumericBlockField(field)
        ' A text field cannot be drawn with a numeric legend, so the group is left unchanged. A
        ' numeric field with a text legend still goes on and uses the numeric lookup.
        If Not numericField AndAlso legend.IsNumeric Then Return
        Dim lookup = New RMFreeCore.Models.LegendColorLookup(legend)
        Dim groupStart = Math.Max(0, group.StartIndex)
        ' The end uses the unclamped StartIndex plus Count, capped at the block count. For
        ' example, StartIndex 95 and Count 10 with 100 blocks covers indices 95 to 99.
        Dim groupEnd = Math.Min(manager.Blocks.Count, group.StartIndex + group.Count)
        For i = groupStart To groupEnd - 1
            Dim updated = MelviLor.BlockStoredColorValues.Refresh(manager.Blocks(i), group)
            ' Blocks that Refresh reports as belonging to another group are not recoloured or
            ' written back.
            If updated.GroupIndex <> groupIndex Then Continue For

            ' Blocks without a colour value get the legend's NullColor. Others are looked up by
            ' number or by text, depending on the field type.
            updated.ColorArgb = If(Not updated.HasColorValue, legend.NullColor,
                If(numericField, lookup.Numeric(updated.ColorNumericValue), lookup.Text(updated.ColorTextValue)))
            manager.Blocks(i) = updated
        Next
    End Sub

    ''' <summary>
    ''' Each wheel notch changes the value at once but defers the model commit. The value is rounded
    ''' to NumericDecimals, with negative counts treated as 0, away from zero. For example, 2.0 plus
    ''' a step of 0.5 with 0 decimals becomes 3, and the result is then clamped to the optional
    ''' minimum and maximum.
    ''' </summary>
    Private Sub NumericSliderValueTextBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim textBox = TryCast(sender, TextBox)
        Dim prop = TryCast(textBox?.DataContext, PropVM)
        If prop Is Nothing OrElse Not prop.IsEnabled OrElse Not prop.IsNumericEditor Then Return
        ' Turning the wheel over a different property first commits the pending one, so only one
        ' property is ever waiting on the timer.
        If _numericWheelProperty IsNot Nothing AndAlso Not ReferenceEquals(_numericWheelProperty, prop) Then
            CommitPendingNumericWheel()
        End If

        _numericWheelProperty = prop
        If prop.IsSliderEditor Then prop.BeginSliderEdit()
        Dim change = prop.SliderWheelChange
        ' A missing, non-finite or non-positive step falls back to 0.1, so the wheel always moves
        ' the value.
        If Double.IsNaN(change) OrElse Double.IsInfinity(change) OrElse change <= 0 Then change = 0.1
        Dim direction = If(e.Delta > 0, change, -change)
        Dim value = Math.Round(prop.NumericValue + direction, Math.Max(0, prop.NumericDecimals), MidpointRounding.AwayFromZero)
        If prop.NumericMinimum.HasValue Then value = Math.Max(prop.NumericMinimum.Value, value)
        If prop.NumericMaximum.HasValue Then value = Math.Min(prop.NumericMaximum.Value, value)
        prop.NumericValue = value

        EnsureNumericWheelCommitTimer()
        ' Stopping before starting restarts the 350 ms interval, so the commit happens only after
        ' the wheel has been still for that long.
        _numericWheelCommitTimer.Stop()
        _numericWheelCommitTimer.Start()
        ' Marking the event handled stops the routed wheel event from reaching handlers further
        ' along the route, such as a scrolling parent.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Called by the timer tick and when the wheel moves to another property. The timer is stopped
    ''' and the field cleared before committing, so a second call finds nothing pending and does not
    ''' commit twice.
    ''' </summary>
    Private Sub CommitPendingNumericWheel()
        If _numericWheelCommitTimer IsNot Nothing Then _numericWheelCommitTimer.Stop()
        Dim prop = _numericWheelProperty
        _numericWheelProperty = Nothing
        If prop Is Nothing Then Return
        ' Slider editors end the edit opened by BeginSliderEdit in the wheel handler. Other
        ' editors push the value through ApplyNumericToModel, and only when that delegate is set.
        If prop.IsSliderEditor Then
            prop.CommitSliderEdit()
        Else
            prop.ApplyNumericToModel?.Invoke(prop.NumericValue)
        End If
    End Sub

    ''' <summary>
    ''' Rounds a step up to 1, 2 or 5 times a power of ten. For example, 0.037 gives order -2,
    ''' magnitude 0.01 and normalized 3.7, so the result is 0.05; 230 gives 5 times 100, which is
    ''' 500. Invalid or non-positive input returns 0.1.
    ''' </summary>
    Private Shared Function CalculateNiceStep(rawStep As Double) As Double
        If Double.IsNaN(rawStep) OrElse Double.IsInfinity(rawStep) OrElse rawStep <= 0 Then Return 0.1
        Dim order = Math.Floor(Math.Log10(rawStep))
        Dim magnitude = Math.Pow(10.0, order)
        Dim normalized = rawStep / magnitude
        Dim factor As Double
        If normalized <= 1.0 Then
            factor = 1.0
        ElseIf normalized <= 2.0 Then
            factor = 2.0
        ElseIf normalized <= 5.0 Then
            factor = 5.0
        Else
            factor = 10.0
        End If
        Return factor * magnitude
    End Function

    Private Sub EnsureNumericWheelCommitTimer()
        If _numericWheelCommitTimer Is Nothing Then
            ' The timer is created only once, on this control's Dispatcher at Background priority,
            ' so ticks run on the UI thread and the Tick handler is attached only once.
            _numericWheelCommitTimer = New DispatcherTimer(DispatcherPriority.Background, Dispatcher)
            _numericWheelCommitTimer.Interval = TimeSpan.FromMilliseconds(350)
            AddHandler _numericWheelCommitTimer.Tick, AddressOf NumericWheelCommitTimer_Tick
        End If
    End Sub

    Private Sub NumericWheelCommitTimer_Tick(sender As Object, e As EventArgs)
        CommitPendingNumericWheel()
    End Sub

    Private Sub SetBlockGroupUpdating(groupIndex As Integer, updating As Boolean)
        ' The interface is refreshed only when Add or Remove reports a change, so marking a group
        ' twice in the same state does no extra work.
        Dim changed = If(updating, _blockGroupsUpdating.Add(groupIndex), _blockGroupsUpdating.Remove(groupIndex))
        If changed Then RefreshProjectInterface()
    End Sub

    Private Sub ApplyBlockActiveState(groupIndex As Integer, active As Boolean)
        ' Leaves early for a missing project, an out-of-range index, or a group already in the
        ' requested state, so no empty command is created.
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing OrElse
           groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count OrElse
           _proyecto.Bloques.Groups(groupIndex).Active = active Then Exit Sub
        ' The change goes through the group edit service as a named command, with a getter and
        ' setter lambda on Active, instead of writing the flag directly.
        ProyectoGeom.GroupEditService.ChangeProperty(
            Of Boolean)(_proyecto, TipoEntidad.Bloque, {groupIndex}, Function(entityGroup) entityGroup.Active, Sub(entityGroup, value) entityGroup.Active = value, active, TranslateDrawView("Command.ChangeActiveState"))
    End Sub

    ''' <summary>
    ''' Reapplies every localized header and tooltip of this view. It can run again after a language
    ''' change, because each assignment simply replaces the text. UpdateCalculationPanel and
    ''' InitializeUnitDeactivationMenus set their own texts.
    ''' </summary>
    Public Sub ApplyLocalization()
        ctxPitOptimization.Header = PitText.T("Menu")
        pitTrackingOpen.Content = PitText.T("ViewResult")
        pitTrackingCancel.Content = PitText.T("Cancel")
        pitTrackingDismiss.Content = PitText.T("Dismiss")
        UpdateCalculationPanel()
        btnMoveUp.ToolTip = TranslateDrawView("TreeToolbar.MoveUp")
        btnMoveDown.ToolTip = TranslateDrawView("TreeToolbar.MoveDown")
        btnExpandAll.ToolTip = TranslateDrawView("TreeToolbar.ExpandAll")
        btnCollapseAll.ToolTip = TranslateDrawView("TreeToolbar.CollapseAll")
        btnShowAll.ToolTip = TranslateDrawView("TreeToolbar.ShowAll")
        btnHideAll.ToolTip = TranslateDrawView("TreeToolbar.HideAll")
        btnFiltroTodos.ToolTip = TranslateDrawView("TreeToolbar.FilterAll")
        btnFiltroLineas.ToolTip = TranslateDrawView("TreeToolbar.FilterLines")
        btnFiltroSuperficies.ToolTip = TranslateDrawView("TreeToolbar.FilterSurfaces")
        btnFiltroPuntos.ToolTip = TranslateDrawView("TreeToolbar.FilterPoints")
        btnFiltroNotas.ToolTip = NoteDialog.T("Title")
        btnFiltroTriangulos.ToolTip = TranslateDrawView("TreeToolbar.FilterTriangles")
        btnFiltroSondeos.ToolTip = TranslateDrawView("TreeToolbar.FilterDrillholes")
        btnFiltroBloques.ToolTip = TranslateDrawView("TreeToolbar.FilterBlocks")
        btnFiltroCapas.ToolTip = CapaDialog.T("Title")
        btnFiltroRasters.ToolTip = TranslateDrawView("TreeToolbar.FilterRasters")
        ctxInvertirCaras.Header = TranslateDrawView("Menu.InvertTriangleFaces")
        ctxExportarBloquesCsv.Header = BlockCsvExportWindow.T("Menu")
        ctxExportKml.Header = KmlExportOptionsWindow.T("Menu")
        ctxVolumenT3.Header = ClosedTriangleVolumeDialog.T("Title")
        ctxRecortarVisibles.Header = ClosedLineClipOperations.T("Menu")
        ctxRecortarVisiblesExterior.Header = ClosedLineClipOperations.T("MenuOutside")
        InitializeUnitDeactivationMenus()
        ctxGenerarModelo3D.Header = SectionLoftDialog.T("Title")
        ctxGenerateSupFromLin.Header = LocalizationService.T("MainWindow", "1075")
        ctxTriangulateClosedLines.Header = ClosedLineTriangulationOperations.T("Menu")
        ctxNumberAndExportVertices.Header = VertexExportText("Menu")
        ctxCameraLine.Header = LocalizationService.T("CameraLine", "Menu")
        ctxBlockReportNote.Header = BlockReportFormatter.T("Menu")
        ctxBlockActiveReport.Header = LocalizationService.T("ReportBLK", "Menu")
        ctxGradeTonnage.Header = GradeTonnageDialog.T("Menu")
        ctxConvertBlockDatabase.Header = BlockDatabaseConversionDialog.T("Menu")
        ctxSurfaceBoundary.Header = BoundaryText("Menu")
        ctxSaveDatabaseLines.Header = LineDatabaseSaveDialog.T("Menu")
        ctxLineOffset.Header = LineOffsetDialog.T("Menu")
        ctxLithologyModel.Header = LithologyModelDialog.T("Title")
        ctxBlockInterpolation.Header = BlockInterpolationDialog.T("Title")
        ctxGenerateComposites.Header = BlockInterpolationDialog.T("CompositeTitle")
        ctxImplicitLithology.Header = LithologyModelDialog.T("ImplicitTitle")
        ctxAdvancedImplicitLithology.Header = LithologyModelDialog.T("ImplicitAdvancedTitle")
        ctxRoofBaseModel.Header = RoofBaseModelDialog.T("Title")
        ctxVisible.Header = TranslateDrawView("Menu.Visible")
        ctxInvisible.Header = TranslateDrawView("Menu.Invisible")
        ctxActivar.Header = TranslateDrawView("Command.ActivateEntities")
        ctxDesactivar.Header = TranslateDrawView("Command.DeactivateEntities")
        ctxCambiarColor.Header = TranslateDrawView("Menu.ChangeColor")
        ctxFusionar.Header = TranslateDrawView("Menu.MergeEntities")
        ctxAplicarTextura.Header = TranslateDrawView("Menu.ApplyTexture")
        ctxQuitarTextura.Header = TranslateDrawView("Menu.RemoveTexture")
        ctxConfigurarTexturas.Header = TextureTransparencyDialog.T("Title")
        ctxNaturalTexture.Header = NaturalTextureDialog.T("Title")
        ctxTriangularPuntos.Header = TranslateDrawView("Menu.TriangulatePoints")
        ctxTriangularSuperficie.Header = TranslateDrawView("Menu.TriangulateSurface")
        ctxTriangularSuperficieConstrained.Header = TranslateDrawView("Menu.TriangulateConstrainedSurface")
        ctxTriangularSuperficieRegular.Header = TranslateDrawView("Menu.TriangulateRegularSurface")
        ctxTriangularSuperficieRegularConstrained.Header = TranslateDrawView("Menu.TriangulateRegularConstrainedSurface")
        ctxTriangularSuperficieConstrainedDetallada.Header = TranslateDrawView("Menu.TriangulateDetailedConstrainedSurface")
        ctxCopiar.Header = TranslateDrawView("Menu.Copy")
        ctxCopyAsSurface.Header = TranslateDrawView("Menu.CopyAsSurface")
        ctxCopyAsLine.Header = TranslateDrawView("Menu.CopyAsLine")
        ctxPegar.Header = TranslateDrawView("Menu.Paste")
        ctxBorrar.Header = TranslateDrawView("Menu.Delete")
    End Sub

    Private Sub BtnExpandAll_Click(sender As Object, e As RoutedEventArgs)
        Dim nodes = GetVisibleRootNodes()
        If nodes.Count = 0 Then Exit Sub
        ' While _bulkTreeExpansion is True, other code can tell that expansion changes come from
        ' this bulk action rather than from the user.
        _bulkTreeExpansion = True

        Try
            For Each node In nodes
                If Not node.IsExpanded Then node.IsExpanded = True
            Next
        Finally
            ' The flag is reset at ContextIdle, after higher-priority dispatcher work queued by
            ' the expansions has run, and the tree width is adjusted once instead of once per
            ' node. Finally makes sure the reset is queued even if a node throws.
            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle,
                                   CType(Sub()
                                             _bulkTreeExpansion = False
                                             AdjustTreeWidthForProperties()
                                         End Sub, System.Action))
        End Try
    End Sub

    Private Sub BtnCollapseAll_Click(sender As Object, e As RoutedEventArgs)
        Dim nodes = GetVisibleRootNodes()
        If nodes.Count = 0 Then Exit Sub
        _bulkTreeExpansion = True

        Try
            For Each node In nodes
                If node.IsExpanded Then node.IsExpanded = False
            Next
        Finally
            ' The collapse path resets the flag the same deferred way but leaves the tree width as
            ' it is.
            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, CType(Sub() _bulkTreeExpansion = False, System.Action))
        End Try
    End Sub

    ''' <summary>
    ''' Builds one visibility command per entity type among the visible root nodes. Nodes with a
    ''' negative GroupIndex are ignored, and duplicate groups are counted once.
    ''' </summary>
    Private Sub CambiarVisibilidadNodosFiltrados(visible As Boolean)
        If _proyecto Is Nothing Then Exit Sub
        Dim nodes = GetVisibleRootNodes()
        If nodes.Count = 0 Then Exit Sub

        Dim commands As New List(Of ModeloGeometria.IEditCommand)()
        For Each item In nodes.GroupBy(Function(node) node.Tipo)
            Dim groups = _proyecto.GetGroups(item.Key)
            Dim selectedGroups = item.Select(Function(node) node.GroupIndex).Distinct().Where(Function(groupIndex) groupIndex >= 0).ToList()
            If selectedGroups.Count = 0 Then Continue For
            commands.Add(New GroupPropertyChangeCommand(Of Boolean)(_proyecto, groups, selectedGroups, Function(group) group.Visible, Sub(group, value) group.Visible = value, visible, TranslateDrawView(If(visible, "Command.ShowEntities", "Command.HideEntities"))))
        Next
        If commands.Count = 0 Then Exit Sub
        Dim command As ModeloGeometria.IEditCommand
        ' A single type is run as its own command; several are wrapped in a CompositeCommand with
        ' the same name, so one call to EjecutarComando applies them all.
        If commands.Count = 1 Then
            command = commands(0)
        Else
            command = New CompositeCommand(commands, TranslateDrawView(If(visible, "Command.ShowEntities", "Command.HideEntities")))
        End If
        _proyecto.EjecutarComando(command)
    End Sub

    Private Sub BtnShowAll_Click(sender As Object, e As RoutedEventArgs)
        CambiarVisibilidadNodosFiltrados(True)
    End Sub

    Private Sub BtnHideAll_Click(sender As Object, e As RoutedEventArgs)
        CambiarVisibilidadNodosFiltrados(False)
    End Sub

    ''' <summary>
    ''' Offers sizes 1 to 16, and adds the current size when it is larger, so an existing value
    ''' stays selectable. For example, 20 gives 1 to 16 and then 20. A size of 0 or less is not
    ''' added.
    ''' </summary>
    Private Function CreatePointSizeOptions(currentSize As Integer) As IEnumerable(Of PropOptionVM)
        Dim sizes As New List(Of Integer)()
        For size = 1 To 16
            sizes.Add(size)
        Next
        If currentSize > 16 Then
            sizes.Add(currentSize)
        End If
        Return sizes.Distinct().OrderBy(Function(size) size).Select(Function(size) New PropOptionVM With {.Value = size, .DisplayName = size.ToString(Globalization.CultureInfo.InvariantCulture)}).ToList()
    End Function

End Class
