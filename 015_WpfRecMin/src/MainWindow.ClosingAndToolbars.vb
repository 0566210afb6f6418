' Handles the main window's close sequence, keeps the top toolbar's view buttons in line with the
' active project, pushes background colours to the drawing views, and builds the menus, left
' toolbars and top-toolbar wiring once the window loads. Closing runs its refusal checks first and
' only then cancels background tools, saves the culture setting and disposes each tab's project;
' Closed then tears down recovery, monitoring and the GPU window and ends the process. The view
' radio buttons and ActualizarUI_TipoVistaSeleccionado share the _updatingVistaUI flag, so that
' radios set from code do not re-enter the refresh. BuildMainCommands must run before
' ApplyLocalization and before any toolbar sync, because those read the toolbars and tabs it
' creates.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Threading

Imports System.Drawing.Printing


Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports RMFreeCore.Localization
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Xml
Imports MelviLor
Imports RMFreeForms
Imports GarmeRen
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports HelixToolkit
Imports System.ComponentModel
Imports System.Windows.Input


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each refusal check sets e.Cancel and returns before anything is stopped, so a refused close
    ''' leaves every tool, dialog and project exactly as it was; the shutdown steps from
    ''' BackgroundCalculation onward run only after all checks have passed.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not CanCloseWithPitJobs() Then
            e.Cancel = True
            Return
        End If
        ' The legend editor is asked to close and then checked again; if it is still alive
        ' afterwards, it stayed open on its own, and the window close is refused as well.
        If _legendEditor IsNot Nothing AndAlso Not _legendEditor.IsDisposed Then
            _legendEditor.Close()
            If _legendEditor IsNot Nothing AndAlso Not _legendEditor.IsDisposed Then
                e.Cancel = True
                Return
            End If
        End If
        ' The tabs are copied to an array first, so the loop walks a fixed list while each
        ' document is confirmed. A tab whose content is not a DrawViewWinForms, or a view without
        ' a project, passes Nothing to ConfirmDocumentClose.
        For Each tab As TabItem In tabProyectos.Items.OfType(Of TabItem)().ToArray()
            If Not ConfirmDocumentClose(TryCast(tab.Content, DrawViewWinForms)?.Proyecto) Then
                e.Cancel = True
                Return
            End If
        Next
        ' From here on nothing can cancel the close, so each running tool and tool dialog is
        ' cancelled or closed in turn.
        BackgroundCalculation.CloseProjectWindows(Nothing)
        StopRecovery()
        _geometryCleanupDialog?.Close()
        CancelPentahedral()
        CancelFillVolumeBlocks()
        CancelBlockEnvelope()
        CancelLithologyModel()
        CancelEconomicBlock()
        CancelBlockSurfaceCone()
        CancelBlockT3()
        CancelBlockFieldFilter()
        CancelPointFieldFilter()
        CancelBlockDatabase()
        CancelBlockInformation()
        CancelBenchedSurfaceGeneration()
        _benchedSurfaceDialog?.Close()
        ' The current culture is written to the user settings and saved, so the next start uses
        ' the language chosen in this session.
        My.Settings.Cultura = referenciaCultural
        My.Settings.Save()
        StopMinetrack()
        ' Project disposal comes last, after the cancel calls above and after the settings save.
        ' Tab items that are not TabItems, or that do not hold a drawing view, are skipped through
        ' the null-conditional calls.
        For Each item In tabProyectos.Items
            Dim viewWF = TryCast(TryCast(item, TabItem)?.Content, DrawViewWinForms)
            viewWF?.DisposeProyecto()
        Next
    End Sub

    ''' <summary>
    ''' Runs after a close that was not refused. The static LegendLibrary.Changed handler is removed
    ''' first, so the library no longer calls back into this window.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler LegendLibrary.Changed, AddressOf OnLegendLibraryChanged
        Try
            ' The clean-shutdown marker is written only on a normal exit. After an unexpected
            ' shutdown the store is left unmarked, and the next start can still find the recovery
            ' data.
            If Not Application.UnexpectedShutdown Then
                RecoveryStore.Current?.MarkClean()
            End If
        Catch ex As Exception
            ' A failure while marking is logged, not rethrown, so the store is still disposed and
            ' the remaining teardown and process exit still run.
            RecoveryStore.Current?.Log("Clean shutdown marker failed", ex)
        End Try
        RecoveryStore.Current?.Dispose()
        StopMinetrack()
        StopMemoryMonitor()
        _gpuWindow?.Close()
        ' Environment.Exit ends the whole process with code 0, whatever other windows or
        ' foreground threads are still running.
        Environment.Exit(0)
    End Sub

    Private Sub MainWindow_ManipulationDelta(sender As Object, e As ManipulationDeltaEventArgs) Handles Me.ManipulationDelta

    End Sub


    ''' <summary>
    ''' Brings the top toolbar into line with the active project: multi-view toggles, the
    ''' plan/section/3D radio buttons, and then the remaining view buttons through
    ''' ActualizarEstadoBotonesVista.
    ''' </summary>
    Private Sub ActualizarUI_TipoVistaSeleccionado()

        UpdateProjectAvailability()

        Dim proy As ProyectoGeom = GetActiveProyecto()
        ' A pentahedral dialog that belongs to a different project than the active one is
        ' cancelled, so it never keeps working on a project that is no longer shown.
        If _pentahedralDialog IsNot Nothing AndAlso Not ReferenceEquals(_pentahedralDialog.Project, proy) Then
            CancelPentahedral()
        End If

        UpdateViewportImportAvailability()


        btnFourViews.ToolTip = DrawViewWinForms.MultiText("Title")
        ' The layout buttons are enabled only when the active view holds a project. With no active
        ' view, the null-conditional reads give Nothing, and IsChecked is left as Nothing rather
        ' than False.
        btnFourViews.IsEnabled = GetActiveWinFormsView()?.Proyecto IsNot Nothing
        btnFourViews.IsChecked = GetActiveWinFormsView()?.FourViewsEnabled

        btnTwoViews.ToolTip = DrawViewWinForms.MultiText("TwoViews")
        btnTwoViews.IsEnabled = GetActiveWinFormsView()?.Proyecto IsNot Nothing
        ' Two-views shows as checked only when two-view mode is on and stacked mode is not. For
        ' example, TwoViews True with Stacked False checks it, while both True leaves only
        ' btnStackedViews checked.
        btnTwoViews.IsChecked = GetActiveWinFormsView()?.TwoViewsEnabled = True AndAlso GetActiveWinFormsView()?.StackedViewsEnabled <> True

        btnStackedViews.ToolTip = DrawViewWinForms.MultiText("StackedViews")
        btnStackedViews.IsEnabled = GetActiveWinFormsView()?.Proyecto IsNot Nothing
        btnStackedViews.IsChecked = GetActiveWinFormsView()?.StackedViewsEnabled

        ' While this flag is set, the Checked lambdas added in BuildMainCommands skip their
        ' refresh, so the radio changes below do not call this method again.
        _updatingVistaUI = True
        Try

            ' All eight radios are cleared first, across both radio groups, so at most one of them
            ' ends up checked whichever view type follows.
            btnVistaSuperior.IsChecked = False
            btnVistaInferior.IsChecked = False
            btnVistaSur.IsChecked = False
            btnVistaNorte.IsChecked = False
            btnVistaEste.IsChecked = False
            btnVistaOeste.IsChecked = False
            btnVista3DConico.IsChecked = False
            btnVista3DOrtogonal.IsChecked = False

            ' With no project or no view, plan-from-above is shown as the default. Exit Sub still
            ' runs the Finally that clears the flag, but it skips ActualizarEstadoBotonesVista.
            If proy Is Nothing OrElse proy.Vista Is Nothing Then
                btnVistaSuperior.IsChecked = True
                Exit Sub
            End If

            ' Each view type has a default side. XY shows Superior unless the side is Inferior, XZ
            ' shows Sur unless Norte, YZ shows Este unless Oeste, and D3 shows Conico unless the
            ' projection is Ortogonal. A view type not listed here leaves every radio unchecked.
            Select Case proy.Vista.TipoVista
                Case TipoVista.XY
                    Select Case proy.Vista.Lado
                        Case LadoVista.Inferior
                            btnVistaInferior.IsChecked = True
                        Case Else
                            btnVistaSuperior.IsChecked = True
                    End Select
                Case TipoVista.XZ
                    Select Case proy.Vista.Lado
                        Case LadoVista.Norte
                            btnVistaNorte.IsChecked = True
                        Case Else
                            btnVistaSur.IsChecked = True
                    End Select
                Case TipoVista.YZ 'Seccion transversal
                    Select Case proy.Vista.Lado
                        Case LadoVista.Oeste
                            btnVistaOeste.IsChecked = True
                        Case Else
                            btnVistaEste.IsChecked = True
                    End Select
                Case TipoVista.D3 'Vista3D
                    If proy.Vista.Proyeccion3D = TipoProyeccion3D.Ortogonal Then
                        btnVista3DOrtogonal.IsChecked = True
                    Else
                        btnVista3DConico.IsChecked = True
                    End If
            End Select
        Finally
            _updatingVistaUI = False
        End Try

        ActualizarEstadoBotonesVista()

    End Sub

    Private Function TranslateBlockToolbar(key As String) As String
        Return LocalizationService.T("ToolbarBlocks", key)
    End Function

    ''' <summary>
    ''' Sends the two stored ARGB colours to every tab that holds a drawing view. The null check
    ''' covers calls made before the tab control exists.
    ''' </summary>
    Private Sub ApplyViewBackgroundColors()
        If tabProyectos Is Nothing Then Return
        For Each item In tabProyectos.Items
            Dim tab = TryCast(item, TabItem)
            If tab Is Nothing Then Continue For
            Dim view = TryCast(tab.Content, DrawViewWinForms)
            view?.SetViewBackgroundColors(_view2DBackgroundArgb, _view3DBackgroundArgb)
        Next
    End Sub

    ''' <summary>
    ''' The fields are stored before the views are updated, because ApplyViewBackgroundColors reads
    ''' the fields, not these parameters; the model appearance is then refreshed to match.
    ''' </summary>
    Private Sub SetViewBackgroundColors(view2DBackgroundArgb As Integer, view3DBackgroundArgb As Integer)
        _view2DBackgroundArgb = view2DBackgroundArgb
        _view3DBackgroundArgb = view3DBackgroundArgb
        ApplyViewBackgroundColors()
        RefreshModelAppearance()
    End Sub
