' Wires the window's block, note, layer, volume and deposit commands to their dialogs and routes
' the Delete key to the active project's element editor. Most Start handlers for the block tools
' share one flow: mark the event handled, bring an already open dialog forward, otherwise read the
' active view's project, pick the first selected block group, build a themed modeless dialog,
' store it in a field, hook its Closed event and show it. Each such field holds at most one open
' dialog of its kind, and the matching Cancel method clears that field and deactivates the
' dialog's project. Table import, layer loading and closed-triangle volume use modal dialogs that
' are not kept in fields.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports MelviLor
Imports GalvaRo.Earthworks.BenchedSurface
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shows the benched-surface diagnostic of a line group and refreshes the view.
    ''' </summary>
    Private Sub ShowBenchedDiagnostic(view As DrawViewWinForms, sourceIndex As Integer, diagnostic As BenchedSurfaceDiagnostic)
        ' sourceIndex must be a valid index into the project's line groups, or reading the group
        ' name fails. The group label then prefixes each of the three strings passed to Show,
        ' joined with " · ".
        Dim proyecto = view.Proyecto
        Dim groupName = proyecto.Lineas.Groups(sourceIndex).Name
        Dim surfaceLabel = BenchedSurfaceDialog.Text("Diagnostic.Node", groupName)
        Dim typeName = BenchedSurfaceDialog.Text("Diagnostic.Points")
        ' Approximate diagnostics are titled with the Region text and exact ones with the Problem
        ' text.
        Dim defectName = BenchedSurfaceDialog.Text(If(diagnostic.IsApproximate, "Diagnostic.Region", "Diagnostic.Problem"))
        Dim windowTitle = BenchedSurfaceDialog.Text("Diagnostic.Source")
        proyecto.BenchedDiagnostic.Show(diagnostic, surfaceLabel & " · " & typeName, surfaceLabel & " · " & defectName, surfaceLabel & " · " & windowTitle)
        ' The project is marked modified, then the tree is rebuilt with the line group at
        ' sourceIndex, then the view is refreshed.
        proyecto.NotifyProyectoModificado()
        view.RebuildTreeFromProyecto(TipoEntidad.Linea, sourceIndex)
        RefreshAfterProjectChange(view)
    End Sub
    ''' <summary>
    ''' Shows a temporary message when benched-surface selection is canceled in the active view.
    ''' </summary>
    Private Sub OnBenchedSurfaceSelectionCanceled(sender As Object, e As EventArgs)
        Dim view = GetActiveWinFormsView()
        If view Is Nothing Then Return
        ' Cancellations raised by anything other than the active view's form or its 3D view are
        ' ignored, so a cancel in a background view shows no message.
        If Not Object.ReferenceEquals(sender, view.Frm) AndAlso Not Object.ReferenceEquals(sender, view.View3D) Then Return
        MostrarMensajeTemporal(LocalizationService.T("MainWindow", "BenchedSurface.Canceled"), 3)
    End Sub

    Private Sub StartBlockDatabase(sender As Object, e As RoutedEventArgs)
        ' Marked handled before any early return, so the routed event stops here even when nothing
        ' opens.
        e.Handled = True
        ' A second click reuses the open dialog instead of creating another one.
        If _blockDatabaseDialog IsNot Nothing Then
            _blockDatabaseDialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        ' Index of the first selected block group, or -1 when no block is selected; for a
        ' selection of line group 2, block group 5 and block group 7, the result is 5.
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        Dim dialog As New BlockDatabaseDialog(proyecto, selected, Nothing, Nothing, Nothing) With {.Owner = Me}
        ' Both brushes are copied from this window's resource lookup into the dialog's own
        ' resources; FindResource throws if either key cannot be found.
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        ' The field is set before Show, so a repeated click while the dialog is open takes the
        ' Activate branch.
        _blockDatabaseDialog = dialog
        AddHandler dialog.Closed, AddressOf BlockDatabaseDialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockDatabase()
        ' The field is cleared before DeactivateProject runs, so the next Start call builds a
        ' fresh dialog; the null-conditional call does nothing when no dialog is open.
        Dim dialog = _blockDatabaseDialog
        _blockDatabaseDialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub StartBlockEnvelope(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If _blockEnvelopeDialog IsNot Nothing Then
            _blockEnvelopeDialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        ' The dialog reports each group index it creates, and the new group is shown in the view
        ' that was active when the dialog opened.
        Dim callback As Action(Of Integer) = Sub(index) ShowNewGroup(view, Nothing, index)
        Dim dialog As New BlockEnvelopeDialog(proyecto, selected, callback) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        _blockEnvelopeDialog = dialog
        AddHandler dialog.Closed, AddressOf BlockEnvelopeDialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockEnvelope()
        Dim dialog = _blockEnvelopeDialog
        _blockEnvelopeDialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub StartBlockFieldFilter(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If _blockFieldFilterDialog IsNot Nothing Then
            _blockFieldFilterDialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        Dim callback As Action(Of Integer) = Sub(index) ShowNewGroup(view, Nothing, index)
        Dim dialog As New BlockFieldFilterDialog(proyecto, selected, callback) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        _blockFieldFilterDialog = dialog
        AddHandler dialog.Closed, AddressOf BlockFieldFilterDialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockFieldFilter()
        Dim dialog = _blockFieldFilterDialog
        _blockFieldFilterDialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub StartBlockInformation(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If _blockInformationDialog IsNot Nothing Then
            _blockInformationDialog.Activate()
            Return
        End If
        ' No callback is passed to this dialog, so only the project is kept and not the view.
        Dim proyecto = GetActiveWinFormsView()?.Proyecto
        If proyecto Is Nothing Then Return
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        Dim dialog As New BlockInformationDialog(proyecto, selected, Nothing, Nothing) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        _blockInformationDialog = dialog
        AddHandler dialog.Closed, AddressOf BlockInformationDialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockInformation()
        Dim dialog = _blockInformationDialog
        _blockInformationDialog = Nothing
        dialog?.DeactivateProject()
    End Sub


    Private Sub BlockNoteToolbar_Click(sender As Object, e As RoutedEventArgs)
        ' The button's name chooses everything: a "blk" prefix targets blocks, otherwise notes,
        ' and the suffix save, delete or copy picks the operation, so a button named "blksave"
        ' saves blocks to an .rmrx file.
        Dim button = TryCast(sender, FrameworkElement)
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If button Is Nothing OrElse proyecto Is Nothing Then Return
        Dim isBlock = button.Name.StartsWith("blk")
        Dim action = If(isBlock, TipoEntidad.Bloque, TipoEntidad.Nota)
        Dim textPrefix = If(isBlock, "BlockToolbarActions.", "NoteToolbarActions.")
        Try
            Dim nodes = EntityNodeToolbarOperations.Nodes(proyecto, action)
            ' When there are no nodes, a message is shown and no save, delete or copy is
            ' attempted.
            If nodes.Count = 0 Then
                MostrarMensajeTemporal(TranslateMainWindow(textPrefix & "Empty"), 5)
            ElseIf button.Name.EndsWith("save") Then
                Dim dialog As New SaveFileDialog() With {
                    .InitialDirectory = _fileFolders.InitialDirectory(proyecto, "RMRX"),
                    .Title = TranslateMainWindow(textPrefix & "Save"),
                    .Filter = TranslateMainWindow("SaveRmrx.Filter"),
                    .DefaultExt = ".rmrx",
                    .AddExtension = True,
                    .FileName = If(isBlock, "Bloques.rmrx", "Notas.rmrx")
                }
                ' ShowDialog returns a nullable Boolean; only a True result saves.
                If dialog.ShowDialog(Me) Then
                    EntityNodeToolbarOperations.Document(proyecto, action).Save(dialog.FileName)
                    ' The folder is remembered only after a successful save, so a canceled dialog
                    ' leaves it unchanged.
                    _fileFolders.Remember(proyecto, "RMRX", dialog.FileName)
                    MostrarMensajeTemporal(TranslateMainWindow(textPrefix & "Saved"), 5)
                End If
            ElseIf button.Name.EndsWith("delete") Then
                ' The refresh runs only when DeleteAll reports that it deleted something.
                If EntityNodeToolbarOperations.DeleteAll(proyecto, action, TranslateMainWindow(textPrefix & "DeleteCommand")) Then
                    PostImportRefresh(view)
                End If
            ElseIf button.Name.EndsWith("copy") Then
                RecMinImporter.CopiarSeleccionAlPortapapeles(proyecto, nodes)
                MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
            End If
        Catch ex As Exception
            ' Any failure in the listing, save, delete or copy is reported in a message box rather
            ' than propagated.
            MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
        End Try
    End Sub

    Private Sub StartBlockSurfaceCone(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If _blockSurfaceConeDialog IsNot Nothing Then
            _blockSurfaceConeDialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        Dim callback As Action(Of Integer) = Sub(index) ShowNewGroup(view, Nothing, index)
        ' Follows the same single-instance flow as the other block dialogs, with one extra Nothing
        ' constructor argument.
        Dim dialog As New BlockSurfaceConeDialog(proyecto, selected, callback, Nothing) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        _blockSurfaceConeDialog = dialog
        AddHandler dialog.Closed, AddressOf BlockSurfaceConeDialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockSurfaceCone()
        Dim dialog = _blockSurfaceConeDialog
        _blockSurfaceConeDialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub StartBlockT3(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If _blockT3Dialog IsNot Nothing Then
            _blockT3Dialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        Dim selected = proyecto.SelectedEntities.
            Where(Function(r) r.Tipo = TipoEntidad.Bloque).
            Select(Function(r) r.GroupIndex).
            DefaultIfEmpty(-1).
            First
        ' New groups created by this dialog are shown through the same callback pattern as the
        ' envelope and field filter dialogs.
        Dim callback As Action(Of Integer) = Sub(index) ShowNewGroup(view, Nothing, index)
        Dim dialog As New BlockT3Dialog(proyecto, selected, callback) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        _blockT3Dialog = dialog
        AddHandler dialog.Closed, AddressOf BlockT3Dialog_Closed
        dialog.Show()
    End Sub

    Private Sub CancelBlockT3()
        Dim dialog = _blockT3Dialog
        _blockT3Dialog = Nothing
        dialog?.DeactivateProject()
    End Sub

    Private Sub AddBlockTableImportMenu(parent As ItemsControl)
        Dim item = New MenuItem With {.Name = "mimportBlockModel", .Header = BlockTableImportDialog.T("Title")}
        ' The menu item is passed to RequireActiveProject before its click handler is attached and
        ' it is added to the menu.
        RequireActiveProject(item)
        AddHandler item.Click, AddressOf StartBlockTableImport
        parent.Items.Add(item)
    End Sub

    Private Sub StartBlockTableImport(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim view = GetActiveWinFormsView()
        Dim proyecto = view?.Proyecto
        If proyecto Is Nothing Then Return
        ' Modal dialog; the callback refreshes the view that was active when the import started.
        Dim dialog As New BlockTableImportDialog(proyecto, Sub() RefreshAfterProjectChange(view)) With {.Owner = Me}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        dialog.ShowDialog()
    End Sub

    Private Sub OpenCapa()
        ' An import into a viewport targets that viewport's view; opening into a new project has
        ' no target view; otherwise the active view is used. Its project's default deposit
        ' preselects the dialog.
        Dim targetView = If(_viewportImport IsNot Nothing, _viewportImport.View, If(_abrirNuevoProyecto, Nothing, GetActiveWinFormsView()))
        Dim dialog As New CapaDialog(targetView?.Proyecto?.DefaultDeposit) With {
            .Owner = Me
        }
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceKey) = FindResource(resourceKey)
        Next
        Dim load As Boolean = False
        ' The modal dialog runs inside RunMemoryAction, and its result is captured through the
        ' lambda into load.
        RunMemoryAction(MemoryMonitorWindow.T("Load"), CapaDialog.T("Open"), Sub() load = dialog.ShowDialog())
        If load AndAlso dialog.LoadedGroup IsNot Nothing Then
            If _viewportImport IsNot Nothing Then
                ' In viewport import the loaded group becomes layer 0 of a temporary project that
                ' is disposed after transfer; the deposit is remembered only when the transfer
                ' reports more than zero items.
                Using capa As New ProyectoGeom()
                    capa.Capas.Groups.Add(dialog.LoadedGroup)
                    capa.EnsureDrawItem(TipoEntidad.Capa, 0)
                    If ViewportImportTransfer.Add(capa, _viewportImport.View.Proyecto, _viewportImport.Window, ViewportImportText("Title")) > 0 Then
                        _viewportImport.View.Proyecto.RememberDeposit(dialog.SelectedDeposit)
                    End If
                End Using
                PostImportRefresh(_viewportImport.View)
            Else
                ' ObtenerProyectoDestino supplies the target view, which may be a new project when
                ' _abrirNuevoProyecto is set.
                Dim target = ObtenerProyectoDestino(_abrirNuevoProyecto, CapaDialog.T("Title"))
                If target?.Proyecto IsNot Nothing Then
                    Dim proyecto = target.Proyecto
                    ' Snapshots before and after the addition let BuildAddedGroupsCommand describe
                    ' the change for undo; if it returns Nothing, no command is registered.
                    Dim snapshot = ImportEditService.TakeSnapshot(proyecto)
                    ' The count taken before the Add is the new group's index: with three existing
                    ' layers the loaded one lands at index 3, and that index is used for the draw
                    ' item and the selection.
                    Dim groupCount = proyecto.Capas.Groups.Count
                    proyecto.Capas.Groups.Add(dialog.LoadedGroup)
                    proyecto.RememberDeposit(dialog.SelectedDeposit)
                    proyecto.EnsureDrawItem(TipoEntidad.Capa, groupCount)
                    Dim command = ImportEditService.BuildAddedGroupsCommand(proyecto, snapshot, ImportEditService.TakeSnapshot(proyecto), CapaDialog.T("Open"))
                    If command IsNot Nothing Then proyecto.RegistrarComandoEjecutado(command)
                    ' Limits are recomputed after the group is added and before the view is fitted
                    ' with VerTodoGlobal.
                    proyecto.RecalcularLimites3D()
                    proyecto.SetSelection(New EntityRef() {New EntityRef With {.Tipo = TipoEntidad.Capa, .GroupIndex = groupCount}})
                    proyecto.NotifyProyectoModificado()
                    PostImportRefresh(target)
                    target.VerTodoGlobal()
                End If
            End If
        End If
    End Sub


    Public Sub StartClosedTriangleVolume(Optional project As ProyectoGeom = Nothing, Optional sourceIndex As Integer = -1)
        ' Uses the given project or falls back to the active one; with neither, nothing opens. A
        ' sourceIndex of -1 is passed through unchanged.
        Dim proyecto = project
        If proyecto Is Nothing Then
            proyecto = GetActiveProyecto()
        End If
        If proyecto Is Nothing Then
            Exit Sub
        Else
            Dim fx As New ClosedTriangleVolumeDialog(proyecto, sourceIndex, Nothing) With {.Owner = Me}
            For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
                fx.Resources(resourceKey) = FindResource(resourceKey)
            Next
            Dim viewwf = GetActiveWinFormsView()
            ' Error meshes reported by the dialog are shown as triangle groups in the view that
            ' was active when the dialog opened.
            AddHandler fx.ErrorMeshGenerated, Sub(index) ShowNewGroup(viewwf, TipoEntidad.Triangulo, index)
            fx.ShowDialog()
        End If

    End Sub

    Private Sub AddDatabaseConnectionsMenu(menu As ItemsControl)
        Dim item = New MenuItem With {.Name = "meditDatabaseConnections"}
        item.Header = DatabaseConnectionsDialog.T("Title")
        AddHandler item.Click, AddressOf DatabaseConnections_Click
        ' A separator is inserted before the item on every call.
        menu.Items.Add(New Separator())
        menu.Items.Add(item)
    End Sub

    Friend Shared Function IsEditingText(source As DependencyObject) As Boolean
        ' Walks up from source, using visual parents for Visual and Visual3D nodes and logical
        ' parents otherwise, and returns True at the first TextBoxBase, PasswordBox or ComboBox; a
        ' Nothing source returns False.
        Dim current = source
        Do Until current Is Nothing
            If TypeOf current Is TextBoxBase OrElse TypeOf current Is PasswordBox OrElse TypeOf current Is ComboBox Then Return True
            current = If(TypeOf current Is Visual OrElse TypeOf current Is Visual3D, VisualTreeHelper.GetParent(current), LogicalTreeHelper.GetParent(current))
        Loop
        Return False
    End Function

    Private Sub DeleteEditingSelection(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        ' Only a fresh, unmodified Delete press that no earlier handler took is considered;
        ' auto-repeat is ignored so holding the key deletes once.
        If e.Handled OrElse e.Key <> System.Windows.Input.Key.Delete OrElse Keyboard.Modifiers <> ModifierKeys.None OrElse e.IsRepeat Then Return
        ' Both the focused element and the event's original source are checked, so Delete inside
        ' any text-editing control keeps its normal meaning.
        If IsEditingText(TryCast(Keyboard.FocusedElement, DependencyObject)) OrElse IsEditingText(TryCast(e.OriginalSource, DependencyObject)) Then Return
        ' Drawing modes own the Delete key; IsDrawingLinearGeometry is read as nullable, so a
        ' missing value counts as not drawing.
        If btnDraw.IsChecked OrElse btnDrawPoints.IsChecked OrElse (GetActiveFrmDraw()?.IsDrawingLinearGeometry IsNot Nothing AndAlso GetActiveFrmDraw().IsDrawingLinearGeometry) Then Return
        Dim proyecto = GetActiveProyecto()
        ' The key is marked handled only when the editor actually deleted something, so otherwise
        ' it keeps routing.
        If proyecto IsNot Nothing AndAlso proyecto.ElementEditor.TryDeleteSelectionFromKeyboard() Then e.Handled = True
    End Sub
    Private Sub AddDepositsMenu(menu As ItemsControl)
        Dim item = New MenuItem With {.Name = "meditDeposits"}
        item.Header = DepositsDialog.T("Title")
        ' Clicking the item opens EditDeposits; unlike the connections menu, no separator is
        ' added.
        AddHandler item.Click, AddressOf EditDeposits
        menu.Items.Add(item)
    End Sub

End Class
