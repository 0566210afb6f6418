' Builds and maintains the main window's left-hand toolbars and handles several toolbar and tab
' interactions. Each Poblar… method clears a UniformGrid and refills it with controls made by Btn,
' which picks the icon, creates a Button or ToggleButton, applies the theme resources and wires
' the click handler. AjustarColumnasToolbar then fits those grids to the height of spLeftToolbars.
' The Abrir toggle buttons share one popup, so checking one unchecks the others. Dropping entities
' onto another project's tab, and the triangulation toggles, change a project only through command
' objects passed to EjecutarComando; the snap toggles set flags on the active project's Snap
' directly.
Imports ACadSharp.Header
Imports System.Diagnostics.Eventing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Numerics
Imports System.Text.Json
Imports HelixToolkit

Imports MelviLor
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Sets the status text and re-arms the shared _statusClearTimer. Stopping before changing
    ''' Interval lets a new message get its full time: a 3 s message replaced after 2 s by another
    ''' starts a fresh 3 s count. A zero or negative segundos only stops the timer, so no pending
    ''' interval remains for this text.
    ''' </summary>
    Friend Sub MostrarMensajeTemporal(texto As String, Optional segundos As Integer = 3)
        lblStatus.Text = texto
        If segundos <= 0 Then
            _statusClearTimer.Stop()
            Exit Sub
        End If
        ' Limpiar tras N segundos
        _statusClearTimer.Stop()
        _statusClearTimer.Interval = TimeSpan.FromSeconds(segundos)
        _statusClearTimer.Start()
    End Sub
    ''' <summary>
    ''' The popup grid is rebuilt on every click before it is shown. The open state then follows the
    ''' anchor's IsChecked, which WPF has already flipped when Click is raised, so a second click on
    ''' the same button closes the popup.
    ''' </summary>
    Private Sub TogglePopupAbrir(anchor As ToggleButton)
        PoblarToolbarAbrirPopup(gridAbrirPopup)
        ' Anclar el popup al botón pulsado
        popupAbrir.PlacementTarget = anchor
        ' Desmarcar el resto de botones Abrir
        DesmarcarOtrosAbrir(anchor)
        ' Togglear el popup
        If anchor.IsChecked Then
            popupAbrir.IsOpen = True
        Else
            popupAbrir.IsOpen = False
        End If
    End Sub
    ''' <summary>
    ''' Reacts only when the sender's Tag holds a TabItem and the drag is not a file drop; in every
    ''' other case e.Handled stays False, so other handlers can process the event. Copy is offered
    ''' only for EntityDragData whose Origen is a different project instance (compared by reference)
    ''' from the tab's DrawViewWinForms.Proyecto. Dragging onto the project the entities came from
    ''' shows None.
    ''' </summary>
    Private Sub ProyectoTab_DragOver(sender As Object, e As DragEventArgs)
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)
        If elem IsNot Nothing Then
            Dim targetItem As TabItem = TryCast(elem.Tag, TabItem)
            If targetItem IsNot Nothing AndAlso Not e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' The And yields a flags value; any nonzero result converts to True.
                Dim allowCopy As Boolean = e.AllowedEffects And DragDropEffects.Copy
                Dim dragData As EntityDragData = TryCast(e.Data.GetData(EntityDragData.EntityDragFormat), EntityDragData)
                Dim targetDraw As DrawViewWinForms = TryCast(targetItem.Content, DrawViewWinForms)
                Dim canDrop As Boolean = (dragData IsNot Nothing) AndAlso (targetDraw IsNot Nothing) AndAlso
                 (dragData.Origen IsNot Nothing) AndAlso (targetDraw.Proyecto IsNot Nothing) AndAlso
                 (Not Object.ReferenceEquals(dragData.Origen, targetDraw.Proyecto))
                e.Effects = If(canDrop AndAlso allowCopy, DragDropEffects.Copy, DragDropEffects.None)
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Effects and Handled are set before any check. Every early exit therefore reports no drop,
    ''' and the event stops here even for file drops or a missing tab.
    ''' </summary>
    Private Sub ProyectoTab_Drop(sender As Object, e As DragEventArgs)
        e.Effects = DragDropEffects.None
        e.Handled = True
        Dim elem As FrameworkElement = TryCast(sender, FrameworkElement)
        If elem IsNot Nothing Then
            Dim targetItem As TabItem = TryCast(elem.Tag, TabItem)
            If targetItem IsNot Nothing AndAlso Not e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso
             (e.AllowedEffects And DragDropEffects.Copy) <> 0 Then
                Dim dragData As EntityDragData = TryCast(e.Data.GetData(EntityDragData.EntityDragFormat), EntityDragData)
                Dim targetDraw As DrawViewWinForms = TryCast(targetItem.Content, DrawViewWinForms)
                ' Repeats the DragOver conditions and also requires a non-empty Entidades. An
                ' empty list copies nothing and leaves the effect as None.
                If (dragData IsNot Nothing) AndAlso (targetDraw IsNot Nothing) AndAlso
                 (dragData.Origen IsNot Nothing) AndAlso (targetDraw.Proyecto IsNot Nothing) AndAlso
                 (Not Object.ReferenceEquals(dragData.Origen, targetDraw.Proyecto)) AndAlso
                 (dragData.Entidades IsNot Nothing) AndAlso (dragData.Entidades.Count <> 0) Then
                    ' The copy runs as a command executed by the target project. The target tab is
                    ' then selected so the copied entities are visible, and Copy is reported back
                    ' to the drag source.
                    Dim copyCommand As New CopyProjectEntitiesCommand(dragData.Origen, targetDraw.Proyecto, dragData.Entidades, Nothing)
                    targetDraw.Proyecto.EjecutarComando(copyCommand)
                    tabProyectos.SelectedItem = targetItem
                    e.Effects = DragDropEffects.Copy
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unchecking the buttons as well as closing the popup keeps both in step, so the next click on
    ''' an Abrir button opens the popup again.
    ''' </summary>
    Private Sub CerrarPopupAbrir()
        popupAbrir.IsOpen = False
        DesmarcarTodosAbrir()
    End Sub
    ''' <summary>
    ''' Scans every ToggleButton under spLeftToolbars and unchecks those tagged open_new or
    ''' open_add, except the one just clicked. This keeps at most one Abrir button checked, because
    ''' they all share popupAbrir.
    ''' </summary>
    Private Sub DesmarcarOtrosAbrir(actual As ToggleButton)
        For Each tb In Me.FindVisualChildren(Of ToggleButton)(spLeftToolbars)
            If tb IsNot actual Then
                If Equals(tb.Tag, "open_new") OrElse Equals(tb.Tag, "open_add") Then
                    tb.IsChecked = False
                End If
            End If
        Next
    End Sub
    Private Sub DesmarcarTodosAbrir()
        For Each tb In Me.FindVisualChildren(Of ToggleButton)(spLeftToolbars)
            If Equals(tb.Tag, "open_new") OrElse Equals(tb.Tag, "open_add") Then
                tb.IsChecked = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' A value starting with "/" is loaded as a path without resolution, and the Image gets no Tag.
    ''' Any other value is treated as an icon name and resolved for the current size and theme; its
    ''' name is kept in Tag so the icon can be reloaded later. The two branches differ only in the
    ''' control type. Returning Control lets callers add either kind straight into a grid.
    ''' </summary>
    Private Function Btn(buttonName As String, tooltipText As String, iconNameOrPath As String,
                     handler As RoutedEventHandler, Optional isToggle As Boolean = False) As Control

        Dim iconImage As Image
        If iconNameOrPath.StartsWith("/") Then
            ' Legacy: ruta absoluta pack:// (pocas entradas que aún no migramos)
            iconImage = New Image With {
            .Width = _toolbarIconSize,
            .Height = _toolbarIconSize,
            .Stretch = Stretch.Uniform,
            .Source = LoadToolbarIcon(iconNameOrPath)
        }
        Else
            iconImage = CreateToolbarImage(iconNameOrPath)
        End If

        If isToggle Then
            Dim b As New ToggleButton With {
            .Name = buttonName,
            .Background = TOOLBTN_BACKGROUND,
            .ToolTip = tooltipText,
            .Content = iconImage,
            .Margin = New Thickness(TOOLBTN_MARGIN),
            .Padding = New Thickness(TOOLBTN_PADDING)
        }
            AplicarTemaBotonToolbar(b)
            AddHandler b.Click, handler
            Return b
        Else
            Dim b As New Button With {
            .Name = buttonName,
            .Background = TOOLBTN_BACKGROUND,
            .ToolTip = tooltipText,
            .Content = iconImage,
            .Margin = New Thickness(TOOLBTN_MARGIN),
            .Padding = New Thickness(TOOLBTN_PADDING)
        }
            AplicarTemaBotonToolbar(b)
            AddHandler b.Click, handler
            Return b
        End If
    End Function
    ''' <summary>
    ''' The result depends on _toolbarIconSize and _darkMode, so calling it again after a size or
    ''' theme change can give a different file.
    ''' </summary>
    Private Function GetToolbarIconPath(iconName As String) As String
        Return ToolbarIconLoader.ResolvePath(iconName, _toolbarIconSize, _darkMode)
    End Function

    Private Sub AplicarTemaBotonToolbar(ctrl As Control)
        ' Cada botón de toolbar necesita explícitamente el estilo y brush
        ' porque, al estar dentro de ToolBar, WPF no propaga de forma fiable
        ' un Style sobre Window.Resources vía BasedOn.
        ctrl.Style = TryCast(FindResource(If(TypeOf ctrl Is ToggleButton,
                                                "ToolbarElementToggleStyle",
                                                "ToolbarElementButtonStyle")), Style)
        ' Resource references track later changes to these brushes, such as a theme switch,
        ' without rebuilding the buttons. They replace the Background assigned in Btn's
        ' initializer, because they are applied after it.
        ctrl.SetResourceReference(Control.BackgroundProperty, "ToolbarButtonBackgroundBrush")
        ctrl.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
    End Sub
    Private Function CreateToolbarImage(iconName As String) As Image
        Dim resolvedPath = GetToolbarIconPath(iconName)
        Return New Image With {
            .Width = _toolbarIconSize,
            .Height = _toolbarIconSize,
            .Stretch = Stretch.Uniform,
            .Tag = iconName,
            .Source = LoadToolbarIcon(resolvedPath)
        }
    End Function

    ''' <summary>
    ''' Stacks buttons top-down in as many rows as fit the panel height, then adds columns. Example:
    ''' icon size 24 gives 26-pixel cells, so a height of 200 gives Floor(200/26) = 7 rows, and 9
    ''' buttons need Ceiling(9/7) = 2 columns. Before layout ActualHeight is 0 and nothing changes.
    ''' A panel shorter than one cell still gets 1 row.
    ''' </summary>
    Private Sub AjustarColumnasToolbar(grid As UniformGrid)
        If grid Is Nothing OrElse grid.Children.Count = 0 Then Return
        Dim h = spLeftToolbars.ActualHeight
        If h <= 0 Then Return
        Dim cellH = _toolbarIconSize + 2.0
        Dim rows = Math.Max(1, CInt(Math.Floor(h / cellH)))
        Dim cols = CInt(Math.Ceiling(grid.Children.Count / rows))
        grid.Rows = rows
        grid.Columns = cols
    End Sub
#Region "Toolbars"
    ''' <summary>
    ''' Clearing first makes repeated calls safe from duplicate buttons. The unit activity buttons
    ''' go after the fixed ones, and availability is refreshed last, once every button exists.
    ''' </summary>
    Private Sub PoblarToolbarPts(grid As UniformGrid)
        grid.Children.Clear()
        grid.Children.Add(Btn("savepts", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3020"), "savepts", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("borrapts", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3022"), "borrapts", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptsverdata", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3024"), "ptsverdata", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptsvercolor", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3025"), "ptsvercolor", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptsvercolor1", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3026"), "ptsvercolor1", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptsdelint3", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3027"), "ptsdelint3", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptsdeloutt3", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3028"), "ptsdeloutt3", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptstocsv", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3029"), "ptstocsv", AddressOf PointToolbar_Click))
        grid.Children.Add(Btn("ptscopy", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3030"), "ptscopy", AddressOf PointToolbar_Click))
        AddUnitActivityButtons(grid, GarmeRen.TipoEntidad.Punto)
        UpdatePointsToolbarAvailability()
    End Sub
    Private Sub PoblarToolbarSup(grid As UniformGrid)
        grid.Children.Clear()
        grid.Children.Add(Btn("savesup", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3033"), "supsave", AddressOf Sup_Click))
        grid.Children.Add(Btn("borrasup", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3034"), "supborra", AddressOf Sup_Click))
        grid.Children.Add(Btn("supcopy", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3037"), "supcopy", AddressOf Sup_Click))
    End Sub
    ''' <summary>
    ''' All snap buttons are toggles whose Name selects the flag in Encajes_Click. A null grid is
    ''' ignored.
    ''' </summary>
    Private Sub PoblarToolbarEncajes(grid As UniformGrid)
        If grid IsNot Nothing Then
            grid.Children.Clear()
            grid.Children.Add(Btn("encajalin", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3048"), "enlin", AddressOf Encajes_Click, True))
            grid.Children.Add(Btn("encajasup", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3049"), "ensup", AddressOf Encajes_Click, True))
            grid.Children.Add(Btn("encajat3", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3050"), "ent3", AddressOf Encajes_Click, True))
            grid.Children.Add(Btn("encajapts", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3051"), "empts1", AddressOf Encajes_Click, True))
            grid.Children.Add(Btn("encajabarras", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3052"), "enbar", AddressOf Encajes_Click, True))
            grid.Children.Add(Btn("encajageo", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3053"), "engeo", AddressOf Encajes_Click, True))

            'Activem els dos per defecte
            For Each child As Object In grid.Children
                Dim tb = TryCast(child, ToggleButton)
                If tb IsNot Nothing Then
                    ' Setting IsChecked in code does not raise Click, so these defaults only mark
                    ' the buttons and do not call Encajes_Click to change the project's Snap
                    ' flags.
                    If tb.Name = "encajabarras" OrElse tb.Name = "encajageo" Then
                        tb.IsChecked = True
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies the toggle state into the matching Snap flag of the active project. An unrecognised
    ''' name changes no flag but still refreshes the snap markers. Without an active project, the
    ''' button's checked state and the project can disagree.
    ''' </summary>
    Private Sub Encajes_Click(sender As Object, e As RoutedEventArgs)
        Dim proyecto As ProyectoGeom = GetActiveProyecto()
        If proyecto Is Nothing Then Return
        Dim toggleBtn As ToggleButton = TryCast(sender, ToggleButton)
        If toggleBtn Is Nothing Then Return
        Select Case toggleBtn.Name
            Case "encajalin" : proyecto.Snap.SnapLines = toggleBtn.IsChecked
            Case "encajasup" : proyecto.Snap.SnapSurfaces = toggleBtn.IsChecked
            Case "encajat3" : proyecto.Snap.SnapTriangles = toggleBtn.IsChecked
            Case "encajapts" : proyecto.Snap.SnapPoints = toggleBtn.IsChecked
            Case "encajabarras" : proyecto.Snap.SnapBarras = toggleBtn.IsChecked
            Case "encajageo" : proyecto.Snap.SnapGeo = toggleBtn.IsChecked
        End Select

        ' Forzar actualización inmediata de la vista 3D
        GetActiveWinFormsView()?.RefreshSnapVertexMarkers()
    End Sub

    ''' <summary>
    ''' Like the other toolbar builders, it rebuilds the grid from scratch, then syncs button
    ''' availability to the current state.
    ''' </summary>
    Private Sub PoblarToolbarLin(grid As UniformGrid)
        If grid IsNot Nothing Then
            grid.Children.Clear()
            grid.Children.Add(Btn("savelin", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3010"), "linsave", AddressOf LineToolbar_Click))
            grid.Children.Add(Btn("savelinf", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3012"), "linsavef", AddressOf LineToolbar_Click))
            grid.Children.Add(Btn("borralin", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3011"), "linborra", AddressOf LineToolbar_Click))
            grid.Children.Add(Btn("lindiv", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3014"), "lindiv", AddressOf LineToolbar_Click))
            grid.Children.Add(Btn("linsubir", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3015"), "linsubir", AddressOf LineToolbar_Click))
            grid.Children.Add(Btn("lincopy", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3018"), "lincopy", AddressOf LineToolbar_Click))
            UpdateLineToolbarAvailability()
        End If
    End Sub
    Private Sub PoblarToolbarT3(grid As UniformGrid)
        grid.Children.Clear()
        grid.Children.Add(Btn("savet3", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3042"), "t3save", AddressOf T3_Click))
        grid.Children.Add(Btn("borrat3", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3043"), "t3borra", AddressOf T3_Click))
        ' The fill and edge colour toggles start unchecked, with their unchecked icon;
        ' UpdateTriangulosToolbarFromProject checks them from the project.
        grid.Children.Add(Btn("t3_fill", RMFreeCore.Localization.LocalizationService.T("MainWindow", "Command.ChangeTriangulationFill"), "t3_r2", AddressOf T3_Toggle_Click, True))
        grid.Children.Add(Btn("t3_edgecolor", RMFreeCore.Localization.LocalizationService.T("MainWindow", "Command.ChangeTriangulationEdgeColor"), "t3_r2", AddressOf T3_Toggle_Click, True))
        grid.Children.Add(Btn("t3copy", RMFreeCore.Localization.LocalizationService.T("MainWindow", "3047"), "t3copy", AddressOf T3_Click))
    End Sub

    ''' <summary>
    ''' The icon is updated before any other check, so it reflects the click even when no command
    ''' follows. Only triangle groups that have at least one selected entity are changed. For
    ''' example, with 4 groups and selected triangles in groups 1 and 3, the indices are [1, 3]. A
    ''' GroupIndex outside 0 to Count−1 is never matched.
    ''' </summary>
    Private Sub T3_Toggle_Click(sender As Object, e As RoutedEventArgs)
        Dim toggle = TryCast(sender, ToggleButton)
        If toggle Is Nothing Then Return
        Dim proyecto = GetActiveProyecto()
        If proyecto Is Nothing OrElse proyecto.Triangulos Is Nothing Then Return

        ActualizarIconoToggleTriangulacion(toggle)
        Dim groups = proyecto.GetGroups(GarmeRen.TipoEntidad.Triangulo)
        Dim value As Boolean = CBool(toggle.IsChecked)
        Dim selectedIndices = Enumerable.Range(0, groups.Count).Where(Function(i) proyecto.SelectedEntities.Any(Function(r) r.Tipo = GarmeRen.TipoEntidad.Triangulo AndAlso r.GroupIndex = i)).ToList()
        ' With nothing selected there is nothing to change, so the toolbar is re-synced from the
        ' project, which restores the toggle to the project's state.
        If selectedIndices.Count = 0 Then
            UpdateTriangulosToolbarFromProject()
            Return
        End If

        Dim command As MelviLor.ModeloGeometria.IEditCommand
        Select Case toggle.Name
            Case "t3_fill"
                ' The getter and setter lambdas cast each group to TriangleGroup and read or write
                ' FillEnabled, the value the command changes.
                command = New GroupPropertyChangeCommand(Of Boolean)(
                proyecto,
                groups,
                selectedIndices,
                Function(group) DirectCast(group, GarmeRen.TriangleGroup).FillEnabled,
                Sub(group, newValue) DirectCast(group, GarmeRen.TriangleGroup).FillEnabled = newValue,
                value,
                TranslateMainWindow("Command.ChangeTriangulationFill"))
            Case "t3_edgecolor"
                command = New GroupPropertyChangeCommand(Of Boolean)(
                proyecto,
                groups,
                selectedIndices,
                Function(group) DirectCast(group, GarmeRen.TriangleGroup).EdgeSameAsFill,
                Sub(group, newValue) DirectCast(group, GarmeRen.TriangleGroup).EdgeSameAsFill = newValue,
                value,
                TranslateMainWindow("Command.ChangeTriangulationEdgeColor"))
            Case Else
                ' Only the two named toggles build a command; any other name returns without
                ' executing anything.
                Return
        End Select

        ' The change goes through the project's command execution rather than setting the group
        ' properties directly.
        proyecto.EjecutarComando(command)
    End Sub
    ''' <summary>
    ''' Re-applies the current icon size and theme to the top view toolbar. Every ContentControl
    ''' item gets SetIconSize. Only items whose content is an Image with a non-blank string Tag also
    ''' have their source reloaded from the resolved path; other items keep their current source.
    ''' </summary>
    Private Sub ActualizarIconosToolbarSuperior()
        If tbVistas Is Nothing Then Return
        For Each child As Object In tbVistas.Items
            Dim cc = TryCast(child, ContentControl)
            If cc Is Nothing Then Continue For
            ' Dimensiones fijas de Windows: desechar tamaño desproporcionado tras cambio de DPI
            ToolbarIconLoader.SetIconSize(cc.Content, _toolbarIconSize)
            Dim img = TryCast(cc.Content, Image)
            If img Is Nothing Then Continue For
            Dim key = TryCast(img.Tag, String)
            If String.IsNullOrWhiteSpace(key) Then Continue For
            img.Width = _toolbarIconSize
            img.Height = _toolbarIconSize
            img.Stretch = Stretch.Uniform
            ' The Tag holds the icon name, not a path, so resolving it again picks up the current
            ' size and dark-mode variant.
            img.Source = LoadToolbarIcon(GetToolbarIconPath(key))
        Next
        ' Iconos distancia/angulo según estado actual del proyecto
        ResizeDimensionIcons()
        ' Forzar re-layout: al cambiar DPI los tamaños cambian pero WPF_Net
        ' mantiene el tamaño de la barra pre-transición; sin forzar el re-measure
        ' la toolbar crece heredando la resolución.
        tbVistas.InvalidateMeasure()
        tbVistas.InvalidateArrange()
        traySuperior.InvalidateMeasure()
        traySuperior.InvalidateArrange()
    End Sub
#End Region

End Class