#Region "Start: menu, left toolbars and top toolbar"

    ''' <summary>
    ''' Once the window is loaded, the main menu is built from the menu builders and the tools'
    ''' StartXxx handlers, the left toolbars are created, and the top toolbar buttons, the project
    ''' tabs and file drops are joined to their handlers. Tool items are enabled only while a
    ''' project is open.
    ''' </summary>
    Private Sub BuildMainCommands(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The theme brushes the windows and dialogs look up (AppBackgroundBrush, ...) follow the saved setting.
        AplicarTema(_darkMode)
        ' Each call appends a new top-level menu, so the order of the menuOf calls below is the
        ' order of the menus on screen.
        Dim menuOf = Function(key As String)
                         Dim menu As New MenuItem With {.Header = TranslateMainWindow("Menu." & key)}
                         mainMenu.Items.Add(menu)
                         Return menu
                     End Function
        ' The item is handed to RequireActiveProject, and the item it returns is the one that gets
        ' the click handler and is added to the menu.
        Dim command = Sub(menu As MenuItem, header As String, handler As RoutedEventHandler)
                          Dim item = RequireActiveProject(New MenuItem With {.Header = header})
                          AddHandler item.Click, handler
                          menu.Items.Add(item)
                      End Sub
        Dim file = menuOf("File")
        AddDocumentMenu(file)
        AddDocumentExportMenus(file)
        AddPdf3DMenu(file)
        AddLabelPrintingMenu(file)
        Dim data = menuOf("Data")
        AddDepositsMenu(data)
        AddDatabaseConnectionsMenu(data)
        AddSondeoTableImportMenu(data)
        AddSondeoTableSetsMenu(data)
        AddBlockTableImportMenu(data)
        Dim tools = menuOf("Tools")
        AddDimensionMenu(tools)
        AddEntityTransformMenu(tools)
        command(tools, LinearGeometryDialog.T("Title"), AddressOf StartLinearGeometry)
        command(tools, GeometryCleanupDialog.T("Title"), AddressOf StartGeometryCleanup)
        Dim surfaces = menuOf("Surfaces")
        command(surfaces, SurfaceEnvelopeDialog.T("Title"), AddressOf StartSurfaceEnvelope)
        command(surfaces, SurfaceVolumeDialog.T("Title"), AddressOf StartSurfaceVolume)
        command(surfaces, TriangleContoursDialog.T("Title"), AddressOf StartTriangleContours)
        command(surfaces, TriangleLineClipDialog.T("Title"), AddressOf StartTriangleLineClip)
        command(surfaces, MeshIntersectionDialog.T("Title"), AddressOf StartMeshIntersections)
        command(surfaces, TaubinSmoothingDialog.T("Title"), AddressOf StartTaubinSmoothing)
        command(surfaces, MeshRemeshingDialog.T("Title"), AddressOf StartMeshRemeshing)
        command(surfaces, RoofBaseModelDialog.T("Title"), AddressOf StartRoofBaseModel)
        command(surfaces, EllipsoidDialog.T("Title"), AddressOf StartEllipsoid)
        Dim lithology = menuOf("Lithology")
        command(lithology, LithologyModelDialog.T("Title"), AddressOf StartLithologyModel)
        command(lithology, LithologyModelDialog.T("ImplicitTitle"), AddressOf StartImplicitLithology)
        ' When advanced implicit modelling is not available, the entry is left out of the menu
        ' entirely rather than shown disabled.
        If AdvancedImplicitAvailable Then command(lithology, LithologyModelDialog.T("ImplicitAdvancedTitle"), AddressOf StartAdvancedImplicitLithology)
        Dim blocks = menuOf("Blocks")
        command(blocks, BlockDatabaseDialog.T("Title"), AddressOf StartBlockDatabase)
        command(blocks, BlockInformationDialog.T("Title"), AddressOf StartBlockInformation)
        command(blocks, BlockFieldFilterDialog.T("Title"), AddressOf StartBlockFieldFilter)
        command(blocks, BlockEnvelopeDialog.T("Title"), AddressOf StartBlockEnvelope)
        command(blocks, BlockSurfaceConeDialog.T("Title"), AddressOf StartBlockSurfaceCone)
        command(blocks, BlockT3Dialog.T("Title"), AddressOf StartBlockT3)
        command(blocks, FillVolumeBlocksDialog.T("Title"), AddressOf StartFillVolumeBlocks)
        command(blocks, EconomicBlockDialog.T("Title"), AddressOf StartEconomicBlock)
        Dim help = menuOf("Help")
        ' The help entries are built without RequireActiveProject, so they stay usable with no
        ' project open. The About dialog opens modally, owned by this window.
        For Each entry In {(QuickStartDialog.T("Title"), New RoutedEventHandler(AddressOf QuickStartHelp_Click)),
                           (ReleaseNotesDialog.T("Title"), New RoutedEventHandler(AddressOf ReleaseNotesHelp_Click)),
                           (TranslateMainWindow("Menu.RecoveryVersions"), New RoutedEventHandler(AddressOf RecoveryVersions_Click)),
                           (TranslateMainWindow("Menu.About"), New RoutedEventHandler(Sub() Call New AboutDialog(LicenseSession.Service) With {.Owner = Me}.ShowDialog()))}
            Dim item As New MenuItem With {.Header = entry.Item1}
            AddHandler item.Click, entry.Item2
            help.Items.Add(item)
        Next
        ConfigureLiveSymbolSizeMenu(miOreSymbolSize)
        ConfigureLiveSymbolSizeMenu(miMinetrackSymbolSize)
        AddHandler miOreApiAccount.Click, AddressOf ApiLoginClick
        AddHandler miMinetrackApiAccount.Click, AddressOf ApiLoginClick
        InitLeftToolbars()
        InitializeRecovery()
        ' The importer reports its progress through a shared event; the status bar shows it while a file loads.
        AddHandler RecMinImporter.ProgressChanged, AddressOf ReportImporterProgress

        ' Undo and redo share Tool_Click; these tags are the only thing set here that tells the
        ' two buttons apart.
        _btnUndoProyecto.Tag = "undoescena"
        _btnRedoProyecto.Tag = "redoescena"
        ' The CType on the first tuple fixes its first element as ButtonBase, so the array literal
        ' infers ButtonBase for every pair and Click can be subscribed uniformly.
        For Each pair In {(CType(btnEditDeposits, ButtonBase), New RoutedEventHandler(AddressOf EditDeposits)),
                          (btnInterfaceSettings, New RoutedEventHandler(AddressOf btnInterfaceSettings_Click)),
                          (_btnUndoProyecto, New RoutedEventHandler(AddressOf Tool_Click)), (_btnRedoProyecto, New RoutedEventHandler(AddressOf Tool_Click)),
                          (btnVerTodo, New RoutedEventHandler(AddressOf btnVerTodo_Click)), (btnZoomWin, New RoutedEventHandler(AddressOf btnZoomWin_Click)),
                          (btnZoomIn, New RoutedEventHandler(AddressOf btnZoomIn_Click)), (btnZoomOut, New RoutedEventHandler(AddressOf btnZoomOut_Click)),
                          (btnVistaPrev, New RoutedEventHandler(AddressOf btnVistaPrev_Click)), (btnVistaSig, New RoutedEventHandler(AddressOf btnVistaSig_Click)),
                          (btnGridSpacing, New RoutedEventHandler(AddressOf GridSpacing_Click)), (btnFourViews, New RoutedEventHandler(AddressOf FourViews_Click)),
                          (btnTwoViews, New RoutedEventHandler(AddressOf TwoViews_Click)), (btnStackedViews, New RoutedEventHandler(AddressOf StackedViews_Click)),
                          (btnLegendEditor, New RoutedEventHandler(AddressOf btnLegendEditor_Click)), (btnDrawingGrid, New RoutedEventHandler(AddressOf DrawingGrid_Click)),
                          (btnUndoSection, New RoutedEventHandler(AddressOf btnUndoSection_Click))}
            AddHandler pair.Item1.Click, pair.Item2
        Next
        ' Radio buttons act when checked; toggles act on both states (their handlers read IsChecked).
        For Each pair In {(CType(btnVista3DConico, ToggleButton), New RoutedEventHandler(AddressOf btnVista3DConico_Checked), False),
                          (btnVista3DOrtogonal, New RoutedEventHandler(AddressOf btnVista3DOrtogonal_Checked), False),
                          (btnVistaSuperior, New RoutedEventHandler(AddressOf btnVistaSuperior_Checked), False), (btnVistaSur, New RoutedEventHandler(AddressOf btnVistaSur_Checked), False),
                          (btnVistaEste, New RoutedEventHandler(AddressOf btnVistaEste_Checked), False), (btnVistaInferior, New RoutedEventHandler(AddressOf btnVistaInferior_Checked), False),
                          (btnVistaNorte, New RoutedEventHandler(AddressOf btnVistaNorte_Checked), False), (btnVistaOeste, New RoutedEventHandler(AddressOf btnVistaOeste_Checked), False),
                          (btnVerArbol, New RoutedEventHandler(AddressOf btnVerArbol_Checked), False),
                          (btnPan, New RoutedEventHandler(AddressOf btnPan_Checked), True), (btnMeasure, New RoutedEventHandler(AddressOf btnMeasure_Checked), True),
                          (btnAutoOrbit, New RoutedEventHandler(AddressOf AutoOrbitButtonChanged), True),
                          (btnOreControl, New RoutedEventHandler(AddressOf OreControlButtonChanged), True),
                          (btnMinetrack, New RoutedEventHandler(AddressOf MinetrackButtonChanged), True)}
            ' The third tuple value decides whether the same handler is also added to Unchecked.
            AddHandler pair.Item1.Checked, pair.Item2
            If pair.Item3 Then AddHandler pair.Item1.Unchecked, pair.Item2
        Next
        ' The tree button is the one radio-style entry with its own, separate Unchecked handler.
        AddHandler btnVerArbol.Unchecked, AddressOf btnVerArbol_Unchecked
        ' After a view button's own handler, the radios follow the view: plan/section and 3D are two
        ' radio groups, and a radio left checked in the other group could not be clicked back.
        For Each radio In {btnVista3DConico, btnVista3DOrtogonal, btnVistaSuperior, btnVistaSur, btnVistaEste, btnVistaInferior, btnVistaNorte, btnVistaOeste}
            ' The lambda checks _updatingVistaUI, so radios set by
            ' ActualizarUI_TipoVistaSeleccionado itself do not start another refresh.
            AddHandler radio.Checked, Sub(s, args) If Not _updatingVistaUI Then ActualizarUI_TipoVistaSeleccionado()
        Next
        ' Only the tab control's own selection counts: the selectors inside the tabs raise the same
        ' routed event.
        AddHandler tabProyectos.SelectionChanged, Sub(s, args) If args.OriginalSource Is tabProyectos Then tabProyectos_SelectionChanged(s, args)
        ' Files dropped on the window are opened.
        AllowDrop = True
        ' Drag-and-drop handlers are added only after AllowDrop is set, and they stay attached for
        ' the life of the window.
        AddHandler DragEnter, AddressOf Window_DragEnter
        AddHandler DragOver, AddressOf Window_DragOver
        AddHandler Drop, AddressOf Window_Drop
        ' The top toolbar's tooltips and states, once the toolbars and tabs above exist.
        ApplyLocalization()
    End Sub

#End Region

#Region "Toolbars Izquierdos"
    ''' <summary>
    ''' Both the panel children and the _leftToolbars list are cleared first, so calling this again
    ''' rebuilds the toolbars rather than adding duplicates. The order of the AddLeftToolbar calls
    ''' is the order in which the toolbars are added.
    ''' </summary>
    Private Sub InitLeftToolbars()
        spLeftToolbars.Children.Clear()
        _leftToolbars.Clear()
        AddLeftToolbar(LeftToolbarKind.Principal, CrearToolbarPrincipalWpf(), True)
        AddLeftToolbar(LeftToolbarKind.Encajes, CrearToolbarEncajesWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Edicion, CrearToolbarEdicionWpf(), True)
        AddLeftToolbar(LeftToolbarKind.SeleccionElementos, CrearToolbarSeleccionElementosWpf(), True)
        AddLeftToolbar(LeftToolbarKind.Lineas, CrearToolbarLinWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Superficies, CrearToolbarSupWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Puntos, CrearToolbarPtsWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Notas, CreateNotesToolbar(), False)
        AddLeftToolbar(LeftToolbarKind.Triangulos, CrearToolbarT3Wpf(), False)
        AddLeftToolbar(LeftToolbarKind.Sondeos, CrearToolbarSonWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Bloques, CrearToolbarBlkWpf(), False)
        AddLeftToolbar(LeftToolbarKind.Pentaedros, CreateCapaToolbar(), False)
        ' Removing before adding keeps exactly one SizeChanged subscription, even across repeated
        ' calls; removing a handler that was never added does nothing.
        RemoveHandler spLeftToolbars.SizeChanged, AddressOf SpLeftToolbars_SizeChanged
        AddHandler spLeftToolbars.SizeChanged, AddressOf SpLeftToolbars_SizeChanged
        ' The layout is computed once now, because SizeChanged fires only on later size changes.
        UpdateLeftToolbarsLayout()
    End Sub
    Private Sub SpLeftToolbars_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        UpdateLeftToolbarsLayout()
    End Sub
    ''' <summary>
    ''' True only when there is an active drawing view and that view holds a project.
    ''' </summary>
    Private Function HayProyectoActivo() As Boolean
        Dim view = GetActiveWinFormsView()
        Return view IsNot Nothing AndAlso view.Proyecto IsNot Nothing
    End Function
    ''' <summary>
    ''' A UniformGrid with one column and Rows = 0 works out its row count from the number of
    ''' children, giving one vertical stack of equal-size buttons.
    ''' </summary>
    Private Function CrearToolbarBlkWpf() As Border
        Dim grid As New UniformGrid() With {.Columns = 1, .Rows = 0, .Margin = New Thickness(1.0)}
        PoblarToolbarBlk(grid)

        Dim contenedor As New Border() With {
            .Name = "tbbloques",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1.0),
            .Padding = New Thickness(1.0),
            .Margin = New Thickness(1.0)
        }
        contenedor.Child = grid
        Return contenedor
    End Function
    ''' <summary>
    ''' Same layout as the block toolbar, named tbsondeos and filled by PoblarToolbarSon.
    ''' </summary>
    Private Function CrearToolbarSonWpf() As Border
        Dim grid As New UniformGrid() With {.Columns = 1, .Rows = 0, .Margin = New Thickness(1.0)}
        PoblarToolbarSon(grid)

        Dim contenedor As New Border() With {
            .Name = "tbsondeos",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1.0),
            .Padding = New Thickness(1.0),
            .Margin = New Thickness(1.0)
        }
        contenedor.Child = grid
        Return contenedor
    End Function
    Private Function ToolbarIconExists(resourcePath As String) As Boolean
        Return ToolbarIconLoader.Exists(resourcePath)
    End Function
    ''' <summary>
    ''' The grid is cleared first, so repopulating it, for example after a language change, replaces
    ''' the buttons instead of adding more. Save, delete and copy all go to BlockNoteToolbar_Click,
    ''' and the unit-activity buttons for blocks come after them.
    ''' </summary>
    Private Sub PoblarToolbarBlk(grid As UniformGrid)
        If grid Is Nothing Then Return
        grid.Children.Clear()
        grid.Children.Add(Btn("blksave", TranslateMainWindow("BlockToolbarActions.Save"), "blksave", AddressOf BlockNoteToolbar_Click, False))
        grid.Children.Add(Btn("blkdelete", TranslateMainWindow("BlockToolbarActions.Delete"), "blkborra", AddressOf BlockNoteToolbar_Click, False))
        grid.Children.Add(Btn("blkcopy", TranslateMainWindow("BlockToolbarActions.Copy"), "blkcopy", AddressOf BlockNoteToolbar_Click, False))
        AddUnitActivityButtons(grid, TipoEntidad.Bloque)
    End Sub
    Private Function TranslateMainWindow(key As String) As String
        Return LocalizationService.T("MainWindow", key)
    End Function
    ''' <summary>
    ''' The accessible name of each icon-only button is copied from its tooltip, so the tooltip must
    ''' be set before the SetName call that reads it.
    ''' </summary>
    Private Sub ApplyLocalization()
        btnEditDeposits.ToolTip = DepositsDialog.T("Title")
        SyncMinetrackToolbar()
        UpdateGpuRenderingStatus()
        SyncAutoOrbitToolbar()

        btnPrint.ToolTip = TranslateMainWindow("TopToolbar.Print")
        btnVerTodo.ToolTip = TranslateMainWindow("TopToolbar.FitAll")
        btnZoomWin.ToolTip = TranslateMainWindow("TopToolbar.ZoomWindow")
        btnZoomIn.ToolTip = TranslateMainWindow("TopToolbar.ZoomIn")
        btnZoomOut.ToolTip = TranslateMainWindow("TopToolbar.ZoomOut")
        SyncPanToolbar()
        btnVistaPrev.ToolTip = TranslateMainWindow("TopToolbar.UndoView")
        btnVistaSig.ToolTip = TranslateMainWindow("TopToolbar.RedoView")
        btnVista3DConico.ToolTip = TranslateMainWindow("TopToolbar.View3DConic")
        btnVista3DOrtogonal.ToolTip = TranslateMainWindow("TopToolbar.View3DOrthographic")
        btnVistaSuperior.ToolTip = TranslateMainWindow("TopToolbar.ViewSuperior")
        btnVistaSur.ToolTip = TranslateMainWindow("TopToolbar.ViewSouth")
        btnVistaEste.ToolTip = TranslateMainWindow("TopToolbar.ViewEast")
        btnVistaInferior.ToolTip = TranslateMainWindow("TopToolbar.ViewInferior")
        btnVistaNorte.ToolTip = TranslateMainWindow("TopToolbar.ViewNorth")
        btnVistaOeste.ToolTip = TranslateMainWindow("TopToolbar.ViewWest")
        btnVerArbol.ToolTip = TranslateMainWindow("TopToolbar.ShowTree")
        btnFourViews.ToolTip = DrawViewWinForms.MultiText("Title")
        AutomationProperties.SetName(btnFourViews, CStr(btnFourViews.ToolTip))
        btnTwoViews.ToolTip = DrawViewWinForms.MultiText("TwoViews")
        AutomationProperties.SetName(btnTwoViews, CStr(btnTwoViews.ToolTip))
        btnStackedViews.ToolTip = DrawViewWinForms.MultiText("StackedViews")
        AutomationProperties.SetName(btnStackedViews, CStr(btnStackedViews.ToolTip))
        btnLegendEditor.ToolTip = LocalizationService.T("LegendEditor", "Title")
        AutomationProperties.SetName(btnLegendEditor, CStr(btnLegendEditor.ToolTip))
        btnDraw.ToolTip = TranslateMainWindow("TopToolbar.DrawEntities")
        btnDrawPoints.ToolTip = TranslateMainWindow("TopToolbar.DrawPoints")
        AutomationProperties.SetName(btnDrawPoints, CStr(btnDrawPoints.ToolTip))
        SyncDrawingGridToolbar()
        btnMeasure.ToolTip = LocalizationService.T("Measurement", "Title")
        AutomationProperties.SetName(btnMeasure, CStr(btnMeasure.ToolTip))
        btnSection.ToolTip = LocalizationService.T("Sections", "Title")
        AutomationProperties.SetName(btnSection, CStr(btnSection.ToolTip))
        SyncSectionUndoToolbar()

        ' A tab's close button is found by its "CloseProject" tag, using an ordinal comparison,
        ' inside the StackPanel header; tabs with any other header are skipped.
        If tabProyectos IsNot Nothing Then
            For Each item In tabProyectos.Items
                Dim tab As TabItem = TryCast(item, TabItem)
                If tab IsNot Nothing Then
                    Dim panel As StackPanel = TryCast(tab.Header, StackPanel)
                    If panel IsNot Nothing Then
                        For Each child In panel.Children
                            Dim button As System.Windows.Controls.Button = TryCast(child, System.Windows.Controls.Button)
                            If button IsNot Nothing AndAlso String.Equals(TryCast(button.Tag, String), "CloseProject", StringComparison.Ordinal) Then
                                button.ToolTip = TranslateMainWindow("CloseProject.ToolTip")
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' "Ready" is written only when no status-clear timer is running, so a message that is
        ' still counting down is not overwritten.
        If _statusClearTimer Is Nothing OrElse Not _statusClearTimer.IsEnabled Then
            lblStatus.Text = TranslateMainWindow("Status.Ready")
        End If
    End Sub

    ''' <summary>
    ''' Toggles are dispatched by control name. Comparing IsChecked with True makes an indeterminate
    ''' (Nothing) state count as unchecked.
    ''' </summary>
    Private Sub Blk_Toggle_Click(sender As Object, e As RoutedEventArgs)
        Dim toggle As ToggleButton = TryCast(sender, ToggleButton)
        If toggle Is Nothing Then Return
        Dim checked = (toggle.IsChecked = True)

        Select Case toggle.Name
            Case "verlblk"

            Case "blkdin"
                If checked Then
                    ' Dynamic information is opened with this window's Win32 handle from
                    ' WindowInteropHelper. With no active project, the null-conditional call does
                    ' nothing.
                    GetActiveProyecto()?.ShowDynamicInformation(New WindowInteropHelper(Me).Handle, True)
                Else
                    GetActiveProyecto()?.CloseDynamicInformation()
                End If
            Case Else
        End Select
    End Sub
    Private Sub Blk_Click(sender As Object, e As RoutedEventArgs)
        Dim button As FrameworkElement = TryCast(sender, FrameworkElement)
        If button Is Nothing Then
            Return
        End If

        Select Case button.Name


            Case "infblk"
            Case "filtroblk"
            Case "cfgblk"
            Case "blkact"
            Case "blkactdes"
            Case "blkactin"
            Case "blkactout"
            Case "blksel"
            Case "blkedit"
            Case "blkno"
            Case "blkenvol"
            Case "blkundo"
            Case "blkcopy"
            Case "blk_factor_vol_T3"
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Three action buttons go to SondeoToolbar_Click, and the assay-display and lithology-display
    ''' entries go to Son_Toggle_Click with the last Btn argument True; the unit-activity buttons
    ''' for sondeos follow.
    ''' </summary>
    Private Sub PoblarToolbarSon(grid As UniformGrid)
        grid.Children.Clear()
        grid.Children.Add(Btn("sonsave", LocalizationService.T("MainWindow", "SondeoToolbar.Save"), "sonsave", AddressOf SondeoToolbar_Click, False))
        grid.Children.Add(Btn("sondelete", LocalizationService.T("MainWindow", "SondeoToolbar.Delete"), "sonborra", AddressOf SondeoToolbar_Click, False))
        grid.Children.Add(Btn("soncopy", LocalizationService.T("MainWindow", "SondeoToolbar.Copy"), "soncopy", AddressOf SondeoToolbar_Click, False))
        grid.Children.Add(Btn("barras", LocalizationService.T("MainWindow", "Command.ChangeAssayDisplay"), "sonbarras", AddressOf Son_Toggle_Click, True))
        grid.Children.Add(Btn("lito", LocalizationService.T("MainWindow", "Command.ChangeLithologyDisplay"), "sonlito", AddressOf Son_Toggle_Click, True))
        AddUnitActivityButtons(grid, TipoEntidad.Sondeo)
    End Sub
#End Region
End Class
