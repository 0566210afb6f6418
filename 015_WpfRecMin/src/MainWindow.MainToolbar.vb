' Builds the main window's project tab headers and document toolbars, and handles renaming,
' closing, theme switching and the Escape key. A tab header is a panel with a title, a hidden name
' editor and a close button. Renaming starts on a double-click or F2 and ends on Enter, Escape or
' loss of focus, and the project's Nombre is the single source for both header controls. All
' toolbar buttons route their clicks to Tool_Click, which tells them apart by their Tag key. Theme
' switching replaces brush resources in the window, and every element linked with
' SetResourceReference follows the change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.IO
Imports System.Threading
Imports MelviLor
Imports RMFreeCore.Diagnostics
Imports OreControl

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns the panel that IniciarEdicionNombreProyecto expects as tab.Header. That method finds
    ''' the first TextBlock and the TextBox tagged "ProjectNameEditor", so renaming only works once
    ''' this panel is set as the tab's Header.
    ''' </summary>
    Private Function CrearHeaderConCerrar(titulo As String, tab As TabItem) As Object
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}

        Dim titleText = New TextBlock With {.Text = titulo, .Margin = New Thickness(0, 0, 6, 0), .VerticalAlignment = VerticalAlignment.Center}
        titleText.Opacity = 1.0
        titleText.FontWeight = FontWeights.Normal

        ' Starts collapsed; only one of title and editor is visible at a time. The Tag is how
        ' IniciarEdicionNombreProyecto tells this editor apart from any other TextBox in the
        ' header.
        Dim titleEditor = New TextBox With {.Text = titulo, .Tag = "ProjectNameEditor", .Visibility = Visibility.Collapsed}
        titleEditor.MinWidth = 100
        titleEditor.MaxWidth = 300
        titleEditor.Margin = New Thickness(0, 0, 6, 0)
        titleEditor.Padding = New Thickness(2, 0, 2, 0)
        titleEditor.VerticalAlignment = VerticalAlignment.Center
        ' Resource references are dynamic, so when AplicarTema replaces these brushes the editor
        ' repaints without being rebuilt.
        titleEditor.SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        titleEditor.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        titleEditor.SetResourceReference(Control.BorderBrushProperty, "ToolbarBorderBrush")

        ' Only a double-click starts editing; single clicks pass through so the tab can still be
        ' selected. Marking it handled keeps the second click from reaching the tab.
        AddHandler titleText.PreviewMouseLeftButtonDown,
            Sub(sender, e)
                If e.ClickCount = 2 Then
                    IniciarEdicionNombreProyecto(tab)
                    e.Handled = True
                End If
            End Sub

        ' The window's own PreviewKeyDown tunnels before this one. If Escape there cancels an
        ' active tool and marks the key handled, this editor never sees it, and editing stays
        ' open.
        AddHandler titleEditor.PreviewKeyDown,
            Sub(sender, e)
                If e.Key = Key.Enter Then
                    FinalizarEdicionNombreProyecto(tab, titleText, titleEditor, True)
                    e.Handled = True
                ElseIf e.Key = Key.Escape Then
                    FinalizarEdicionNombreProyecto(tab, titleText, titleEditor, False)
                    e.Handled = True
                End If
            End Sub

        ' Losing focus commits the text. After Enter or Escape the editor is already collapsed, so
        ' this second call returns at the visibility guard and does not commit a cancelled edit.
        AddHandler titleEditor.LostKeyboardFocus,
            Sub(sender, e)
                FinalizarEdicionNombreProyecto(tab, titleText, titleEditor, True)
            End Sub

        Dim closeBtn = New Button()
        closeBtn.Content = "✕"
        closeBtn.Tag = "CloseProject"
        closeBtn.FontWeight = FontWeights.Bold
        closeBtn.FontSize = 11
        closeBtn.Width = 18
        closeBtn.Height = 18
        closeBtn.Padding = New Thickness(0)
        closeBtn.Margin = New Thickness(0)
        closeBtn.VerticalAlignment = VerticalAlignment.Center
        closeBtn.Background = Brushes.Transparent
        closeBtn.BorderThickness = New Thickness(0)
        closeBtn.Cursor = Cursors.Hand
        closeBtn.ToolTip = TranslateMainWindow("CloseProject.ToolTip")
        closeBtn.Opacity = 1.0

        ' The lambda captures this tab. CerrarTab may still refuse to close it after its prompts.
        AddHandler closeBtn.Click, Sub(sender, e) CerrarTab(tab)

        sp.Children.Add(titleText)
        sp.Children.Add(titleEditor)
        sp.Children.Add(closeBtn)
        ' The foreground is linked after the controls are in the panel; all three follow the
        ' theme's AppForegroundBrush.
        titleText.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        closeBtn.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        tab.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        tab.Opacity = 1.0

        Return sp
    End Function

    ''' <summary>
    ''' Does nothing unless the tab hosts a DrawViewWinForms with a project and its header was built
    ''' by CrearHeaderConCerrar.
    ''' </summary>
    Private Sub IniciarEdicionNombreProyecto(tab As TabItem)
        If tab Is Nothing Then Return
        Dim view = TryCast(tab.Content, DrawViewWinForms)
        Dim proj = view?.Proyecto
        If proj Is Nothing Then Return

        Dim header = TryCast(tab.Header, StackPanel)
        If header Is Nothing Then Return

        Dim titleText = header.Children.OfType(Of TextBlock)().FirstOrDefault()
        Dim titleEditor = header.Children.OfType(Of TextBox)().FirstOrDefault(Function(editor) Object.Equals(editor.Tag, "ProjectNameEditor"))
        If titleText Is Nothing OrElse titleEditor Is Nothing Then Return

        ' If editing is already open, only refocus it, so text already typed is not overwritten by
        ' the stored name.
        If titleEditor.Visibility = Visibility.Visible Then
            titleEditor.Focus()
            titleEditor.SelectAll()
            Exit Sub
        End If

        ' The tab is selected first so the edited tab is the active one. The editor is filled from
        ' proj.Nombre rather than from the header text.
        tabProyectos.SelectedItem = tab
        titleEditor.Text = proj.Nombre
        titleEditor.Visibility = Visibility.Visible
        titleText.Visibility = Visibility.Collapsed
        titleEditor.Focus()
        titleEditor.SelectAll()
    End Sub

    ''' <summary>
    ''' Shared end of an edit: confirmar is True for Enter and lost focus, and False for Escape.
    ''' </summary>
    Private Sub FinalizarEdicionNombreProyecto(tab As TabItem, titleText As TextBlock, titleEditor As TextBox, confirmar As Boolean)
        ' Guards against a second end of the same edit, such as the focus loss that follows Enter.
        If titleEditor.Visibility <> Visibility.Visible Then Return

        ' The header goes back to display mode before the project check, so it is restored even if
        ' the tab no longer has a project.
        titleEditor.Visibility = Visibility.Collapsed
        titleText.Visibility = Visibility.Visible

        Dim view = TryCast(tab.Content, DrawViewWinForms)
        Dim proj = view?.Proyecto
        If proj Is Nothing Then Return

        ' A trimmed blank name is ignored. "  Pit A " becomes "Pit A", but "   " keeps the old
        ' name even when confirmed.
        Dim newName = titleEditor.Text.Trim()
        If confirmar AndAlso newName.Length > 0 Then
            proj.Nombre = newName
        End If

        ' Both controls are reset from the project, so a cancelled edit discards the typed text.
        ' UpdateDocumentTab then refreshes the rest of the tab's display.
        titleText.Text = proj.Nombre
        titleEditor.Text = proj.Nombre
        UpdateDocumentTab(proj)
    End Sub

    ''' <summary>
    ''' Escape cancels at most one active mode per press, in this order: auto-orbit, 2D section
    ''' drawing, 3D section drawing, 3D zoom rectangle, benched-surface generation, then vertex
    ''' selection in the 3D view and then in the 2D form. Each branch marks the key handled, and
    ''' unhandled keys still reach focused controls.
    ''' </summary>
    Private Sub MainWindow_ProjectNamePreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Escape Then
            ' With null-conditional access, a missing view gives Nothing. Nothing = True is not
            ' True, so the branch is skipped.
            If GetActiveWinFormsView()?.View3D?.IsAutoOrbiting = True Then
                GetActiveWinFormsView().View3D.StopAutoOrbit()
                e.Handled = True
                Exit Sub
            End If

            If GetActiveFrmDraw()?.IsDrawingSection = True Then
                GetActiveFrmDraw().CancelSectionDrawing()
                e.Handled = True
                Exit Sub
            End If

            If GetActiveWinFormsView()?.View3D?.IsDrawingSection3D = True Then
                GetActiveWinFormsView().View3D.CancelSectionDrawing3D()
                e.Handled = True
                Exit Sub
            End If

            Dim view3dCancel = GetActiveWinFormsView()
            ' The zoom rectangle is cancelled only while the view is in 3D mode.
            If view3dCancel IsNot Nothing AndAlso view3dCancel.EstaEnVista3D AndAlso view3dCancel.View3D.IsZoomRectangle3DActive Then
                view3dCancel.View3D.CancelZoomRectangle3D()
                e.Handled = True
                Exit Sub
            End If

            ' Generation counts as running while this cancellation field is set; the key is marked
            ' handled before cancelling.
            If _benchedSurfaceGenerationCancellation IsNot Nothing Then
                e.Handled = True
                CancelBenchedSurfaceGeneration()
                Exit Sub
            End If

            Dim frmCancel = GetActiveFrmDraw()
            Dim viewCancel = GetActiveWinFormsView()
            ' The 3D view's vertex selection takes priority over the 2D form's when both are
            ' active.
            If viewCancel IsNot Nothing AndAlso viewCancel.View3D.IsSelectingBenchedSurfaceVertex Then
                e.Handled = True
                viewCancel.View3D.CancelBenchedSurfaceVertexSelection(True)
                Exit Sub
            End If
            If frmCancel IsNot Nothing AndAlso frmCancel.IsSelectingBenchedSurfaceVertex Then
                e.Handled = True
                frmCancel.CancelBenchedSurfaceVertexSelection(True)
                Exit Sub
            End If
        End If

        ' Only plain F2 renames, so Ctrl+F2 or Shift+F2 are left to other handlers; with no
        ' selected tab the key is not handled.
        If e.Key = Key.F2 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            Dim selectedTab = TryCast(tabProyectos.SelectedItem, TabItem)
            If selectedTab IsNot Nothing Then
                e.Handled = True
                IniciarEdicionNombreProyecto(selectedTab)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing order: ask for permission, close the project's background windows, remove the tab,
    ''' forget recovery data, dispose the project, then clear the tab's references.
    ''' </summary>
    Private Sub CerrarTab(tab As TabItem)
        If tab Is Nothing Then Return
        Dim view = TryCast(tab.Content, DrawViewWinForms)
        Dim proj = view?.Proyecto
        ' A tab without a project skips both checks and closes at once; either check returning
        ' False cancels the close.
        If proj IsNot Nothing AndAlso (Not CanClosePitProject(proj) OrElse Not ConfirmDocumentClose(proj)) Then
            Exit Sub
        End If

        ' The memory operation is always completed in Finally. completed stays False if any step
        ' throws, so a failed close is reported as incomplete.
        Dim memoryOperationId As Guid = BeginMemoryOperation(MemoryMonitorWindow.T("CloseProject"), If(proj?.Nombre, ""))
        Dim completed As Boolean = False
        Try
            ' Dependent windows are closed while the project still exists, before it is disposed
            ' below.
            BackgroundCalculation.CloseProjectWindows(proj)
            tabProyectos.Items.Remove(tab)
            If view IsNot Nothing Then
                ' Recovery data is dropped before disposal, while the project object is still
                ' usable.
                ForgetRecoveryProject(proj)
                view.DisposeProyecto()
            End If
            ' Clearing Content and Header stops the removed TabItem from keeping the view and
            ' header panel referenced.
            tab.Content = Nothing
            tab.Header = Nothing
            completed = True
        Finally
            _memorySession?.CompleteOperation(memoryOperationId, completed)
        End Try
    End Sub

    Private Function GuardarProyecto(proj As ProyectoGeom) As Boolean
        Return SaveProjectDocument(proj, False)
    End Function

    Private Sub CerrarProyectoActivo()
        Dim selectedTab = TryCast(tabProyectos.SelectedItem, TabItem)
        If selectedTab IsNot Nothing Then
            CerrarTab(selectedTab)
        End If
    End Sub

    ''' <summary>
    ''' Returns the view that should receive new content: a new empty project, or the active view
    ''' when it can be reused.
    ''' </summary>
    Private Function ObtenerProyectoDestino(newProj As Boolean, Optional nombreNuevo As String = Nothing) As DrawViewWinForms

        Dim frmDraw = GetActiveFrmDraw()
        Dim proyActivo As ProyectoGeom = frmDraw?.Proyecto

        'Si se ha seleccionado la opción Proyecto Nuevo o Nuevo, siempre se crea uno nuevo
        'También se crea uno nuevo si no hay proyecto activo
        'También se crea uno nuevo si el proyecto activo está bloqueado
        If newProj OrElse frmDraw Is Nothing OrElse proyActivo Is Nothing _
            OrElse PitJob.Locks(proyActivo) OrElse BackgroundCalculation.Locks(proyActivo) Then
            Dim defaultName As String = TranslateMainWindow("Project.New")
            ' A null or blank nombreNuevo falls back to the localized default project name.
            Dim title As String = If(String.IsNullOrWhiteSpace(nombreNuevo), defaultName, nombreNuevo)
            Return CrearProyectoNuevoVacio(title)
        Else
            Return GetActiveWinFormsView()
        End If

    End Function

    ''' <summary>
    ''' Links a new polyline tool to the project, form and view, then subscribes the form's events;
    ''' it does nothing if any of them is missing.
    ''' </summary>
    Private Sub InicializarEdicion(view As DrawViewWinForms)
        If view Is Nothing Then Exit Sub
        Dim proyGeom = view.Proyecto
        Dim frmd = view.Frm
        If proyGeom Is Nothing OrElse frmd Is Nothing Then Exit Sub

        Dim polyline As New DrawPolylineTool(proyGeom)
        frmd.SetPolylineTool(polyline)
        view.inicializa_DrawPolylineTool(polyline)

        ' The handler is the Invoke of the delegate that CreateNewEntityCallback builds for this
        ' view, so created entities are tied to this view.
        AddHandler frmd.EntidadCreada, AddressOf CreateNewEntityCallback(view).Invoke
        ' Removing before adding leaves exactly one subscription if this runs again for the same
        ' form.
        RemoveHandler frmd.ViewHistoryChanged, AddressOf Me.OnViewHistoryChanged
        AddHandler frmd.ViewHistoryChanged, AddressOf Me.OnViewHistoryChanged
        ActualizarEstadoBotonesVista()
    End Sub

    ''' <summary>
    ''' A value starting with "/" is a resource path, loaded at _toolbarIconSize with uniform
    ''' stretch; anything else is an icon name passed to CreateToolbarImage.
    ''' </summary>
    Private Function MakeIconButton(key As String, iconNameOrPath As String, tip As String) As Button
        Dim img As Image
        If iconNameOrPath.StartsWith("/") Then
            img = New Image With {
                .Width = _toolbarIconSize,
                .Height = _toolbarIconSize,
                .Stretch = Stretch.Uniform,
                .Source = LoadToolbarIcon(iconNameOrPath)
            }
        Else
            img = CreateToolbarImage(iconNameOrPath)
        End If

        Dim btn As New Button With {
            .Tag = key,
            .ToolTip = tip,
            .Margin = New Thickness(TOOLBTN_MARGIN),
            .Background = TOOLBTN_BACKGROUND,
            .Padding = New Thickness(TOOLBTN_PADDING),
            .Content = img
        }

        ' Theming is applied before the Click handler is attached; the key in Tag is what
        ' Tool_Click uses to choose the action.
        AplicarTemaBotonToolbar(btn)

        AddHandler btn.Click, AddressOf Tool_Click
        Return btn
    End Function

    ''' <summary>
    ''' Columns = 1 and Rows = 0 make a single column with one row per child. The nine buttons from
    ''' PoblarToolbarPrincipal give nine equal rows.
    ''' </summary>
    Private Function CrearToolbarPrincipalWpf() As Border
        Dim grid = New UniformGrid With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarPrincipal(grid)

        Dim host = New Border With {
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return host
    End Function

    ''' <summary>
    ''' The user file must exist and hold exactly four letters or digits once trimmed and
    ''' upper-cased. " ab12" becomes "AB12" and is accepted; "AB-1" or "ABC" shut the application
    ''' down.
    ''' </summary>
    Private Sub LeerUsuario()
        Dim sUsuario As String

        If Not File.Exists(MelviLor.AppContext.FicheroUsuario) Then
            Dim msg = RMFreeCore.Localization.LocalizationService.T("MainWindow", "User.FileNotFound", MelviLor.AppContext.FicheroUsuario)
            Dim tit = TranslateMainWindow("User.FileNotFoundTitle")
            MessageBox.Show(msg, tit, MessageBoxButton.OK, MessageBoxImage.Error)
            ' Shutdown does not end this method, hence the Exit Sub that follows.
            Application.Current.Shutdown()
            Exit Sub
        End If

        sUsuario = File.ReadAllText(MelviLor.AppContext.FicheroUsuario).Trim().ToUpperInvariant()

        ' Char.IsLetterOrDigit accepts any Unicode letter or digit, not just ASCII.
        If sUsuario.Length <> 4 OrElse Not sUsuario.All(Function(c) Char.IsLetterOrDigit(c)) Then
            MessageBox.Show(TranslateMainWindow("User.InvalidCode"), TranslateMainWindow("User.InvalidTitle"), MessageBoxButton.OK, MessageBoxImage.Error)
            Application.Current.Shutdown()
            Exit Sub
        End If

        RMFreeCore.Common.AppContextGlobal.Usuario = sUsuario
    End Sub

    ''' <summary>
    ''' Cleared first because MostrarPopupAbrir rebuilds this grid on every opening; without it the
    ''' buttons would be duplicated.
    ''' </summary>
    Private Sub PoblarToolbarAbrirPopup(grid As UniformGrid)
        grid.Children.Clear()

        grid.Children.Add(MakeIconButton("abrtot", "totopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3054")))
        grid.Children.Add(MakeIconButton("abrrmrx", "open_rmrx", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3055")))
        grid.Children.Add(MakeIconButton("abrson", "sonopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3056")))
        grid.Children.Add(MakeIconButton("abrblk", "blkopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3057")))
        grid.Children.Add(MakeIconButton("abrcapa", "capa", CapaDialog.T("Open")))
        grid.Children.Add(MakeIconButton("abrt3", "t3open", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3058")))
        grid.Children.Add(MakeIconButton("abrsup", "supopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3059")))
        grid.Children.Add(MakeIconButton("abrlinf", "linopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3060")))
        grid.Children.Add(MakeIconButton("abrlin", "openlinf", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3061")))
        grid.Children.Add(MakeIconButton("abrpts", "ptsopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3062")))
        grid.Children.Add(MakeIconButton("abrtxt", "notaopen", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3063")))
        ' The shape import button is built by MakeShapeButton, unlike the other entries.
        grid.Children.Add(MakeShapeButton("abrshape", RMFreeCore.Localization.LocalizationService.T("ShapeImport", "Title")))
        grid.Children.Add(MakeIconButton("abrdxf", "opendxf", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3065")))
        grid.Children.Add(MakeIconButton("abrima", "ima_a", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3066")))
    End Sub

    ''' <summary>
    ''' Builds the same content as MakeIconButton, but as a ToggleButton. WPF toggles IsChecked
    ''' before raising Click, so Tool_Click sees the new state.
    ''' </summary>
    Private Function MakeToggleIconButton(tag As String, iconNameOrPath As String, tooltip As String) As Primitives.ToggleButton
        Dim img As Image
        If iconNameOrPath.StartsWith("/") Then
            img = New Image With {
                .Width = _toolbarIconSize,
                .Height = _toolbarIconSize,
                .Stretch = Stretch.Uniform,
                .Source = LoadToolbarIcon(iconNameOrPath)
            }
        Else
            img = CreateToolbarImage(iconNameOrPath)
        End If

        Dim btn As New Primitives.ToggleButton With {
            .Tag = tag,
            .ToolTip = tooltip,
            .Background = TOOLBTN_BACKGROUND,
            .Margin = New Thickness(TOOLBTN_MARGIN),
            .Padding = New Thickness(TOOLBTN_PADDING),
            .Content = img
        }

        AplicarTemaBotonToolbar(btn)

        AddHandler btn.Click, AddressOf Tool_Click
        Return btn
    End Function

    ''' <summary>
    ''' Replaces the window-level resource with a new brush instead of changing the old one.
    ''' References made with SetResourceReference pick up the replacement. ColorConverter throws on
    ''' a string it cannot parse.
    ''' </summary>
    Private Sub SetThemeBrush(resourceKey As String, colorCode As String)
        Dim color = CType(ColorConverter.ConvertFromString(colorCode), Color)
        Resources(resourceKey) = New SolidColorBrush(color)
    End Sub

    ''' <summary>
    ''' The external toolkits switch mode first, then _darkMode is stored, then the brushes are
    ''' replaced, and finally the model is redrawn. Both branches set the same 23 keys, so a switch
    ''' overwrites every brush the previous theme set.
    ''' </summary>
    Private Sub AplicarTema(darkMode As Boolean)
        LocalizedToolForm.SetDarkMode(darkMode)
        OreControlUi.SetDarkMode(darkMode)
        _darkMode = darkMode
        If _darkMode Then
            SetThemeBrush("AppBackgroundBrush", "#FF1E1E1E")
            SetThemeBrush("AppForegroundBrush", "#FFF0F0F0")
            SetThemeBrush("SectionToolAccentBrush", "#FFFFAC45")
            SetThemeBrush("TreeInputBrush", "#FF303030")
            SetThemeBrush("TreeBorderBrush", "#FF62645E")
            SetThemeBrush("TreeHoverBrush", "#FF494133")
            SetThemeBrush("ToolbarBackgroundBrush", "#FF252526")
            SetThemeBrush("ToolbarPanelBackgroundBrush", "#FF2D2D30")
            SetThemeBrush("ToolbarButtonBackgroundBrush", "#FF333337")
            SetThemeBrush("ToolbarBorderBrush", "#FF555559")
            SetThemeBrush("ToolbarHoverBrush", "#FF45454A")
            SetThemeBrush("ToolbarCheckedBrush", "#FF264F78")
            SetThemeBrush("ToolbarCheckedBorderBrush", "#FF4DA3E2")
            SetThemeBrush("ActiveItemBackgroundBrush", "#FF367FAF")
            SetThemeBrush("ActiveItemBorderBrush", "#FF78C8F5")
            SetThemeBrush("PopupBackgroundBrush", "#FF2D2D30")
            SetThemeBrush("PopupBorderBrush", "#FF5A5A5E")
            SetThemeBrush("MenuBackgroundBrush", "#FF252526")
            SetThemeBrush("MenuHoverBackgroundBrush", "#FF264F78")
            SetThemeBrush("MenuHoverForegroundBrush", "#FFFFFFFF")
            SetThemeBrush("MenuHoverBorderBrush", "#FF4D78A0")
            SetThemeBrush("MenuDisabledForegroundBrush", "#FF9A9A9A")
            SetThemeBrush("StatusBackgroundBrush", "#FF252526")
        Else
            SetThemeBrush("AppBackgroundBrush", "#FFFFFFFF")
            SetThemeBrush("AppForegroundBrush", "#FF000000")
            SetThemeBrush("SectionToolAccentBrush", "#FFD87900")
            SetThemeBrush("TreeInputBrush", "#FFFAF9F7")
            SetThemeBrush("TreeBorderBrush", "#FFB8BAB3")
            SetThemeBrush("TreeHoverBrush", "#FFFFE6C2")
            SetThemeBrush("ToolbarBackgroundBrush", "#FFF5F5F5")
            SetThemeBrush("ToolbarPanelBackgroundBrush", "#FFDCDCDC")
            SetThemeBrush("ToolbarButtonBackgroundBrush", "#FFF5F5F5")
            SetThemeBrush("ToolbarBorderBrush", "#FFA9A9A9")
            SetThemeBrush("ToolbarHoverBrush", "#22000000")
            SetThemeBrush("ToolbarCheckedBrush", "#33007ACC")
            SetThemeBrush("ToolbarCheckedBorderBrush", "#FF007ACC")
            SetThemeBrush("ActiveItemBackgroundBrush", "#FFD6ECFA")
            SetThemeBrush("ActiveItemBorderBrush", "#FF007ACC")
            SetThemeBrush("PopupBackgroundBrush", "#FFA0A0A0")
            SetThemeBrush("PopupBorderBrush", "#FFBBBBBB")
            SetThemeBrush("MenuBackgroundBrush", "#FFF5F5F5")
            SetThemeBrush("MenuHoverBackgroundBrush", "#FFD6ECFA")
            SetThemeBrush("MenuHoverForegroundBrush", "#FF000000")
            SetThemeBrush("MenuHoverBorderBrush", "#FF007ACC")
            SetThemeBrush("MenuDisabledForegroundBrush", "#FF707070")
            SetThemeBrush("StatusBackgroundBrush", "#FFF5F5F5")
        End If
        RefreshModelAppearance()
    End Sub

#Region "ToolBarRedrawing"


    ' Icons for the file 
    Private Sub PoblarToolbarPrincipal(grid As UniformGrid)
        ' Cleared so that rebuilding the toolbar does not duplicate buttons.
        grid.Children.Clear()

        grid.Children.Add(MakeDocumentButton("new_document", "new", TranslateMainWindow("TopToolbar.NewProject"), ApplicationCommands.[New]))
        grid.Children.Add(MakeDocumentButton("open_document", "open_rmrx", DocumentText("Open"), ApplicationCommands.Open))
        grid.Children.Add(MakeDocumentButton("save_document", "rmrx_save", DocumentText("Save"), ApplicationCommands.Save))
        grid.Children.Add(MakeIconButton("open_new", "open_new_project", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3000")))
        grid.Children.Add(MakeProjectIconButton("open_add", "open_add_project", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3001")))
        ' The open-view button is kept in a field so its enabled state can be updated later; it is
        ' updated right after creation so it starts in the correct state.
        _openViewButton = MakeIconButton("open_view", "open_view_project", ViewportImportText("Title"))
        grid.Children.Add(_openViewButton)
        UpdateViewportImportAvailability()
        grid.Children.Add(MakeDocumentButton("save_document_as", "totsave", DocumentText("SaveAs"), ApplicationCommands.SaveAs))
        grid.Children.Add(MakeProjectIconButton("copyrmrx", "rmrxcopy", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3004")))
        grid.Children.Add(MakeProjectIconButton("pastermrx", "rmrxpaste", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3005")))

        ' Brings the undo and redo buttons up to date after the toolbar is rebuilt.
        ActualizarEstadoUndoRedo()
    End Sub

    ''' <summary>
    ''' Both actions are disabled while a history operation is running or when there is no active
    ''' project. The tooltip gains the step's description when one exists, such as "&lt;title&gt;:
    ''' Move points"; otherwise it shows the bare title.
    ''' </summary>
    Private Sub ActualizarEstadoUndoRedo()
        SyncSectionUndoToolbar()

        Dim proj As ProyectoGeom = GetActiveProyecto()
        Dim canUndo As Boolean = Not _projectHistoryOperationRunning AndAlso proj IsNot Nothing AndAlso proj.CanUndo
        Dim canRedo As Boolean = Not _projectHistoryOperationRunning AndAlso proj IsNot Nothing AndAlso proj.CanRedo

        ' Either button may not exist yet, so each is checked separately.
        If _btnUndoProyecto IsNot Nothing Then
            _btnUndoProyecto.IsEnabled = canUndo
            Dim title = RMFreeCore.Localization.LocalizationService.T("MainWindow", "3006")
            If canUndo AndAlso Not String.IsNullOrWhiteSpace(proj.UndoDescription) Then
                _btnUndoProyecto.ToolTip = $"{title}: {proj.UndoDescription}"
            Else
                _btnUndoProyecto.ToolTip = title
            End If
        End If
        If _btnRedoProyecto IsNot Nothing Then
            _btnRedoProyecto.IsEnabled = canRedo
            Dim title = RMFreeCore.Localization.LocalizationService.T("MainWindow", "3007")
            If canRedo AndAlso Not String.IsNullOrWhiteSpace(proj.RedoDescription) Then
                _btnRedoProyecto.ToolTip = $"{title}: {proj.RedoDescription}"
            Else
                _btnRedoProyecto.ToolTip = title
            End If
        End If
    End Sub

#End Region

#Region "ToolbarMenu"

    ''' <summary>
    ''' The grid is rebuilt, then the popup is anchored to the clicked element before it opens, so
    ''' it appears next to that element.
    ''' </summary>
    Private Sub MostrarPopupAbrir(anchor As FrameworkElement)
        PoblarToolbarAbrirPopup(gridAbrirPopup)
        popupAbrir.PlacementTarget = anchor
        popupAbrir.IsOpen = True
    End Sub

#End Region


End Class
