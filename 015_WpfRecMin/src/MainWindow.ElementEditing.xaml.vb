' Wires the main window's editing tools: document shortcuts, the drawing grid toggle, visible DXF
' export, the modeless economic block dialog, the element editing and element selection toolbars,
' and the ellipsoid dialog. Toolbar buttons carry their meaning in their Name, a fixed prefix
' ("editElement" or "selectElement") plus an enum member name, which the sync and click handlers
' cut off and parse back. Clicks change the active project's ElementEditor or EntitySelection.
' Their Changed and HistoryChanged events, subscribed per active project by
' SyncElementEditingToolbar, are moved onto the dispatcher and resync the toggles. The shared
' fields _elementEditingProject, _lastEditingActive, _lastElementSelectionCount and
' _economicBlockDialog carry state between these calls.
Imports System.IO
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports MelviLor
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns True and consumes the key only for Ctrl+N, Ctrl+O and Ctrl+S (Shift is passed on, so
    ''' Ctrl+Shift+S calls SaveProjectDocument with True). Any other key, or any combination that
    ''' includes Alt, returns False and is left for the caller.
    ''' </summary>
    Private Function HandleDocumentShortcut(e As System.Windows.Forms.KeyEventArgs) As Boolean
        If Not e.Control OrElse e.Alt Then Return False

        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.N
                ' The click handler is called with Nothing for both sender and event arguments, so
                ' it must not depend on them.
                btnNuevaEscena_Click(Nothing, Nothing)
            Case System.Windows.Forms.Keys.O
                OpenNativeDocument()
            Case System.Windows.Forms.Keys.S
                SaveProjectDocument(GetActiveProyecto(), e.Shift)
            Case Else
                Return False
        End Select

        ' SuppressKeyPress also stops the matching KeyPress event from reaching the WinForms
        ' control after the shortcut has run.
        e.Handled = True
        e.SuppressKeyPress = True
        Return True
    End Function

    ''' <summary>
    ''' By the time Click fires, the toggle has already flipped. Checking it asks for a step, and
    ''' unchecking it turns the grid off. If the dialog is cancelled, Enabled stays unchanged and
    ''' the final sync resets IsChecked from the project. Example: with the grid off, a click checks
    ''' the button, the user cancels, Enabled is still False, and the sync unchecks the button
    ''' again.
    ''' </summary>
    Private Sub DrawingGrid_Click(sender As Object, e As RoutedEventArgs)
        Dim project = GetActiveProyecto()
        ' With no active project, the sync disables and unchecks the button, so the click has no
        ' effect.
        If project Is Nothing Then
            SyncDrawingGridToolbar()
            Return
        End If

        If btnDrawingGrid.IsChecked = True Then
            Dim dialog As New DrawingGridDialog(project.DrawingGrid.Step) With {.Owner = Me}
            If dialog.ShowDialog() = True Then
                project.DrawingGrid.Step = dialog.Increment
                project.DrawingGrid.Enabled = True
            End If
        Else
            project.DrawingGrid.Enabled = False
        End If

        SyncDrawingGridToolbar()
        ' Invalidate(True) repaints the drawing form and its child controls, so the grid change
        ' shows at once.
        GetActiveFrmDraw()?.Invalidate(True)
    End Sub

    ''' <summary>
    ''' The button state comes only from the active project, so calling this after any project
    ''' switch or grid change keeps it correct. The Nothing check covers calls made before the
    ''' toolbar exists.
    ''' </summary>
    Private Sub SyncDrawingGridToolbar()
        If btnDrawingGrid Is Nothing Then Return
        Dim project = GetActiveProyecto()
        btnDrawingGrid.IsEnabled = project IsNot Nothing
        btnDrawingGrid.IsChecked = project IsNot Nothing AndAlso project.DrawingGrid.Enabled
        ' When the grid is active, the tooltip includes the current step. Otherwise it shows the
        ' plain title.
        btnDrawingGrid.ToolTip = If(project IsNot Nothing AndAlso project.DrawingGrid.Enabled,
                                    LocalizationService.T("DrawingGrid", "Active", project.DrawingGrid.Step),
                                    LocalizationService.T("DrawingGrid", "Title"))
        ' The automation name mirrors the tooltip, so screen readers announce the same text,
        ' including the step.
        AutomationProperties.SetName(btnDrawingGrid, CStr(btnDrawingGrid.ToolTip))
    End Sub

#Region "DXF export"

    ''' <summary>
    ''' The exporter runs on a worker task behind a modal progress window. The result or failure is
    ''' read only after that window closes.
    ''' </summary>
    Private Sub ExportVisibleDxf()
        Dim project = GetActiveProyecto()
        If project Is Nothing Then
            MostrarMensajeTemporal(LocalizationService.T("DxfExport", "NoProject"), 5)
            Return
        End If

        Dim title = LocalizationService.T("DxfExport", "Title")
        ' A blank or whitespace-only project name falls back to "RecMin". Each invalid file name
        ' character is then replaced with "_". Example: "Pit A/B" becomes "Pit A_B.dxf".
        Dim baseName = If(String.IsNullOrWhiteSpace(project.Nombre), "RecMin", project.Nombre)
        For Each invalidChar In Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(invalidChar, "_"c)
        Next

        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Title = title,
            .Filter = "DXF 3D (*.dxf)|*.dxf",
            .DefaultExt = ".dxf",
            .AddExtension = True,
            .OverwritePrompt = True,
            .FileName = baseName & ".dxf",
            .InitialDirectory = _fileFolders.InitialDirectory(project, "DXF")
        }
        ' ShowDialog returns a nullable Boolean, so "<> True" treats both False and Nothing as a
        ' cancel.
        If dialog.ShowDialog(Me) <> True Then Return

        ' The worker closure assigns this variable. It is only read in the Succeeded branch, after
        ' the task has finished.
        Dim exportResult As QuavaRex.Dxf.DxfExportReport = Nothing
        ' The same cancellation token goes to Task.Run and to Export, so cancelling can stop the
        ' task before it starts or while the export is running. The reporter argument is not used
        ' by this export.
        Dim progress As New GeometryExportProgressWindow(
            Function(progressReporter, token) Task.Run(
                Sub()
                    exportResult = QuavaRex.Dxf.DxfExporter.Export(project, dialog.FileName, token)
                End Sub, token),
            "DxfExport") With {.Owner = Me}
        ' Theme brushes are copied only when found. TryFindResource returns Nothing for a missing
        ' key instead of throwing.
        For Each brushKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            Dim brush = TryFindResource(brushKey)
            If brush IsNot Nothing Then progress.Resources(brushKey) = brush
        Next
        progress.ShowDialog()

        If progress.Failure IsNot Nothing Then
            ' The failure message "DXF_EMPTY" is a marker that is replaced with localized text.
            ' Any other exception message is shown as it is.
            Dim message = If(progress.Failure.Message = "DXF_EMPTY",
                             LocalizationService.T("DxfExport", "Empty"),
                             progress.Failure.Message)
            MessageBox.Show(Me, message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf progress.Succeeded Then
            ' Remembering the folder only after a successful export means the next dialog for this
            ' project opens in that folder.
            _fileFolders.Remember(project, "DXF", dialog.FileName)
            ' The "Report" format receives, in order, the file path, entity count, invalid count,
            ' raster group count and textured group count.
            Dim message = String.Format(LocalizationService.T("DxfExport", "Report"),
                                         dialog.FileName,
                                         exportResult.Entities,
                                         exportResult.Invalid,
                                         exportResult.RasterGroups,
                                         exportResult.TexturedGroups)
            MessageBox.Show(Me, message, title, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

#End Region

#Region "Bloque economico"

    ' Dialogo no modal de criterios economicos del bloque.
    ' El calculo se hace en segundo plano.
    Private Sub StartEconomicBlock(sender As Object, e As RoutedEventArgs)
        ' Only one economic block run is allowed per project. A background calculation already
        ' registered for the project brings its window forward, and an open dialog is reactivated
        ' instead of being duplicated.
        e.Handled = True
        Dim view = GetActiveWinFormsView()
        Dim project = view?.Proyecto
        If project Is Nothing Then Return
        Dim existing = BackgroundCalculation.Find(project, "EconomicBlocks")
        If existing IsNot Nothing Then
            existing.ShowWindow()
            Return
        End If
        If _economicBlockDialog IsNot Nothing Then
            _economicBlockDialog.Activate()
            Return
        End If
        ' The first selected Bloque entity sets the starting group, and -1 means none. Example:
        ' with blocks from groups 3 and 5 selected, in that order, the dialog starts on group 3.
        Dim groupIndex = project.SelectedEntities.Where(Function(r) r.Tipo = TipoEntidad.Bloque).Select(Function(r) r.GroupIndex).DefaultIfEmpty(-1).First()
        Dim dialog As New EconomicBlockDialog(project, groupIndex,
            Sub(parameterizedGroupIndex) ShowNewGroup(view, TipoEntidad.Bloque, parameterizedGroupIndex), Nothing) With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            ' Unlike TryFindResource used elsewhere, FindResource throws if either brush key is
            ' missing.
            dialog.Resources(key) = FindResource(key)
        Next
        ' The field is set before Show, so a second click while the dialog is open only activates
        ' it.
        _economicBlockDialog = dialog
        AddHandler dialog.Closed,
                   Sub(s, args)
                       ' Cleared so the next click opens a new dialog (unless a newer one took the field).
                       If _economicBlockDialog Is dialog Then _economicBlockDialog = Nothing
                       ' The view is reset through ShowNewGroup with no entity type and index -1.
                       ShowNewGroup(view, Nothing, -1)
                       Me.Activate()
                       ' The window is activated once right away and again at ApplicationIdle,
                       ' after the closing dialog's own focus handling has run, so the main window
                       ' ends up in front.
                       Dispatcher.BeginInvoke(New Action(AddressOf Me.Activate),
                                              System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                   End Sub
        dialog.Show()
    End Sub

    ''' <summary>
    ''' The field is cleared before LeaveProject, so the Closed handler's identity check no longer
    ''' matches and the next start opens a new dialog. With no dialog open, the call does nothing.
    ''' </summary>
    Private Sub CancelEconomicBlock()
        Dim dialog = _economicBlockDialog
        _economicBlockDialog = Nothing
        dialog?.LeaveProject()
    End Sub
#End Region

#Region "Modificar elementos - WPF"

    ''' <summary>
    ''' Builds one toggle per element kind (Vertex, Edge, ContinuousLine, Face) and per action
    ''' (Move, Delete). Each enum name sets the button Name, the "Edit.&lt;name&gt;" text key and
    ''' the lowercase icon key, so renaming an enum member changes all three.
    ''' </summary>
    Private Function CrearToolbarEdicionWpf() As Border
        Dim buttonsPanel = New UniformGrid With {
            .Columns = 1,
            .Margin = New Thickness(1)
        }

        For Each kind In {GeometryElementKind.Vertex,
                          GeometryElementKind.Edge,
                          GeometryElementKind.ContinuousLine,
                          GeometryElementKind.Face}
            Dim kindText = kind.ToString()
            buttonsPanel.Children.Add(
                Btn("editElement" & kindText,
                    LocalizationService.T("MainWindow", "Edit." & kindText),
                    "element_" & kindText.ToLowerInvariant(),
                    AddressOf ElementEditing_Click,
                    True))
        Next
        For Each action In {GeometryEditAction.Move, GeometryEditAction.Delete}
            Dim actionText = action.ToString()
            buttonsPanel.Children.Add(
                Btn("editElement" & actionText,
                    LocalizationService.T("MainWindow", "Edit." & actionText),
                    "element_" & actionText.ToLowerInvariant(),
                    AddressOf ElementEditing_Click,
                    True))
        Next
        ActualizarEstadoUndoRedo()

        Return New Border With {
            .Name = "tbEdicion",
            .Child = buttonsPanel,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1)
        }
    End Function

    ''' <summary>
    ''' A project switch moves the three event subscriptions from the old project to the new one and
    ''' deactivates the old editor, so editing does not stay active on a project that is no longer
    ''' shown. The ReferenceEquals check means repeated calls for the same project never add
    ''' duplicate handlers.
    ''' </summary>
    Private Sub SyncElementEditingToolbar()
        Dim project = GetActiveProyecto()
        If Not ReferenceEquals(project, _elementEditingProject) Then
            If _elementEditingProject IsNot Nothing Then
                RemoveHandler _elementEditingProject.ElementEditor.Changed, AddressOf ElementEditorChanged
                RemoveHandler _elementEditingProject.EntitySelection.Changed, AddressOf ElementEditorChanged
                RemoveHandler _elementEditingProject.CommandManager.HistoryChanged, AddressOf EditingHistoryChanged
                _elementEditingProject.ElementEditor.Deactivate()
            End If

            _elementEditingProject = project

            If project IsNot Nothing Then
                AddHandler project.ElementEditor.Changed, AddressOf ElementEditorChanged
            End If
            If project IsNot Nothing Then
                AddHandler project.EntitySelection.Changed, AddressOf ElementEditorChanged
            End If
            If project IsNot Nothing Then
                AddHandler project.CommandManager.HistoryChanged, AddressOf EditingHistoryChanged
            End If
        End If

        If _leftToolbars.ContainsKey(LeftToolbarKind.Edicion) Then
            Dim editor = project?.ElementEditor
            For Each button In _leftToolbars(LeftToolbarKind.Edicion).Grid.Children.OfType(Of ToggleButton)()
                ' Names whose suffix is not a GeometryElementKind are parsed as GeometryEditAction
                ' with Enum.Parse, which throws. Every toggle in this grid must therefore carry
                ' one of the two enum names.
                Dim value = button.Name.Substring("editElement".Length)
                Dim kind As GeometryElementKind
                If [Enum].TryParse(value, kind) Then
                    button.IsEnabled = editor IsNot Nothing AndAlso editor.CanEdit(kind)
                    button.IsChecked = editor IsNot Nothing AndAlso editor.Kind = kind
                Else
                    Dim action = CType([Enum].Parse(GetType(GeometryEditAction), value), GeometryEditAction)
                    ' Action buttons stay usable during any active edit, or before one starts when
                    ' the editor reports that groups can be edited with that action.
                    button.IsEnabled = editor IsNot Nothing AndAlso (editor.IsActive OrElse editor.CanEditGroups(action))
                    button.IsChecked = editor IsNot Nothing AndAlso editor.Action = action
                End If
            Next
            ActualizarEstadoUndoRedo()
            SyncElementSelectionToolbar()
            UpdateLineToolbarAvailability()
            UpdatePointsToolbarAvailability()

            ' _lastEditingActive detects when editing starts or stops, so the heavier toolbar
            ' visibility updates run only when IsActive flips. Example: false→true runs them once,
            ' and later Changed events while still active skip them.
            Dim editingActive = editor IsNot Nothing AndAlso editor.IsActive
            If editingActive <> _lastEditingActive Then
                _lastEditingActive = editingActive
                UpdateEncajesToolbarFromProject()
                UpdateLeftToolbarsVisibilityFromProject()
            End If
        End If
    End Sub

    ''' <summary>
    ''' HistoryChanged may be raised off the UI thread. In that case the same method is queued on
    ''' the dispatcher and re-enters there, passing the CheckAccess test.
    ''' </summary>
    Private Sub EditingHistoryChanged()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf EditingHistoryChanged))
            Return
        End If
        ActualizarEstadoUndoRedo()
    End Sub

    ''' <summary>
    ''' Uses the same dispatcher hop as the history handler, then refreshes the toolbar, the 2D
    ''' form, the 3D overlay and the multi-editing overlays in turn.
    ''' </summary>
    Private Sub ElementEditorChanged()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf ElementEditorChanged))
            Return
        End If

        SyncElementEditingToolbar()
        Dim view = GetActiveWinFormsView()
        view?.Frm?.RefreshElementEditingState()
        view?.View3D?.UpdateElementEditingOverlay3D()
        view?.RefreshMultipleEditingOverlays()

        ' The selection count is announced only while editing is active and only when the count
        ' changed. Example: going from 0 to 3 shows "Select.Count" with 3, and a later event with
        ' the count still at 3 shows nothing.
        If _elementEditingProject IsNot Nothing AndAlso
           _elementEditingProject.ElementEditor.IsActive AndAlso
           _lastElementSelectionCount <> _elementEditingProject.ElementEditor.SelectedCount Then
            _lastElementSelectionCount = _elementEditingProject.ElementEditor.SelectedCount
            MostrarMensajeTemporal(LocalizationService.T("MainWindow", "Select.Count",
                                                         _lastElementSelectionCount), 6)
        End If
        ' A non-empty LastError is shown again on every Changed event for as long as it stays set.
        If _elementEditingProject IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(_elementEditingProject.ElementEditor.LastError) Then
            MostrarMensajeTemporal(_elementEditingProject.ElementEditor.LastError, 6)
        End If

    End Sub

    ''' <summary>
    ''' Any section drawing in progress is cancelled in 3D and 2D, and the draw toggles are
    ''' released, before the editor mode changes.
    ''' </summary>
    Private Sub ElementEditing_Click(sender As Object, e As RoutedEventArgs)
        GetActiveWinFormsView()?.View3D?.CancelSectionDrawing3D()
        GetActiveFrmDraw()?.CancelSectionDrawing()

        Dim project = GetActiveProyecto()
        Dim view = GetActiveWinFormsView()
        If project Is Nothing OrElse view Is Nothing Then Return

        Dim button = CType(sender, ToggleButton)
        Dim value = button.Name.Substring("editElement".Length)
        ' IsChecked has already flipped and is nullable. The If operator treats False or Nothing
        ' as "off", which maps to None. Example: clicking a checked Edge button calls
        ' SetKind(None).
        Dim active = button.IsChecked
        btnDraw.IsChecked = False
        btnDrawPoints.IsChecked = False
        view.Frm.PrepareElementEditing()

        ' Inicio de edicion: cerrar el dialogo de superficie por bancos y cancelar
        ' cualquier seleccion de vertice en curso.
        _benchedSurfaceDialog?.Close()
        view.Frm.CancelBenchedSurfaceVertexSelection(False)
        view.View3D.CancelBenchedSurfaceVertexSelection(False)

        Dim editor = project.ElementEditor
        Dim kind As GeometryElementKind
        If [Enum].TryParse(value, kind) Then
            editor.SetKind(If(active, kind, GeometryElementKind.None))
        Else
            Dim action = CType([Enum].Parse(GetType(GeometryEditAction), value), GeometryEditAction)
            editor.SetAction(If(active, action, GeometryEditAction.None))
        End If
        ' The instructions stay for 8 seconds, with separate text when the editor is editing
        ' groups.
        MostrarMensajeTemporal(
            LocalizationService.T("MainWindow",
                                  If(editor.IsEditingGroups,
                                     "Edit.GroupsInstructions",
                                     "Edit.Instructions")), 8)

        ' Sincronizar con los botones exteriores.
        SyncElementEditingToolbar()
    End Sub

