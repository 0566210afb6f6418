' Wires the main window's document commands (new, open, save, save as), their shortcuts and menu
' items, plus the deposits dialog, the export menu entries and the dimension toolbar. Saving flows
' from the routed Save or SaveAs command into SaveProjectDocument, which picks and checks a path,
' runs the writer on a background task behind a modal progress window, then records the path as a
' recent file and folder. While a save runs, the project sits in the shared _savingDocuments set,
' so CanSaveDocument disables saving and ConfirmDocumentClose refuses to close it.
' UpdateDocumentTab refreshes tab titles, adding an unsaved marker, and can be called from any
' thread.
Imports System.ComponentModel
Imports System.IO
Imports System.Resources
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Input
Imports GalvaRo.Annotations
Imports RMFreeCore
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeForms
Imports MelviLor
Imports GalvaRo


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Opens the deposits dialog modally and sends each catalog or sample-control save to every
    ''' open drawing tab; any exception while building or showing it becomes a localized warning
    ''' box.
    ''' </summary>
    Private Sub EditDeposits(sender As Object, e As RoutedEventArgs)
        Try
            Dim dialog = New DepositsDialog(Nothing, Nothing) With {.Owner = Me}
            AddHandler dialog.CatalogSaved, Sub(source As SondeoDataSourceContext, snapshot As SondeoCatalogSnapshot)
                                                ' TryCast yields Nothing for tabs hosting other
                                                ' content, and the Where filter drops them.
                                                For Each view In tabProyectos.Items.OfType(Of TabItem)().Select(Function(t) TryCast(t.Content, DrawViewWinForms)).Where(Function(v) v IsNot Nothing)
                                                    view.ApplySondeoCatalogMetadata(source, snapshot)
                                                Next
                                            End Sub
            AddHandler dialog.SampleControlSaved, Sub(source As SondeoDataSourceContext, snapshot As SondeoSampleControlSnapshot)
                                                      For Each view In tabProyectos.Items.OfType(Of TabItem)().Select(Function(t) TryCast(t.Content, DrawViewWinForms)).Where(Function(v) v IsNot Nothing)
                                                          view.ApplySondeoSampleControl(source, snapshot)
                                                      Next
                                                  End Sub
            ' Both handlers are attached before ShowDialog, so saves made during the modal session
            ' reach the open views at once.
            dialog.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(Me, DepositsDialog.T("Failed"), DepositsDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ' ===== ToolBar =====

    Private Sub AddDimensionMenu(tools As MenuItem)
        _dimensionMenu = New MenuItem() With {.Header = LocalizationService.T("Dimensions", "Activate"), .IsCheckable = True, .IsChecked = _dimensionsEnabled}
        RequireActiveProject(_dimensionMenu)
        AddHandler _dimensionMenu.Click, AddressOf Dimension_Click
        tools.Items.Add(_dimensionMenu)
        ' Controls are built only on the first call; later calls reuse them and just refresh the
        ' localized texts and state below.
        If _dimensionToolbar Is Nothing Then
            _dimensionToolbar = New StackPanel() With {.Orientation = Orientation.Horizontal}
            _dimensionTitle = New TextBlock() With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(6, 0, 8, 0)}
            _dimensionToolbar.Children.Add(New Separator())
            _dimensionToolbar.Children.Add(_dimensionTitle)
            ' One toggle per mode is stored in _dimensionButtons; SyncDimensionToolbar indexes
            ' that dictionary by each of these four modes, so dropping one here would make it
            ' throw.
            For Each mode In {DimensionMode.Horizontal, DimensionMode.Vertical, DimensionMode.Alignable, DimensionMode.ThreeDimensions}
                Dim button = New ToggleButton() With {.Focusable = False, .Style = CType(tbVistas.FindResource("TopToolbarToggleStyle"), Style)}
                ' A VB For Each gives each iteration its own mode variable, so each lambda starts
                ' the mode of its own button.
                AddHandler button.Click, Sub() StartDimension(mode)
                _dimensionButtons.Add(mode, button)
                _dimensionToolbar.Children.Add(button)
            Next
            _dimensionStop = New Button() With {.Focusable = False}
            _dimensionStop.Style = CType(tbVistas.FindResource("TopToolbarButtonStyle"), Style)
            AddHandler _dimensionStop.Click, AddressOf MeasureToolSettings_Click
            _dimensionToolbar.Children.Add(_dimensionStop)
            tbVistas.Items.Add(_dimensionToolbar)
        End If
        _dimensionTitle.Text = LocalizationService.T("Dimensions", "Title")
        _dimensionStop.ToolTip = LocalizationService.T("Dimensions", "Stop")
        For Each pair In _dimensionButtons
            ' The tooltip key is the enum member name, for example "Horizontal" for
            ' DimensionMode.Horizontal.
            pair.Value.ToolTip = LocalizationService.T("Dimensions", pair.Key.ToString())
            ' The automation name copies the tooltip because the button content is only a symbol.
            AutomationProperties.SetName(pair.Value, CStr(pair.Value.ToolTip))
        Next
        SyncDimensionToolbar()
    End Sub

    Private Sub StartDimension(mode As DimensionMode)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        ' Runs only when the mode fits the view: ThreeDimensions needs a 3D view, and the other
        ' three need a 2D one. For example, Horizontal while EstaEnVista3D is true exits here.
        If view?.Frm Is Nothing OrElse view.EstaEnVista3D <> (mode = DimensionMode.ThreeDimensions) Then Exit Sub
        ' The flag stays raised while the previous measurement is cancelled and the drawing
        ' toggles are cleared, and Finally lowers it even if a Begin call throws.
        _syncingMeasurement = True
        Try
            ' Both owners are cancelled before being cleared, so at most one measurement stays
            ' live after the switch.
            _measurementOwner?.CancelMeasurement()
            _measurementOwner3D?.CancelMeasurement()
            _measurementOwner = Nothing
            _measurementOwner3D = Nothing
            btnDraw.IsChecked = False
            btnDrawPoints.IsChecked = False
            btnSection.IsChecked = False
            If view.EstaEnVista3D Then
                _measurementOwner3D = view.View3D
                ' The 3D BeginDimension takes no mode, since only ThreeDimensions reaches this
                ' branch.
                _measurementOwner3D.BeginDimension()
            Else
                _measurementOwner = view.Frm
                _measurementOwner.BeginDimension(mode)
            End If
        Finally
            _syncingMeasurement = False
        End Try
        ' Syncing runs after the flag is lowered, so the toolbar reflects the new owner.
        SyncMeasurementToolbar()
        MostrarMensajeTemporal(LocalizationService.T("Dimensions", "Hint"), 12)
    End Sub

    Private Sub SyncDimensionToolbar()
        ' Does nothing until AddDimensionMenu has built the toolbar.
        If _dimensionToolbar Is Nothing Then Exit Sub
        Dim view = GetActiveWinFormsView()
        Dim hasView = view?.Frm IsNot Nothing
        Dim threeD = hasView AndAlso view.EstaEnVista3D
        ' Visibility follows the user's enable flag, while IsEnabled follows whether an active 2D
        ' or 3D view exists.
        _dimensionToolbar.Visibility = If(_dimensionsEnabled, Visibility.Visible, Visibility.Collapsed)
        _dimensionToolbar.IsEnabled = hasView
        If _dimensionMenu IsNot Nothing Then _dimensionMenu.IsChecked = _dimensionsEnabled
        Dim activeMode As DimensionMode? = Nothing
        If hasView Then activeMode = If(threeD, view.View3D.ActiveDimensionMode, view.Frm.ActiveDimensionMode)
        For Each pair In _dimensionButtons
            ' The 3D button shows only in 3D views and the other three only in 2D ones; with no
            ' view, threeD is False, so the 2D buttons show on a disabled toolbar.
            pair.Value.Visibility = If((pair.Key = DimensionMode.ThreeDimensions) = threeD, Visibility.Visible, Visibility.Collapsed)
            ' With no view, activeMode stays Nothing and every button is unchecked.
            pair.Value.IsChecked = activeMode.HasValue AndAlso activeMode.Value = pair.Key
        Next
        ' Axis suffixes follow the viewport type: XY gives ↔X and ↕Y, D3 gives ↔Y and ↕Z, and any
        ' other type gives ↔X and ↕Z.
        Dim top As String = If(hasView AndAlso view.Frm.ViewportState.TipoVista = TipoVista.D3, "Y", "X")
        Dim depth As String = If(hasView AndAlso view.Frm.ViewportState.TipoVista <> TipoVista.XY, "Z", "Y")
        SetDimensionIcon(_dimensionButtons(DimensionMode.Horizontal), "↔" & top)
        SetDimensionIcon(_dimensionButtons(DimensionMode.Vertical), "↕" & depth)
        SetDimensionIcon(_dimensionButtons(DimensionMode.Alignable), "↗")
        SetDimensionIcon(_dimensionButtons(DimensionMode.ThreeDimensions), "↗3D")
        SetDimensionIcon(_dimensionStop, "■")
    End Sub

    Private Sub SetDimensionIcon(button As ContentControl, symbol As String)
        ' The Viewbox Tag holds the symbol last drawn, so an unchanged symbol keeps its visual
        ' instead of being rebuilt on every sync.
        Dim view = TryCast(button.Content, Viewbox)
        If view IsNot Nothing AndAlso CStr(view.Tag) = symbol Then Exit Sub
        button.Content = New Viewbox() With {.Tag = symbol, .Width = _toolbarIconSize, .Height = _toolbarIconSize, .Child = New TextBlock() With {.Text = symbol, .FontSize = 16, .FontWeight = FontWeights.SemiBold}}
    End Sub

    Private Sub ResizeDimensionIcons()
        ' Existing icons are resized in place to the current _toolbarIconSize; buttons whose
        ' content is not a Viewbox are skipped.
        For Each button In _dimensionButtons.Values
            Dim view = TryCast(button.Content, Viewbox)
            If view IsNot Nothing Then view.Width = _toolbarIconSize : view.Height = _toolbarIconSize
        Next
        Dim stopView = TryCast(_dimensionStop?.Content, Viewbox)
        If stopView IsNot Nothing Then stopView.Width = _toolbarIconSize : stopView.Height = _toolbarIconSize
    End Sub

    ' ===== MenuMain =====

    Private Shared Function DocumentText(key As String, ParamArray args As Object()) As String
        ' Keys are looked up as "Document.<key>" in the MainWindow section, and args fill the
        ' text, such as the path in "Saved".
        Return LocalizationService.T("MainWindow", "Document." & key, args)
    End Function

    Private Sub InitializeDocumentCommands()
        ' With no CanExecute handler, the New and Open bindings stay enabled, while Save and
        ' SaveAs are gated by CanSaveDocument.
        CommandBindings.Add(New CommandBinding(ApplicationCommands.[New], Sub() btnNew_Click(Nothing, Nothing)))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Open, Sub() OpenNativeDocument()))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Save, Sub() btnSave_Click(Nothing, Nothing), AddressOf CanSaveDocument))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.SaveAs, Sub() btnSaveAs_Click(Nothing, Nothing), AddressOf CanSaveDocument))
        ' Shortcuts are Ctrl+N, Ctrl+O, Ctrl+S and Ctrl+Shift+S for save as.
        InputBindings.Add(New KeyBinding(ApplicationCommands.[New], Key.N, ModifierKeys.Control))
        InputBindings.Add(New KeyBinding(ApplicationCommands.Open, Key.O, ModifierKeys.Control))
        InputBindings.Add(New KeyBinding(ApplicationCommands.Save, Key.S, ModifierKeys.Control))
        InputBindings.Add(New KeyBinding(ApplicationCommands.SaveAs, Key.S, ModifierKeys.Control Or ModifierKeys.Shift))
    End Sub

    Private Sub CanSaveDocument(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim project = GetActiveProyecto()
        ' Saving is blocked with no active project, a disposed one, or one already being saved;
        ' Handled stops further routing of the query.
        e.CanExecute = project IsNot Nothing AndAlso Not project.IsDisposed AndAlso Not _savingDocuments.Contains(project)
        e.Handled = True
    End Sub

    Private Sub AddDocumentMenu(menu As MenuItem)
        ' The items carry commands rather than click handlers, so their enabled state follows the
        ' command bindings.
        menu.Items.Add(New MenuItem() With {.Header = TranslateMainWindow("TopToolbar.NewProject"), .Command = ApplicationCommands.[New]})
        menu.Items.Add(New MenuItem() With {.Header = DocumentText("Open"), .Command = ApplicationCommands.Open})
        menu.Items.Add(New MenuItem() With {.Header = DocumentText("Save"), .Command = ApplicationCommands.Save})
        menu.Items.Add(New MenuItem() With {.Header = DocumentText("SaveAs"), .Command = ApplicationCommands.SaveAs})
        AddRecentFilesMenu(menu)
        menu.Items.Add(New Separator())
    End Sub

    Private Sub AddDocumentExportMenus(menu As MenuItem)
        Dim menuItem = New MenuItem() With {.Name = "mexportdxf", .Header = LocalizationService.T("DxfExport", "Title")}
        RequireActiveProject(menuItem)
        AddHandler menuItem.Click, Sub() ExportVisibleDxf()
        menu.Items.Add(menuItem)
        menuItem = New MenuItem() With {.Name = "mexportshape", .Header = LocalizationService.T("ShapeExport", "Title")}
        RequireActiveProject(menuItem)
        AddHandler menuItem.Click, Sub() ExportVisibleShape()
        menu.Items.Add(menuItem)
    End Sub

    Private Sub OpenNativeDocument()
        ' The viewport import state is cleared before the native RMRX open starts.
        _viewportImport = Nothing
        AbrirFicheroRecMin("RMRX", True)
    End Sub

    Private Function MakeDocumentButton(key As String, icon As String, label As String, command As ICommand) As Button
        Dim button = MakeIconButton(key, icon, label)
        ' The generic Tool_Click handler is removed so a click only runs the command, and
        ' CommandTarget Me routes CanExecute through the window bindings whatever holds focus.
        RemoveHandler button.Click, AddressOf Tool_Click
        button.CommandTarget = Me
        button.Command = command
        Return button
    End Function

    Private Function SaveProjectDocument(project As ProyectoGeom, Optional saveAs As Boolean = False) As Boolean
        ' A repeat request for a project already being saved returns False without a message.
        If project Is Nothing OrElse project.IsDisposed OrElse _savingDocuments.Contains(project) Then Return False
        ' Saving is refused while a pit job or background calculation locks the project.
        If PitJob.Locks(project) OrElse BackgroundCalculation.Locks(project) Then
            MostrarMensajeTemporal(DocumentText("Busy"), 6)
            Return False
        End If

        ' Save As always prompts; Save prompts only when the project has no document path yet.
        Dim filePath = If(saveAs, Nothing, project.DocumentPath)
        If String.IsNullOrWhiteSpace(filePath) Then
            ' The suggested name comes from the current file name, then the project name, then
            ' "Untitled". Invalid characters become underscores, so "Pit:North" becomes
            ' "Pit_North".
            Dim baseName = If(Not String.IsNullOrWhiteSpace(project.DocumentPath), Path.GetFileNameWithoutExtension(project.DocumentPath), project.Nombre)
            If String.IsNullOrWhiteSpace(baseName) Then baseName = DocumentText("Untitled")
            For Each invalid In Path.GetInvalidFileNameChars()
                baseName = baseName.Replace(invalid, "_"c)
            Next
            Dim dialog = New Microsoft.Win32.SaveFileDialog() With {
                .Title = DocumentText(If(saveAs, "SaveAs", "Save")),
                .Filter = If(saveAs, DocumentText("SaveAsFilter"), "RecMin RMRX (*.rmrx)|*.rmrx"),
                .DefaultExt = ".rmrx",
                .AddExtension = True,
                .OverwritePrompt = True,
                .FileName = baseName,
                .InitialDirectory = If(String.IsNullOrWhiteSpace(project.DocumentPath), _fileFolders.InitialDirectory(project, "RMRX"), Path.GetDirectoryName(project.DocumentPath))
            }
            ' A cancelled dialog returns False and nothing is written.
            If Not dialog.ShowDialog(Me) Then Return False
            filePath = dialog.FileName
        End If

        ' .tot is accepted only through Save As, and .rmrx in any case. Save to "a.TOT" and Save
        ' As "a.txt" are both rejected with a warning.
        Dim toTot = String.Equals(Path.GetExtension(filePath), ".tot", StringComparison.OrdinalIgnoreCase)
        If (toTot AndAlso Not saveAs) OrElse (Not toTot AndAlso Not String.Equals(Path.GetExtension(filePath), ".rmrx", StringComparison.OrdinalIgnoreCase)) Then
            MessageBox.Show(Me, DocumentText("InvalidFormat"), DocumentText("SaveAs"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If
        ' For .tot, the user must confirm with OK when SceneLosesData reports data loss for the
        ' project.
        If toTot AndAlso MelviLor.ProjectDocumentFiles.SceneLosesData(project) AndAlso MessageBox.Show(Me, DocumentText("SceneWarning"), DocumentText("SaveAs"), MessageBoxButton.OKCancel, MessageBoxImage.Information) <> MessageBoxResult.OK Then Return False

        _recoveryCancel?.Cancel()
        ' Marking the project as saving and requerying disables Save and Save As until Finally
        ' removes it and requeries again.
        _savingDocuments.Add(project)
        System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        Try
            ' The snapshot is taken on the UI thread before the background task starts, and only
            ' for .rmrx; its Revision later marks the project saved.
            Dim snapshot As ProjectDocumentSnapshot = If(toTot, Nothing, New ProjectDocumentSnapshot(project))
            Dim progressWindow = New GeometryExportProgressWindow(Function(progress As IProgress(Of String), cancellation As CancellationToken) As Task
                                                                      ' The writer runs on the thread pool with the
                                                                      ' window's cancellation token while the progress
                                                                      ' window blocks modally.
                                                                      Return Task.Run(CreateDocumentWriter(toTot, project, filePath, snapshot, cancellation), cancellation)
                                                                  End Function, "DxfExport") With {.Owner = Me, .Title = DocumentText(If(saveAs, "SaveAs", "Save"))}
            ' The progress window gets the app's background and foreground brushes copied into its
            ' own resources.
            For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
                progressWindow.Resources(resourceKey) = FindResource(resourceKey)
            Next
            progressWindow.ShowDialog()
            ' A writer failure is rethrown into the Catch below and reported; any other
            ' unsuccessful end returns False with no message.
            If progressWindow.Failure IsNot Nothing Then Throw progressWindow.Failure
            If Not progressWindow.Succeeded Then Return False
            ' Only an .rmrx save updates the document path and saved revision; a .tot export
            ' leaves both as they were.
            If Not toTot Then project.MarkDocumentSaved(filePath, snapshot.Revision)
            ' Folder and recent-file memory are keyed by format, TOT or RMRX.
            _fileFolders.Remember(project, If(toTot, "TOT", "RMRX"), filePath)
            _recentFiles.Remember(filePath, If(toTot, "TOT", "RMRX"))
            MostrarMensajeTemporal(DocumentText("Saved", filePath), 6)
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, LocalizationService.T("MainWindow", "SaveRmrx.Error", ex.Message), TranslateMainWindow("Error.Title"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Finally
            _savingDocuments.Remove(project)
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End Try
    End Function

    Private Function ConfirmDocumentClose(project As ProyectoGeom) As Boolean
        ' A null or disposed project may close at once, but one being saved may not.
        If project Is Nothing OrElse project.IsDisposed Then Return True
        If _savingDocuments.Contains(project) Then Return False
        ' CanClose gets a prompt that maps Yes, No and Cancel (or closing the box) to Save,
        ' Discard and Cancel, plus a save callback that runs a plain Save.
        Return MelviLor.ProjectDocumentFiles.CanClose(project, Function()
                                                                     Select Case MessageBox.Show(Me, DocumentText("CloseUnsaved"), DocumentDisplayName(project), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                                                                         Case MessageBoxResult.Yes : Return MelviLor.DocumentCloseDecision.Save
                                                                         Case MessageBoxResult.No : Return MelviLor.DocumentCloseDecision.Discard
                                                                         Case Else : Return MelviLor.DocumentCloseDecision.Cancel
                                                                     End Select
                                                                 End Function, Function() SaveProjectDocument(project))
    End Function

    Private Shared Function DocumentDisplayName(project As ProyectoGeom) As String
        ' Shows the file name when a path exists, otherwise the project name.
        Return If(Not String.IsNullOrWhiteSpace(project.DocumentPath), Path.GetFileName(project.DocumentPath), project.Nombre)
    End Function

    Private Sub UpdateDocumentTab(project As ProyectoGeom)
        ' Calls from other threads are queued to the UI thread and return before the tab changes.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(Sub() UpdateDocumentTab(project)))
            Exit Sub
        End If
        ' The project may have been disposed before a queued call runs, so it is skipped.
        If project.IsDisposed Then Exit Sub
        UpdateProjectAvailability()
        For Each tab As TabItem In tabProyectos.Items.OfType(Of TabItem)()
            If TryCast(tab.Content, DrawViewWinForms)?.Proyecto Is project Then
                Dim title = TryCast(tab.Header, StackPanel)?.Children.OfType(Of TextBlock)().FirstOrDefault()
                ' The title is the first TextBlock in the header StackPanel, for example "pit.rmrx
                ' *" while changes are unsaved.
                If title IsNot Nothing Then title.Text = DocumentDisplayName(project) & If(project.HasUnsavedChanges, " *", "")
                ' If(a, b) replaces only Nothing, so a project without a path shows the
                ' "Unassociated" text.
                tab.ToolTip = If(project.DocumentPath, DocumentText("Unassociated"))
            End If
        Next
        ' Requerying refreshes Save availability after a title or saved-state change.
        System.Windows.Input.CommandManager.InvalidateRequerySuggested()
    End Sub

End Class
