' Adds the context-menu actions and property editors that the draw view's entity tree uses for
' blocks, lines, triangles and layers, plus KML/KMZ export and saving lines to the geological
' database. Each handler first checks the current SelectedNodes against _proyecto and quits
' quietly if the selection doesn't fit. Edits go through _proyecto.EjecutarComando or
' GroupEditService as commands, and then the tree or node properties, the 3D view and the 2D
' drawing are refreshed. Property rows are PropVM objects whose Apply delegates capture a group
' index and run later, which is why each delegate checks the project and the index again before it
' writes.
Imports System.Windows
Imports System.Windows.Input
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Starts a two-step flow. This method only arms point picking, and the note dialog and the
    ''' note creation happen later in onPicked, once the user has clicked a point in 2D or 3D.
    ''' </summary>
    Private Sub CtxBlockReportNote_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True

        Dim selected As NodeVM() = SelectedNodes.ToArray()
        If selected.Length <> 1 OrElse selected(0).Tipo <> TipoEntidad.Bloque OrElse
           Not MelviLor.BlockReportOperations.Available(_proyecto, selected(0).GroupIndex) Then Return

        ' The block object is captured here, not its index. onPicked looks up its position again
        ' with IndexOf, so the dialog gets the block's index at pick time rather than the one read
        ' from the menu selection.
        Dim bloque As GarmeRen.BlockGroup = _proyecto.Bloques.Groups(selected(0).GroupIndex)
        Dim owner As Window = Window.GetWindow(Me)
        Dim onPicked As Action(Of Point3D) =
            Sub(actualPos)
                ' The report is set up in a note dialog placed at the picked point, as a plain note is.
                Dim dlg As New BlockReportDialog(_proyecto, _proyecto.Bloques.Groups.IndexOf(bloque),
                    _noteAppearancePreferences.Apply(New NoteEntity With {.Position = actualPos, .FontFamily = "Arial", .FontSize = 20, .ColorArgb = System.Drawing.Color.Black.ToArgb()}),
                    _noteAppearancePreferences)
                ' The note is added, and the tree and drawing are refreshed, only if the dialog is
                ' accepted. Cancelling leaves the project untouched.
                If ShowNoteDialog(dlg) Then
                    MelviLor.NoteOperations.Add(_proyecto, dlg.NoteName, dlg.Note, BlockReportFormatter.T("NoteName", bloque.Name))
                    RebuildTreeFromProyecto(Nothing, -1)
                    Frm?.RefrescarDibujo()
                End If
            End Sub
        ' In 3D, the 2D form's linear geometry is ended before the 3D view takes over placement.
        ' In 2D, the form handles placement itself.
        If EstaEnVista3D Then
            Frm?.EndLinearGeometry()
            View3D.BeginNotePlacement(onPicked)
        Else
            Frm.BeginNotePlacement(onPicked)
        End If
        ' The prompt is shown only when the owner window is a MainWindow, and the placement is
        ' already armed by this point.
        TryCast(owner, MainWindow)?.MostrarMensajeTemporal(BlockReportFormatter.T("PickPoint"), 15)
    End Sub

    Private Sub CtxCameraLine_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        ' A camera line needs the 3D view and exactly one selected node, and the node must be a
        ' live, undeleted line group.
        If Not EstaEnVista3D OrElse SelectedNodes.Count <> 1 Then Return

        Dim node As NodeVM = SelectedNodes.Single()
        If node.Tipo <> TipoEntidad.Linea OrElse _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        Dim group As IEntityGroup = _proyecto.GetGroup(node.Tipo, node.GroupIndex)
        If group Is Nothing OrElse group.Deleted Then Return
        ' CameraLinePath signals bad input with an ArgumentException. The message
        ' "DisconnectedPath" picks its own text key, and any other message falls back to
        ' "InvalidPath".
        Try
            Dim path As New GalvaRo.Lines.CameraLinePath(
                MelviLor.LineToolbarOperations.SourceSegments(_proyecto, node.GroupIndex))
            View3D.ShowCameraLine(path, group.Name, Window.GetWindow(Me))
        Catch ex As ArgumentException
            Dim key As String = If(ex.Message = "DisconnectedPath", "DisconnectedPath", "InvalidPath")
            MessageBox.Show(Window.GetWindow(Me), LocalizationService.T("CameraLine", key),
                            LocalizationService.T("CameraLine", "Title"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the property rows for one layer group. The enabled states reflect the group as it is
    ''' at build time, so a row that is disabled because the layer is inactive only turns on after
    ''' the properties are rebuilt.
    ''' </summary>
    Private Function BuildCapaProperties(item As MelviLor.DrawItem) As IEnumerable(Of PropVM)
        Dim index As Integer = item.Key.GroupIndex
        Dim group As GarmeRen.CapaGroup = _proyecto.Capas.Groups(index)
        Dim properties As New List(Of PropVM)()

        ' The Active checkbox is added here only when _showActiveInTree is false.
        If Not _showActiveInTree Then
            Dim activeProperty As New PropVM() With {
                .Name = TranslateDrawView("Property.Active"),
                .IsBooleanEditor = True,
                .BoolValue = group.Active
            }
            ' Unlike the other layer rows, this one also marks the 3D view for refresh and redraws
            ' the 2D form, besides refreshing the node properties.
            activeProperty.ApplyBooleanToModel = Sub(v)
                If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse
                 index < 0 OrElse index >= _proyecto.Capas.Groups.Count Then Return
                MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(_proyecto, TipoEntidad.Capa,
                                                        {index}, Function(g) g.Active, Sub(g, value) g.Active = value, v,
                                                        TranslateDrawView("Property.Active"))
                RefreshNodeProperties(TipoEntidad.Capa, index)
                MarkView3DForRefresh()
                _frm?.RefrescarDibujo()
            End Sub
            properties.Add(activeProperty)
        End If

        ' Transparency is the inverse of Opacity on a 0–100 scale. For example, Opacity 0.75
        ' displays as round(0.25 × 100) = 25, and entering 40 stores 1 − 40/100 = 0.6.
        Dim transparencyProperty As New PropVM() With {
            .Name = TranslateDrawView("Property.Transparency"),
            .IsNumericEditor = True,
            .NumericMinimum = 0,
            .NumericMaximum = 100,
            .NumericDecimals = 0,
            .SliderWheelChange = 10,
            .NumericValue = Math.Round((1.0R - group.Opacity) * 100.0R),
            .IsEnabled = group.Active
        }
        transparencyProperty.ApplyNumericToModel = Sub(v)
            ApplyCapaDisplayProperty(index, TranslateDrawView("Property.Transparency"), (1.0R - v / 100.0R), Function(g) g.Opacity, Sub(g, value) g.Opacity = value)
        End Sub
        properties.Add(transparencyProperty)

        Dim colorFieldProperty As New PropVM() With {
            .Name = TranslateDrawView("Property.BlockColourField"),
            .IsStringSelectionEditor = True,
            .SelectedStringValue = group.ColorFieldName,
            .IsEnabled = group.Active
        }
        ' The empty first option lets the user clear the colour field. The visible fields follow,
        ' sorted by name.
        colorFieldProperty.StringOptions.Add("")
        For Each campo In group.Fields.Where(Function(f) f.IsVisible).OrderBy(Function(f) f.Name)
            colorFieldProperty.StringOptions.Add(campo.Name)
        Next
        ' Changing the field keeps the group's legend name, so only the field changes.
        colorFieldProperty.ApplyStringToModel = Sub(v) ChangeCapaColours(index, v, group.ColorLegendName)
        properties.Add(colorFieldProperty)

        Dim colorLegendProperty As New PropVM() With {
            .Name = TranslateDrawView("Property.BlockColourLegend"),
            .IsLegendSelectionEditor = True,
            .SelectedStringValue = group.ColorLegendName,
            .IsEnabled = group.Active AndAlso Not String.IsNullOrEmpty(group.ColorFieldName)
        }
        colorLegendProperty.LegendOptions.Add(New LegendOptionVM() With {.Name = ""})
        ' A throwaway BlockGroup that carries only the layer's fields lets the block legend
        ' preview helper build the layer's options.
        For Each previewData In GetBlockLegendPreviews(New GarmeRen.BlockGroup() With {.Fields = group.Fields}, group.ColorFieldName)
            colorLegendProperty.LegendOptions.Add(New LegendOptionVM(previewData))
        Next
        colorLegendProperty.ApplyStringToModel = Sub(v) ChangeCapaColours(index, group.ColorFieldName, v)
        properties.Add(colorLegendProperty)

        AddCapaDisplayProperties(properties, index, group)
        Return properties
    End Function

    Private Sub AddCapaDisplayProperties(properties As List(Of PropVM),
                                        index As Integer,
                                        group As GarmeRen.CapaGroup)
        Dim pctLabel As String = TranslateDrawView("Property.BlockDrawSizePercent")
        ' When ExteriorOnly is set, the size shows 100 and the editor is disabled. Otherwise
        ' DrawSizePercent is shown, within the range 1–100.
        Dim pctProperty As New PropVM() With {
            .Name = pctLabel,
            .IsNumericEditor = True,
            .NumericMinimum = 1,
            .NumericMaximum = 100,
            .NumericDecimals = 0,
            .SliderWheelChange = 10,
            .NumericValue = If(group.ExteriorOnly, 100, group.DrawSizePercent),
            .IsEnabled = group.Active AndAlso Not group.ExteriorOnly
        }
        ' The slider value is cast to Integer with CInt, so a value like 37.6 is stored as 38.
        pctProperty.ApplyNumericToModel = Sub(v) ApplyCapaDisplayProperty(index, pctLabel, CInt(v), Function(g) g.DrawSizePercent, Sub(g, value) g.DrawSizePercent = value)
        properties.Add(pctProperty)

        ' A local factory for checkbox rows. Each row is enabled only when the layer is active and
        ' the row's own condition holds, and each writes through ApplyCapaDisplayProperty with the
        ' given getter and setter.
        Dim addBoolProperty As Action(Of String, Boolean, Boolean, Func(Of CapaGroup, Boolean), Action(Of CapaGroup, Boolean)) =
            Sub(key, value, enabled, getter, setter)
                Dim label As String = CapaDialog.T(key)
                Dim boolProperty As New PropVM() With {
                    .Name = label,
                    .IsBooleanEditor = True,
                    .BoolValue = value,
                    .IsEnabled = group.Active AndAlso enabled
                }
                boolProperty.ApplyBooleanToModel = Sub(v) ApplyCapaDisplayProperty(index, label, v, getter, setter)
                properties.Add(boolProperty)
            End Sub
        addBoolProperty("ExteriorOnly", group.ExteriorOnly, True, Function(g) g.ExteriorOnly, Sub(g, v) g.ExteriorOnly = v)
        ' SmoothSurfaces can only be edited while ExteriorOnly is on.
        addBoolProperty("SmoothSurfaces", group.SmoothSurfaces, group.ExteriorOnly, Function(g) g.SmoothSurfaces, Sub(g, v) g.SmoothSurfaces = v)
        addBoolProperty("FixedSides", group.UseFixedSideColor, True, Function(g) g.UseFixedSideColor, Sub(g, v) g.UseFixedSideColor = v)

        Dim sideColorName As String = CapaDialog.T("SideColor")
        ' The side colour editor is enabled only when fixed side colours are in use.
        Dim sideColorProperty As New PropVM() With {
            .Name = sideColorName,
            .IsColorEditor = True,
            .ColorArgb = group.SideColorArgb,
            .IsEnabled = group.Active AndAlso group.UseFixedSideColor
        }
        sideColorProperty.ApplyColorToModel = Sub(v) ApplyCapaDisplayProperty(index, sideColorName, v, Function(g) g.SideColorArgb, Sub(g, value) g.SideColorArgb = value)
        properties.Add(sideColorProperty)
    End Sub

    ''' <summary>
    ''' A shared writer for the layer display settings. The change goes through GroupEditService as
    ''' a single property edit labelled with the row name, and then only this node's properties are
    ''' refreshed, with no 2D or 3D redraw.
    ''' </summary>
    Private Sub ApplyCapaDisplayProperty(Of T)(index As Integer,
                                               name As String,
                                               value As T,
                                               getter As Func(Of CapaGroup, T),
                                               setter As Action(Of CapaGroup, T))
        ' The delegate can run after the layer list has changed, so the index is checked against
        ' the current group count before the write.
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse
           index < 0 OrElse index >= _proyecto.Capas.Groups.Count Then Return
        ' The casts rely on the service passing only layer groups, as requested with
        ' TipoEntidad.Capa.
        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(Of T)(_proyecto, TipoEntidad.Capa, {index},
            Function(g) getter(DirectCast(g, CapaGroup)),
            Sub(g, v) setter(DirectCast(g, CapaGroup), v),
            value, name)
        RefreshNodeProperties(TipoEntidad.Capa, index)
    End Sub

    ''' <summary>
    ''' Applies a colour field and a legend together as a single CapaColourCommand.
    ''' </summary>
    Private Sub ChangeCapaColours(index As Integer, field As String, legendName As String)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse
           index < 0 OrElse index >= _proyecto.Capas.Groups.Count Then Return
        Dim capa As CapaGroup = _proyecto.Capas.Groups(index)
        ' An empty legend name means no legend. A named legend is read from the legends XML under
        ' AppDrawPath, and if it can't be found, no command is issued.
        Dim legend As LegendDefinition = If(String.IsNullOrEmpty(legendName),
                                            Nothing,
                                            RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, legendName))
        If Not String.IsNullOrEmpty(legendName) AndAlso legend Is Nothing Then Return
        _proyecto.EjecutarComando(New MelviLor.CapaColourCommand(capa, field, legend, CapaDialog.T("Colour")))
        RefreshNodeProperties(TipoEntidad.Capa, index)
    End Sub

#Region "Clipeo de una polilínea cerrada"

    ''' <summary>
    ''' ¿Se puede clipear la polilínea cerrada seleccionada? Condiciones de su
    ''' menú contextual. La decisión vive en <see cref="MelviLor.ClosedLineClipOperations"/>.
    ''' </summary>
    Public Function CanClipSelectedClosedLine() As Boolean
        Dim selected = SelectedNodes.ToArray()
        Return selected.Length = 1 AndAlso selected(0).Tipo = TipoEntidad.Linea AndAlso
               MelviLor.ClosedLineClipOperations.CanClip(_proyecto, selected(0).GroupIndex)
    End Function

    ''' <summary>Clipea la polilínea cerrada (<see cref="MelviLor.ClosedLineClipOperations.BuildCommand"/>) y refresca el árbol, la 3D y el dibujo.</summary>
    Private Sub CtxRecortarVisibles_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Not CanClipSelectedClosedLine() Then Return

        ' The exterior menu item and the plain one share this handler, and which one was clicked
        ' decides whether the clip keeps the outside or the inside.
        Dim outside As Boolean = (sender Is Me.ctxRecortarVisiblesExterior)
        Dim title As String = MelviLor.ClosedLineClipOperations.T(If(outside, "MenuOutside", "Menu"))
        Dim lineIndex As Integer = SelectedNodes.Single().GroupIndex
        ' The wait cursor is restored in Finally, so it comes back on the early Return for "no
        ' changes" and after any error too.
        Dim previousCursor = Mouse.OverrideCursor
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim command As MelviLor.ModeloGeometria.IEditCommand =
                MelviLor.ClosedLineClipOperations.BuildCommand(_proyecto, lineIndex,
                    If(outside, MelviLor.ModeloGeometria.Clipping.ClipKeepMode.Outside,
                       MelviLor.ModeloGeometria.Clipping.ClipKeepMode.Inside))
            ' A null command means the clip would change nothing. That is reported as information,
            ' and nothing is executed.
            If command Is Nothing Then
                MessageBox.Show(Window.GetWindow(Me), MelviLor.ClosedLineClipOperations.T(If(outside, "NoChangesOutside", "NoChanges")),
                                title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            ' After the command runs, the whole tree is rebuilt, because clipping can change the
            ' project's groups beyond the selected line.
            _proyecto.EjecutarComando(command)
            RebuildTreeFromProyecto()
            MarkView3DForRefresh()
            _frm?.RefrescarDibujo()
            TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
        Catch ex As ArgumentException
            MessageBox.Show(Window.GetWindow(Me), MelviLor.ClosedLineClipOperations.T(ex.Message),
                            title, MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Exception
            MessageBox.Show(Window.GetWindow(Me), ex.Message,
                            title, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = previousCursor
        End Try
    End Sub

    ''' <summary>Delega en <see cref="MelviLor.ClosedLineTriangulationOperations.Available"/>: toda la selección es triangulable y, como mínimo, una tiene contornos cerrados.</summary>
    Private Function CanTriangulateClosedLines() As Boolean
        ' While a triangulation is already running, this returns False so it can't be started
        ' again.
        If _closedLineTriangulationRunning OrElse _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return False
        Dim selected As NodeVM() = SelectedNodes.ToArray()
        Return selected.Length > 0 AndAlso
               selected.All(Function(n) n.Tipo = TipoEntidad.Linea AndAlso
                            MelviLor.ClosedLineTriangulationOperations.Available(_proyecto, n.GroupIndex)) AndAlso
               selected.Any(Function(n) MelviLor.ClosedLineTriangulationOperations.HasClosedContours(_proyecto, n.GroupIndex))
    End Function

#End Region

    ''' <summary>
    ''' Adds the Z increment row. It shows four decimals and is enabled only when the caller passes
    ''' active = True.
    ''' </summary>
    Private Sub AddElevationOffsetProperty(properties As IList(Of PropVM),
                                           kind As TipoEntidad,
                                           index As Integer,
                                           value As Double,
                                           active As Boolean)
        Dim zProperty As New PropVM() With {
            .Name = LocalizationService.T("DrawViewWinForms", "Property.ZIncrement"),
            .IsNumericEditor = True,
            .NumericValue = value,
            .NumericDecimals = 4,
            .NumericEditorWidth = 80,
            .IsEnabled = active
        }
        zProperty.ApplyNumericToModel = Sub(v) ChangeElevationOffset(kind, index, v)
        properties.Add(zProperty)
    End Sub

    ''' <summary>
    ''' Moves a line, surface or triangle group to a new elevation offset as one undoable command;
    ''' a value the command refuses leaves the group as it was.
    ''' </summary>
    Private Sub ChangeElevationOffset(kind As TipoEntidad, index As Integer, value As Double)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        Dim description = LocalizationService.T("DrawViewWinForms", "Property.ZIncrement")
        Try
            ' Triangle groups use their own command. Any other kind is handed to the line/surface
            ' command together with its kind.
            If kind = TipoEntidad.Triangulo Then
                _proyecto.EjecutarComando(New MelviLor.TriangleElevationCommand(_proyecto, index, value, description))
            Else
                _proyecto.EjecutarComando(New MelviLor.LineSurfaceElevationCommand(_proyecto, kind, index, value, description))
            End If
        Catch ex As ArgumentException
        End Try
        RefreshProjectInterface()
        Refresh2DAfterGeometryChange()
        MarkView3DForRefresh()
    End Sub

    ''' <summary>
    ''' Expande ramas plegadas que alcanzan nodos seleccionados. Devuelve <c>true</c> si el
    ''' subárbol de la rama contiene algún nodo seleccionado (el propio o un descendiente).
    ''' </summary>
    Private Shared Function ExpandSelectedEntityBranches(node As NodeVM) As Boolean
        ' Works depth-first: children are visited before the node decides to expand. A selected
        ' node does not expand itself, and only its ancestors open. For example, with root → A → B
        ' and B selected, B returns True, which expands A and then root.
        Dim branchHasSelected As Boolean = False
        For Each child As NodeVM In node.Children.OfType(Of NodeVM)()
            If ExpandSelectedEntityBranches(child) Then
                branchHasSelected = True
            End If
        Next
        If branchHasSelected Then node.IsExpanded = True
        Return node.IsSelected OrElse branchHasSelected
    End Function

    Private Sub CtxGradeTonnage_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim selected As NodeVM() = SelectedNodes.ToArray()
        ' Uses the same conditions as the block report note: exactly one block that the report
        ' operations accept.
        If selected.Length <> 1 OrElse selected(0).Tipo <> TipoEntidad.Bloque OrElse
           Not MelviLor.BlockReportOperations.Available(_proyecto, selected(0).GroupIndex) Then Return

        Dim dialog As New GradeTonnageDialog(_proyecto, selected(0).GroupIndex) With {
            .Owner = Window.GetWindow(Me)
        }
        dialog.ShowDialog()
    End Sub

    Public Sub ApplyGridSpacing(settings As MelviLor.GridSettings)
        ' With no split panes there is only the single form to update. Otherwise every pane's form
        ' gets the same settings.
        If _viewPanes.Count = 0 Then
            _frm?.ApplyGridSpacing(settings)
            Return
        End If
        For Each pane As ViewPane In _viewPanes
            pane.Form.ApplyGridSpacing(settings)
        Next
    End Sub

#Region "Export KML / KMZ"

    ''' <summary>Export de la selección a KML/KMZ vía <see cref="QuavaRex.Gis.KmlExporter"/>: diálogo de guardado, opciones (con el depósito activo como predeterminado) y export en background con progreso cancelable; al terminar, opción de abrir en Google Earth.</summary>
    Private Sub CtxExportKml_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Return

        '── 1. Selección → entidades únicas ────────────────────────────────────────────
        Dim selectedEntities As GarmeRen.EntityRef() =
            SelectedNodes.Select(Function(n) New GarmeRen.EntityRef() With {.Tipo = n.Tipo, .GroupIndex = n.GroupIndex}).Distinct().ToArray()
        ' If nothing is selected, the method returns before any dialog is shown.
        If selectedEntities.Length = 0 Then Return

        Dim owner As Window = Window.GetWindow(Me)
        Dim dialogTitle As String = KmlExportOptionsWindow.T("Title")

        '── 2. Ruta de salida ──────────────────────────────────────────────────────────
        Dim suggestedName As String = If(String.IsNullOrWhiteSpace(_proyecto.Nombre), "RecMin", _proyecto.Nombre)
        ' Invalid file name characters in the project name become underscores. A blank name falls
        ' back to "RecMin".
        For Each invalid In System.IO.Path.GetInvalidFileNameChars()
            suggestedName = suggestedName.Replace(invalid, "_"c)
        Next
        Dim dialog As New Microsoft.Win32.SaveFileDialog() With {
            .Title = dialogTitle,
            .Filter = "KML (*.kml)|*.kml|KMZ (*.kmz)|*.kmz",
            .DefaultExt = ".kml",
            .AddExtension = True,
            .OverwritePrompt = True,
            .FileName = suggestedName
        }
        If Not dialog.ShowDialog(owner) Then Return

        '── 3. Opciones ────────────────────────────────────────────────────────────────
        Dim activeDeposit As RMFreeCore.Models.RecMinDepositReference = _proyecto.DefaultDeposit
        Dim activeZone As Integer = If(activeDeposit Is Nothing, 0, activeDeposit.ZonaUtm)
        Dim activeHemi As String = If(activeDeposit Is Nothing, "", activeDeposit.Hemi)
        If activeDeposit IsNot Nothing Then
            Try
                Dim resolvedDeposit As RMFreeCore.Models.DepositInfo =
                    activeDeposit.Resolve(RMFreeCore.IO.Xml.DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath))
                If resolvedDeposit IsNot Nothing AndAlso resolvedDeposit.ZonaUtm >= 1 AndAlso resolvedDeposit.ZonaUtm <= 60 Then
                    activeZone = resolvedDeposit.ZonaUtm
                    activeHemi = resolvedDeposit.Hemi
                End If
            Catch
            End Try
        End If
        Dim optionsDialog As New KmlExportOptionsWindow(activeZone, activeHemi) With {
            .Owner = owner
        }
        ' The options dialog copies this control's background and foreground brushes so it matches
        ' the current look.
        For Each brushKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            optionsDialog.Resources(brushKey) = MyBase.FindResource(brushKey)
        Next
        If Not optionsDialog.ShowDialog() Then Return

        '── 4. Export en background con progreso cancelable ────────────────────────────
        Dim exportResult As QuavaRex.Gis.KmlExportReport = Nothing
        ' The export runs on a worker thread inside the progress window's async callback, with the
        ' window's cancellation token. exportResult is filled in by that closure and is read only
        ' after Succeeded is confirmed.
        Dim progressWindow As New GeometryExportProgressWindow(
            Async Function(report, cancel)
                exportResult = Await Task.Run(Function() QuavaRex.Gis.KmlExporter.Export(_proyecto, selectedEntities, dialog.FileName, optionsDialog.SourceEpsg, optionsDialog.UseElevation, cancel))
            End Function,
            "KmlExport") With {.Owner = owner}
        For Each brushKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            progressWindow.Resources(brushKey) = MyBase.FindResource(brushKey)
        Next
        progressWindow.ShowDialog()

        If progressWindow.Failure IsNot Nothing Then
            Dim failureMessage As String = progressWindow.Failure.Message
            ' The exporter's failure codes "KML_EMPTY" and "KML_CRS" are mapped to their own
            ' messages. Any other failure shows its raw message.
            Dim failurePresentation As String =
                If(failureMessage = "KML_EMPTY", KmlExportOptionsWindow.T("Empty"),
                   If(failureMessage = "KML_CRS", KmlExportOptionsWindow.T("Invalid"),
                      progressWindow.Failure.Message))
            MessageBox.Show(owner, failurePresentation,
                            dialogTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' A cancelled export has no Failure but isn't Succeeded either, so the method returns
        ' silently.
        If Not progressWindow.Succeeded Then Return

        '── 5. Resultado ───────────────────────────────────────────────────────────────
        If optionsDialog.OpenEarth Then
            Try
                GoogleEarthLauncher.Open(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(owner, KmlExportOptionsWindow.T("OpenFailed", dialog.FileName, ex.Message),
                                dialogTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                ' If the file can't be opened, this Return also skips the "saved" message, even
                ' though the file was written.
                Return
            End Try
        End If
        TryCast(owner, MainWindow)?.MostrarMensajeTemporal(
            KmlExportOptionsWindow.T("Saved", dialog.FileName, exportResult.Features, exportResult.SkippedGroups, exportResult.Invalid),
            10)
    End Sub

#End Region

#Region "Guardar líneas en la BBDD geológica"

    ''' <summary>Hay al menos una línea seleccionada y todas son líneas vigentes y no vacías.</summary>
    Private Function CanSaveDatabaseLines() As Boolean
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return False
        Dim selected As NodeVM() = SelectedNodes.ToArray()
        ' The range checks come before the indexing, and AndAlso short-circuits, so an
        ' out-of-range GroupIndex can't throw here. Empty and deleted lines are rejected as well.
        Return selected.Length > 0 AndAlso
               selected.All(Function(n) n.Tipo = TipoEntidad.Linea AndAlso
                            n.GroupIndex >= 0 AndAlso n.GroupIndex < _proyecto.Lineas.Groups.Count AndAlso
                            Not _proyecto.Lineas.Groups(n.GroupIndex).Deleted AndAlso
                            _proyecto.Lineas.Groups(n.GroupIndex).Count > 0)
    End Function

    ''' <summary>Captura las líneas seleccionadas a <see cref="RMFreeCore.Data.Factory.DatabaseLineData"/> (<see cref="MelviLor.LineDatabaseSaveOperations"/>) y ofrece el <see cref="LineDatabaseSaveDialog"/> para guardarlas en la BBDD geológica.</summary>
    Private Sub CtxSaveDatabaseLines_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Not CanSaveDatabaseLines() Then Return

        ' The project is kept in a local variable so the same instance is used before and after
        ' the modal dialog.
        Dim project As MelviLor.ProyectoGeom = _proyecto
        Try
            Dim lineData = MelviLor.LineDatabaseSaveOperations.Capture(
                project, SelectedNodes.Select(Function(n) n.GroupIndex))
            Dim dialog As New LineDatabaseSaveDialog(lineData, project.DefaultDeposit, Nothing) With {
                .Owner = Window.GetWindow(Me)
            }
            If Not dialog.ShowDialog() Then Return
            ' The project may have been disposed while the dialog was open, so it is checked again
            ' before the chosen deposit is remembered.
            If Not project.IsDisposed Then
                project.RememberDeposit(dialog.SelectedDeposit)
            End If
            MessageBox.Show(Window.GetWindow(Me),
                            LineDatabaseSaveDialog.T("Saved", lineData.Count),
                            LineDatabaseSaveDialog.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Window.GetWindow(Me),
                            LineDatabaseSaveDialog.T("Failed", ex.Message),
                            LineDatabaseSaveDialog.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