#End Region

#Region "Seleccion de elementos - WPF"

    ''' <summary>
    ''' The three mode buttons are toggles. Clear is a plain button, which is why the selection sync
    ''' and click code cast to ToggleButton only for the other three.
    ''' </summary>
    Private Function CrearToolbarSeleccionElementosWpf() As Border
        Dim buttonsPanel = New UniformGrid With {
            .Columns = 1,
            .Margin = New Thickness(1)
        }

        For Each mode In {GeometrySelectionMode.Pointer,
                          GeometrySelectionMode.Rectangle,
                          GeometrySelectionMode.Polygon}
            Dim modeText = mode.ToString()
            buttonsPanel.Children.Add(
                Btn("selectElement" & modeText,
                    LocalizationService.T("MainWindow", "Select." & modeText),
                    "element_select" & modeText.ToLowerInvariant(),
                    AddressOf ElementSelection_Click,
                    True))
        Next
        buttonsPanel.Children.Add(
            Btn("selectElementClear",
                LocalizationService.T("MainWindow", "Select.Clear"),
                "element_selectclear",
                AddressOf ElementSelection_Click,
                False))

        Return New Border With {
            .Name = "tbSeleccionElementos",
            .Child = buttonsPanel,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1)
        }
    End Function

    ''' <summary>
    ''' The toolbar follows the editor's own selection while it is active and not editing groups,
    ''' and the project's EntitySelection while the editor is inactive. During group editing, every
    ''' button is disabled and unchecked. Clear is enabled only when the selection it would clear is
    ''' non-empty. Example: with the editor inactive and 2 entities selected, Clear is enabled.
    ''' </summary>
    Private Sub SyncElementSelectionToolbar()
        If Not _leftToolbars.ContainsKey(LeftToolbarKind.SeleccionElementos) Then Return

        Dim project = GetActiveProyecto()
        Dim editor = project?.ElementEditor
        For Each element As Control In _leftToolbars(LeftToolbarKind.SeleccionElementos).Grid.Children
            Dim value = element.Name.Substring("selectElement".Length)
            Dim enabled = editor IsNot Nothing AndAlso editor.IsActive AndAlso Not editor.IsEditingGroups
            Dim outEditor = editor IsNot Nothing AndAlso Not editor.IsActive
            ' The "Clear" test short-circuits, so the counts are read only for the Clear button.
            ' In the inactive case, project is not Nothing because editor came from it.
            element.IsEnabled = (enabled OrElse outEditor) AndAlso
                                (Not value = "Clear" OrElse
                                 If(enabled, editor.SelectedCount > 0, project.SelectedEntities.Count > 0))
            Dim button = TryCast(element, ToggleButton)
            If button IsNot Nothing Then
                ' Enum.Parse never sees "Clear", because that button is not a ToggleButton and
                ' TryCast returns Nothing.
                button.IsChecked = (enabled OrElse outEditor) AndAlso
                                   If(enabled, editor.SelectionMode, project.EntitySelection.Mode) = CType([Enum].Parse(GetType(GeometrySelectionMode), value), GeometrySelectionMode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The mode falls back to Pointer, so unchecking any mode toggle returns to Pointer. Example:
    ''' unchecking Rectangle calls SetMode(Pointer).
    ''' </summary>
    Private Sub ElementSelection_Click(sender As Object, e As RoutedEventArgs)
        Dim project = GetActiveProyecto()
        Dim editor = project?.ElementEditor
        If editor Is Nothing Then Return

        Dim button = CType(sender, Control)
        Dim value = button.Name.Substring("selectElement".Length)
        Dim mode = GeometrySelectionMode.Pointer
        If Not value = "Clear" AndAlso CType(button, ToggleButton).IsChecked = True Then mode = CType([Enum].Parse(GetType(GeometrySelectionMode), value), GeometrySelectionMode)

        ' With the editor inactive, the buttons act on project entity selection. Competing 2D
        ' picks (rosette origin, benched surface vertex) are cancelled, and both views are
        ' prepared before the mode is set.
        If Not editor.IsActive Then
            If value = "Clear" Then
                project.EntitySelection.Clear()
            Else
                GetActiveFrmDraw()?.CancelRosetteOriginSelection(True)
                GetActiveFrmDraw()?.CancelBenchedSurfaceVertexSelection(False)
                GetActiveFrmDraw()?.PrepareElementEditing()
                GetActiveWinFormsView()?.View3D?.PrepareEntitySelection()
                project.EntitySelection.SetMode(mode)
                MostrarMensajeTemporal(LocalizationService.T(
                    "MainWindow", "Select." & project.EntitySelection.Mode.ToString() & "Hint"), 10)
            End If
            SyncElementSelectionToolbar()
            Return
        End If

        ' With the editor active, Clear and the mode change go to the editor's own element
        ' selection instead.
        If value = "Clear" Then
            editor.ClearSelection()
        Else
            editor.SetSelectionMode(mode)
            MostrarMensajeTemporal(LocalizationService.T(
                "MainWindow", "Select." & editor.SelectionMode.ToString() & "Hint"), 10)
        End If
        SyncElementSelectionToolbar()
    End Sub

#End Region

#Region "Construcciones 3D"

    ''' <summary>
    ''' The event is marked handled, and the dialog opens with the default index -1.
    ''' </summary>
    Private Sub StartEllipsoid(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        OpenEllipsoid()
    End Sub

    ''' <summary>
    ''' The index is passed to the dialog unchanged. The callback shows the group as a Triangulo
    ''' entity in the view. Any exception from building or showing the dialog is reported with the
    ''' dialog's title instead of being thrown further.
    ''' </summary>
    Public Sub OpenEllipsoid(Optional index As Integer = -1)
        Dim view = GetActiveWinFormsView()
        Dim project = view?.Proyecto
        If project Is Nothing Then Return
        Try
            Dim dialog = New EllipsoidDialog(project,
                                             Sub(parameterizedIndex) ShowNewGroup(view, TipoEntidad.Triangulo, parameterizedIndex),
                                             index) With {.Owner = Me}
            ' The preview background brush is copied along with the theme brushes. Any key that is
            ' not found is skipped.
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush", "ModelPreviewBackgroundBrush"}
                Dim brush = TryFindResource(key)
                If brush IsNot Nothing Then dialog.Resources(key) = brush
            Next
            dialog.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, EllipsoidDialog.T("Title"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a key and its format arguments to the "EntityFileExport" section of the
    ''' localization service.
    ''' </summary>
    Private Shared Function EntityExportText(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("EntityFileExport", key, args)
    End Function

#End Region

End Class
