' Sets up the main window and handles many of its menu and toolbar actions. The constructor reads
' saved preferences, replaces out-of-range values, and builds the interface settings and thread
' culture before InitializeComponent, then runs the remaining setup steps. Most handlers take the
' project of the active view and open a modal dialog on it. Each dialog gets a callback to
' ShowNewGroup so that the group it creates is shown in that view. DWG, shapefile and database
' imports are first read into a temporary ProyectoGeom and then copied into the target project.
' Interface settings go from the settings dialog through AplicarConfiguracionInterfaz into the
' open views and back into My.Settings.
Imports Microsoft.VisualBasic.Logging
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Threading.Channels
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GalvaRo
Imports GalvaRo.Annotations
Imports GalvaRo.Images
Imports RMFreeCore
Imports RMFreeCore.Analisis
Imports RMFreeCore.Common
Imports RMFreeCore.Configuration
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeCore.Print
Imports RMFreeForms
Imports GarmeRen

Imports System
Imports sysIO = System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports OSGeo.OSR

Imports ogr_csharp
Imports System.Threading

Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports osr_csharp
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports DalleTo
Imports GarmeRen.Help
Imports RMFreeCore.Geometry.Triangulation
Imports MelviLor.ModeloTopologico
Imports RMFreeCore.Geometry
Imports WpfRecMin.HelpTopics
Imports MelviLor.Dialogs
Imports System.Windows.Media.Animation
Imports Ore.Common.Extensions
Partial Public Class MainWindow
    Inherits Window

    Private ReadOnly _dimensionButtons As New Dictionary(Of DimensionMode, ToggleButton)
    Private ReadOnly _savingDocuments As New HashSet(Of ProyectoGeom)
    ''' <summary>
    ''' Starts at -1, which no real selection count can equal, so the first count compared against
    ''' it always differs.
    ''' </summary>
    Private _lastElementSelectionCount As Integer = -1
    Private ReadOnly _fileFolders As New ProjectFileFolderPreferences(Nothing)
    Private ReadOnly _memoryStatusTimer As New DispatcherTimer With {
        .Interval = TimeSpan.FromSeconds(1)
    }
    ''' <summary>
    ''' ConditionalWeakTable keys do not keep a project alive, and an entry goes away once its key
    ''' is collected.
    ''' </summary>
    Private ReadOnly _minetrackMapOptions As New ConditionalWeakTable(Of ProyectoGeom, MinetrackMapOptions)()
    ''' <summary>
    ''' Tracks forms weakly in the same way, keyed by FrmDraw.
    ''' </summary>
    Private ReadOnly _configuredPaneForms As New ConditionalWeakTable(Of FrmDraw, Object)()
    Private _oreControlMachines As New HashSet(Of Integer)()

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so the list can be enumerated before any trips
    ''' are loaded.
    ''' </summary>
    Private _oreControlTrips As IReadOnlyList(Of MinetrackTrip) = Array.Empty(Of MinetrackTrip)()
    Private ReadOnly _recentFiles As New RecentFilePreferences(Nothing)

    ''' <summary>
    ''' Loaded in a field initializer, which runs before the constructor body.
    ''' </summary>
    Private _recoveryOptions As RecoveryOptions = RecoveryOptions.Load()
    Private ReadOnly _recoveryProjects As New Dictionary(Of ProyectoGeom, RecoveryProjectState)()

    Private ReadOnly _preparedToolbarIcons As New Dictionary(Of String, BitmapSource)()

    ''' <summary>
    ''' Defaults to True; StartViewportImport sets it to False before it shows the open popup.
    ''' </summary>
    Private _abrirNuevoProyecto As Boolean = True

    Private _lastStatusMessageId As Integer = 0
    Private _showActiveInTree As Boolean = False
    Private _toolbarIconSize As Integer = 16
    Private _darkMode As Boolean = False
    ''' <summary>
    ''' Light grey default. The constructor overwrites both background values from My.Settings.
    ''' </summary>
    Private _view2DBackgroundArgb As Integer = System.Drawing.Color.FromArgb(230, 235, 240).ToArgb()
    Private _view3DBackgroundArgb As Integer = System.Drawing.Color.FromArgb(230, 235, 240).ToArgb()
    Private TOOLBTN_BACKGROUND As Brush = Brushes.WhiteSmoke
    ''' <summary>
    ''' The D suffix makes this a Decimal literal, which is widened to Double.
    ''' </summary>
    Private _treeLastWidth As Double = 320D
    Private _showImporterProgress As Boolean = False

    Private ReadOnly _leftToolbars As New Dictionary(Of LeftToolbarKind, LeftToolbarInfo)()

    Private _iniciando As Boolean = True
    Private _updatingVistaUI As Boolean = False

    ''' <summary>
    ''' Chooses the import path by file extension. DWG and shapefiles are read into a temporary
    ''' project and copied in with CopyProjectEntitiesCommand. Any other file is loaded straight
    ''' into the target with the caller's kind.
    ''' </summary>
    Private Sub ImportGeometryFile(project As ProyectoGeom,
                                   fileName As String,
                                   kind As String,
                                   pixelSize As Double,
                                   Optional cadWarnings As IList(Of String) = Nothing)

        ' The comparison ignores case, so ".DWG" also takes this branch.
        If String.Equals(Path.GetExtension(fileName), ".dwg", StringComparison.OrdinalIgnoreCase) Then
            Using source As New ProyectoGeom()
                ' The loader always gets "DXF" here, whatever kind the caller passed.
                RecMinImporter.CargarRecMinEnProyecto(source, fileName, "DXF", 0, pixelSize, cadWarnings)
                ' Only the copy runs under the target's SyncGeom lock. The file read above runs
                ' outside the lock.
                SyncLock project.SyncGeom
                    ' The project may have been closed while the file was being read. Throwing
                    ' stops the copy into a disposed project.
                    If project.IsDisposed Then Throw New ObjectDisposedException(NameOf(project))

                    ' Copies every draw item of the source in GetDrawItemsOrdered order, and
                    ' labels the command with the file name.
                    Dim command As New CopyProjectEntitiesCommand(source, project,
                                                                  source.GetDrawItemsOrdered().Select(Function(item) item.Key).ToArray(),
                                                                  Path.GetFileName(fileName))
                    command.Execute()
                End SyncLock
            End Using
            Return
        End If

        If String.Equals(Path.GetExtension(fileName), ".shp", StringComparison.OrdinalIgnoreCase) Then
            Using source = QuavaRex.Gis.ShapeImporter.Read(fileName, CancellationToken.None)
                SyncLock project.SyncGeom
                    If project.IsDisposed Then Throw New ObjectDisposedException(NameOf(project))

                    ' Same copy as the DWG branch, but labelled with the localized shapefile
                    ' import title.
                    Dim command As New CopyProjectEntitiesCommand(source, project,
                                                                  source.GetDrawItemsOrdered().Select(Function(item) item.Key).ToArray(),
                                                                  LocalizationService.T("ShapeImport", "Title"))
                    command.Execute()
                End SyncLock
            End Using
            Return
        End If

        ' Neither DWG nor shapefile: loads directly into the target project, with no temporary
        ' source and no copy command.
        RecMinImporter.CargarRecMinEnProyecto(project, fileName, kind, 0, pixelSize, cadWarnings)
    End Sub

    Private Sub ConfigureSondeoDatabaseImport(form As Frm_sondeos_select, project As ProyectoGeom)
        ' The form calls this delegate with the chosen data source. The wizard writes into the
        ' given project, not into the form's own project.
        form.ImportData = Function(source As SondeoDataSourceContext) AbrirSondeoTablesImportWizard(source, form, project)
    End Sub

    Private Sub AddSondeoTableImportMenu(parent As ItemsControl)
        Dim menuItem As MenuItem = New MenuItem() With {.Name = "mimportDrillholes",
                                                       .Header = SondeoTableImportDialog.T("Title")}
        RequireActiveProject(menuItem)
        AddHandler menuItem.Click, AddressOf StartSondeoTableImport
        parent.Items.Add(menuItem)
    End Sub

    Private Sub StartSondeoTableImport(sender As Object, e As RoutedEventArgs)
        ' Marking the event handled stops the routed Click from bubbling up to parent menu items.
        e.Handled = True
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If project Is Nothing Then Return

        ' After the import, the callback runs ShowNewGroup on the same view with Nothing and -1.
        Dim dialog As SondeoTableImportDialog = New SondeoTableImportDialog(project, Sub() ShowNewGroup(view, Nothing, -1))
        dialog.Owner = Me
        ' Copies the current theme brushes into the dialog's resources. A later theme change does
        ' not reach a dialog that is already open.
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
        Next

        dialog.ShowDialog()
    End Sub

    Private Sub AddSondeoTableSetsMenu(parent As ItemsControl)
        Dim menuItem As MenuItem = New MenuItem() With {.Header = SondeoTableSetsDialog.T("Manage"),
                                                        .Name = "mSondeoTableSets"}
        ' Shares its handler with the project store options command.
        AddHandler menuItem.Click, AddressOf ProjectStoreOptions_Click
        parent.Items.Add(menuItem)
    End Sub

    Private Sub SondeoToolbar_Click(sender As Object, e As RoutedEventArgs)
        Dim button As FrameworkElement = TryCast(sender, FrameworkElement)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If button Is Nothing OrElse project Is Nothing Then Return

        ' Without any drill-hole nodes, only a temporary message is shown, and none of the three
        ' actions runs.
        Dim nodes = SondeoToolbarOperations.Nodes(project)
        If nodes.Count = 0 Then
            MostrarMensajeTemporal(TranslateMainWindow("SondeoToolbar.Empty"), 5)
            Return
        End If

        Try
            ' Chooses the action by the button's Name. Any name other than sonsave, sondelete or
            ' soncopy does nothing.
            Select Case button.Name
                Case "sonsave"
                    Dim dialog As SaveFileDialog = New SaveFileDialog() With {.InitialDirectory = _fileFolders.InitialDirectory(project, "RMRX"),
                                                                              .Title = TranslateMainWindow("SondeoToolbar.Save"),
                                                                              .Filter = TranslateMainWindow("SaveRmrx.Filter"),
                                                                              .DefaultExt = ".rmrx",
                                                                              .AddExtension = True,
                                                                              .FileName = "Sondeos.rmrx"}
                    ' ShowDialog returns a nullable Boolean, and a Nothing result counts as False
                    ' here, so the file is not saved.
                    If dialog.ShowDialog(Me) Then
                        SondeoToolbarOperations.Document(project).Save(dialog.FileName)
                        ' Stores the chosen folder under the "RMRX" key, and InitialDirectory
                        ' reads it back for the next save.
                        _fileFolders.Remember(project, "RMRX", dialog.FileName)
                        MostrarMensajeTemporal(TranslateMainWindow("SondeoToolbar.Saved"), 5)
                    End If

                Case "sondelete"
                    ' The view is refreshed only when DeleteAll reports that it deleted something.
                    If SondeoToolbarOperations.DeleteAll(project, TranslateMainWindow("SondeoToolbar.DeleteCommand")) Then
                        PostImportRefresh(view)
                    End If

                Case "soncopy"
                    RecMinImporter.CopiarSeleccionAlPortapapeles(project, nodes)
                    MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
            End Select
        Catch ex As Exception
            ' Any failure in the three actions is shown in a message box and not rethrown.
            MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
        End Try
    End Sub

    Private Sub StartSurfaceEnvelope()
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If project Is Nothing Then Return

        ' An envelope needs at least two source surfaces. With zero or one, only the message is
        ' shown.
        If SurfaceEnvelopeOperations.Sources(project).Count < 2 Then
            MostrarMensajeTemporal(SurfaceEnvelopeDialog.T("NeedSources"), 6)
            Return
        End If

        ' The dialog passes the index of the group it created, which is shown as a Triangulo
        ' group.
        Dim createEnvelope As Action(Of Integer) = Sub(index) ShowNewGroup(view, TipoEntidad.Triangulo, index)
        Dim dialog As SurfaceEnvelopeDialog = New SurfaceEnvelopeDialog(project, createEnvelope, Nothing) With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
        Next
        dialog.ShowDialog()
    End Sub
    Private Sub StartSurfaceVolume()
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        ' The project comes from GetActiveProyecto, while the view captured above is used by the
        ' MeshGenerated callback.
        Dim project As ProyectoGeom = GetActiveProyecto()
        If project Is Nothing Then Return

        Dim dialog As SurfaceVolumeDialog = New SurfaceVolumeDialog(project, Nothing, Nothing) With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
        Next
        ' Each MeshGenerated event passes the new group's index to ShowNewGroup.
        AddHandler dialog.MeshGenerated, Sub(index) ShowNewGroup(view, TipoEntidad.Triangulo, index)
        dialog.ShowDialog()
    End Sub

    Private Function LoadToolbarIcon(path As String) As BitmapSource
        ' The key combines the path and the theme, so "a.png|True" and "a.png|False" are cached
        ' separately. Switching themes loads the other variant once and keeps both.
        Dim key As String = path & "|" & _darkMode.ToString()
        Dim result As BitmapSource = Nothing
        If _preparedToolbarIcons.TryGetValue(key, result) Then Return result
        result = ToolbarIconLoader.Load(path, _darkMode)
        _preparedToolbarIcons(key) = result
        Return result
    End Function

    Private Sub StartTriangleContours()
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If project Is Nothing Then Return

        ' Contours are shown as Superficie groups, whereas the envelope and clip dialogs create
        ' Triangulo groups.
        Dim createGroup As Action(Of Integer) = Sub(index) ShowNewGroup(view, TipoEntidad.Superficie, index)
        Dim dialog As TriangleContoursDialog = New TriangleContoursDialog(project, createGroup, Nothing) With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
        Next
        dialog.ShowDialog()
    End Sub

    Private Sub StartTriangleLineClip(sender As Object, e As RoutedEventArgs)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If project Is Nothing Then Return

        Dim createGroup As Action(Of Integer) = Sub(index) ShowNewGroup(view, TipoEntidad.Triangulo, index)
        Dim dialog As TriangleLineClipDialog = New TriangleLineClipDialog(project, createGroup) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    Private Sub ShowConstrainedTriangulationStatus(view As DrawViewWinForms,
                                                   groupIndex As Integer,
                                                   Optional maxSegmentLength As Double = 0.0R,
                                                   Optional regularCellSize As Double = 0.0R)
        Dim project As ProyectoGeom = view?.Proyecto
        ' The group index must be between 0 and Count-1. With four groups, 4 or -1 returns without
        ' doing anything.
        If project Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= project.Superficies.Groups.Count Then Return

        Dim group = project.Superficies.Groups(groupIndex)
        ' Deleted groups, and groups with fewer than three members, are not triangulated.
        If group.Deleted OrElse group.Count < 3 Then Return

        ' Note the argument order: regularCellSize comes before maxSegmentLength, the reverse of
        ' this method's parameters.
        Dim operation = CreateTriangulationJob(project, groupIndex, group, regularCellSize, maxSegmentLength, view)
        Dim dialog As TriangulationStatusWindow = New TriangulationStatusWindow(operation) With {.Owner = Me}
        ' The status window is modal and receives the job built above.
        dialog.ShowDialog()
    End Sub

    Private Sub AddUnitActivityButtons(grid As UniformGrid, kind As TipoEntidad)
        ' The prefix only shapes button names. Capa, and any kind not listed, use "capa".
        Dim prefix As String
        Select Case kind
            Case TipoEntidad.Sondeo : prefix = "son"
            Case TipoEntidad.Bloque : prefix = "blk"
            Case TipoEntidad.Punto : prefix = "pts"
            Case Else : prefix = "capa"
        End Select

        For Each inverted In {False, True}
            ' Builds two buttons, activate-all and invert. For Sondeo with inverted True the text
            ' key is "InvertSondeo" and the name is "sonUnitsInvert".
            Dim key As String = If(inverted, "Invert", "ActivateAll") & kind.ToString()
            Dim text As String = LocalizationService.T("UnitActivityToolbar", key)
            Dim button As Button = Btn($"{prefix}Units{If(inverted, "Invert", "ActivateAll")}",
                                       text, "sonact", AddressOf UnitActivityToolbar_Click, False)
            ' UnitActivityToolbar_Click reads this tuple back to know which kind to act on and
            ' which mode.
            button.Tag = (kind, inverted)
            ' Replaces the button content with a generated icon at the current toolbar icon size.
            button.Content = New Image With {.Width = _toolbarIconSize,
                                             .Height = _toolbarIconSize,
                                             .Stretch = Stretch.Uniform,
                                             .Source = UnitActivityToolbarIcon.Create(inverted)}
            ' Sets the automation name to the localized text, since the button shows only an
            ' image.
            System.Windows.Automation.AutomationProperties.SetName(button, text)
            grid.Children.Add(button)
        Next
    End Sub

    Private Function CreateCapaToolbar() As Border
        Dim config As UniformGrid = New UniformGrid With {.Columns = 1,
                                                       .Margin = New Thickness(1)}
        AddUnitActivityButtons(config, TipoEntidad.Capa)

        ' The border named "tbPentaedros" holds only the Capa activity buttons.
        Dim grupo As Border = New Border With {.Name = "tbPentaedros",
                                               .Child = config,
                                               .BorderThickness = New Thickness(1),
                                               .Padding = New Thickness(1),
                                               .Margin = New Thickness(1)}
        Return grupo
    End Function

    Private Sub UnitActivityToolbar_Click(sender As Object, e As RoutedEventArgs)
        Dim button As Button = TryCast(sender, Button)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim project As ProyectoGeom = view?.Proyecto
        If button Is Nothing OrElse project Is Nothing Then Return

        ' The Tag must hold the (TipoEntidad, Boolean) tuple set in AddUnitActivityButtons. This
        ' cast runs outside the Try.
        Dim request = CType(button.Tag, (kind As TipoEntidad, inverted As Boolean))
        Try
            ' The button's tooltip text is passed as the command's label.
            Dim command = UnitActivityOperations.BuildCommand(project,
                                                              request.kind,
                                                              request.inverted,
                                                              CStr(button.ToolTip))
            ' A Nothing command means no unit would change, so nothing is executed.
            If command Is Nothing Then
                MostrarMensajeTemporal(LocalizationService.T("UnitActivityToolbar", "NoChanges"), 5)
                Return
            End If
            ' The command runs through the project's EjecutarComando, and then the view is
            ' refreshed.
            project.EjecutarComando(command)
            PostImportRefresh(view)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, TranslateMainWindow("Error.Title"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Shared Function ViewportImportText(key As String) As String
        Return LocalizationService.T("ViewportImport", key)
    End Function

    Private Sub UpdateViewportImportAvailability()
        If _openViewButton Is Nothing Then Return
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        ' The button is enabled only when the active view has a project and ViewportImportTransfer
        ' accepts its viewport state.
        _openViewButton.IsEnabled = view?.Proyecto IsNot Nothing AndAlso ViewportImportTransfer.IsAvailable(view.Frm?.ViewportState)
    End Sub

    Private Sub StartViewportImport(anchor As FrameworkElement)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim window As Import.ProjectedImportWindow = Nothing
        Try
            ' If the capture throws an ArgumentException, window stays Nothing and the method
            ' returns on the next line.
            window = view?.Frm?.CaptureImportWindow()
        Catch exp As ArgumentException
        End Try
        If window Is Nothing OrElse view?.Proyecto Is Nothing Then Return
        _abrirNuevoProyecto = False
        ' Keeps the view and the captured window so that a later database open can add its data
        ' inside that window.
        _viewportImport = New ViewportImportRequest() With {.View = view,
                                                            .Window = window}
        MostrarPopupAbrir(anchor)
    End Sub

    Private Sub OpenDatabaseInViewport(drillholes As Boolean, request As ViewportImportRequest)
        ' Closes the open popup before the modal form appears.
        popupAbrir.IsOpen = False
        ' The project may have been closed since the request was made, so a disposed project ends
        ' the import.
        If request.View.Proyecto Is Nothing OrElse request.View.Proyecto.IsDisposed Then Return
        Using source As New ProyectoGeom()
            ' Gives the temporary source the target's deposit. After the form, the possibly
            ' changed deposit is remembered on the target.
            source.DefaultDeposit = request.View.Proyecto.DefaultDeposit
            If drillholes Then
                Using form As Frm_sondeos_select = New Frm_sondeos_select(source,
                                                                          _interfaceSettings.DarkMode,
                                                                          Nothing,
                                                                          Nothing)
                    ' The drill-hole table wizard writes into the target project, not into the
                    ' temporary source.
                    ConfigureSondeoDatabaseImport(form, request.View.Proyecto)
                    form.ShowDialog()
                End Using
            Else
                Using form As RecMinPro.Frm_blk_select = New RecMinPro.Frm_blk_select(source, _interfaceSettings.DarkMode, Nothing)
                    form.ShowDialog()
                End Using
            End If
            ' Adds the source into the target within the captured window. This runs whatever
            ' result the form closed with.
            ViewportImportTransfer.Add(source,
                                       request.View.Proyecto,
                                       request.Window,
                                       ViewportImportText("Title"))
            request.View.Proyecto.RememberDepositReference(source.DefaultDeposit)
        End Using
        PostImportRefresh(request.View)
    End Sub

    ''' <summary>
    ''' The order matters: culture and interface settings are set before InitializeComponent, so the
    ''' window is built with the chosen culture and drill-hole name style.
    ''' </summary>
    Public Sub New()
        referenciaCultural = My.Settings.Cultura
        ' An empty or blank saved culture falls back to "es-ES".
        If String.IsNullOrWhiteSpace(referenciaCultural) Then
            referenciaCultural = "es-ES"
        End If
        InicializarCulture()

        _toolbarIconSize = My.Settings.ToolbarIconSize
        ' Only 16, 20, 24, 32 and 48 are accepted. A saved 18, for example, becomes 16.
        Select Case _toolbarIconSize
            Case 16, 20, 24, 32, 48
            Case Else
                _toolbarIconSize = 16
        End Select
        _darkMode = My.Settings.DarkMode
        _showActiveInTree = My.Settings.ShowActiveInTree
        _view2DBackgroundArgb = My.Settings.View2DBackgroundArgb
        _view3DBackgroundArgb = My.Settings.View3DBackgroundArgb

        Dim rasterAction As Integer = My.Settings.RasterTextureSourceAction
        ' Values outside 0 to 2 become 1 before being cast to RasterTextureSourceAction.
        If rasterAction < 0 OrElse rasterAction > 2 Then
            rasterAction = 1
        End If
        Dim pixelSize As Double = My.Settings.DefaultNonGeoreferencedPixelSize
        ' Zero, negative, NaN or infinite pixel sizes become 1. A saved 0, for example, is used as
        ' 1.
        If pixelSize <= 0 OrElse Double.IsNaN(pixelSize) OrElse Double.IsInfinity(pixelSize) Then
            pixelSize = 1
        End If

        _interfaceSettings = New InterfaceSettings() With {
            .SondeoNameFontFamily = My.Settings.SondeoNameFontFamily,
            .SondeoNameFontSize = My.Settings.SondeoNameFontSize,
            .SondeoNameBold = My.Settings.SondeoNameBold,
            .SondeoNameItalic = My.Settings.SondeoNameItalic,
            .ToolbarSize = CType(_toolbarIconSize, ToolbarIconSize),
            .DarkMode = _darkMode,
            .ShowActiveInTree = _showActiveInTree,
            .View2DBackgroundArgb = _view2DBackgroundArgb,
            .View3DBackgroundArgb = _view3DBackgroundArgb,
            .CultureName = referenciaCultural,
            .RasterTextureAction = CType(rasterAction, RasterTextureSourceAction),
            .DefaultNonGeoreferencedPixelSize = pixelSize
        }
        SondeoNameStyle.Apply(_interfaceSettings)
        LoadRecoveryPreferences()
        InitializeComponent()
        ' Subscribes to a Shared event on LegendLibrary, so library changes reach this window.
        AddHandler RMFreeCore.IO.Xml.LegendLibrary.Changed, AddressOf OnLegendLibraryChanged
        InitializeDocumentCommands()
        InitializeProjectAvailability()
        InitializePitProtection()
        InicializarStatusTimer()
    End Sub

    Private Sub btnInterfaceSettings_Click(sender As Object, e As RoutedEventArgs)
        MostrarConfiguracionInterfaz()
    End Sub

    ''' <summary>
    ''' Opens the interface settings (part 009's FrmInterfaceSettings) on the window's settings. While it
    ''' is open each change is previewed; on Cancel the form previews the settings it started from. An
    ''' accepted dialog has written the window's settings: they are applied and saved in My.Settings.
    ''' </summary>
    Private Sub MostrarConfiguracionInterfaz()
        Using form As New RMFreeForms.FrmInterfaceSettings(_interfaceSettings, AddressOf AplicarConfiguracionInterfaz)
            ' Wraps the WPF window's handle as a WinForms owner so the form is modal over this
            ' window. Any result other than OK returns here, and nothing is applied or saved.
            If form.ShowDialog(New WinFormsWindowOwner(New System.Windows.Interop.WindowInteropHelper(Me).Handle)) <> System.Windows.Forms.DialogResult.OK Then Return
        End Using
        ' Applies the settings the dialog wrote before they are copied into My.Settings.
        AplicarConfiguracionInterfaz(_interfaceSettings)
        ' Recovery preferences are saved before the My.Settings values below.
        SaveRecoveryPreferences()
        My.Settings.SondeoNameFontFamily = _interfaceSettings.SondeoNameFontFamily
        My.Settings.SondeoNameFontSize = _interfaceSettings.SondeoNameFontSize
        My.Settings.SondeoNameBold = _interfaceSettings.SondeoNameBold
        My.Settings.SondeoNameItalic = _interfaceSettings.SondeoNameItalic
        ' These values come from the window's fields, while the font and raster values come from
        ' _interfaceSettings.
        My.Settings.ToolbarIconSize = _toolbarIconSize
        My.Settings.DarkMode = _darkMode
        My.Settings.ShowActiveInTree = _showActiveInTree
        My.Settings.View2DBackgroundArgb = _view2DBackgroundArgb
        My.Settings.View3DBackgroundArgb = _view3DBackgroundArgb
        My.Settings.Cultura = referenciaCultural
        My.Settings.RasterTextureSourceAction = CInt(_interfaceSettings.RasterTextureAction)
        My.Settings.DefaultNonGeoreferencedPixelSize = _interfaceSettings.DefaultNonGeoreferencedPixelSize
        My.Settings.Save()
    End Sub

    ''' <summary>Applies theme, view backgrounds, drill-hole names, tree, raster action, toolbar size and culture.</summary>
    Private Sub AplicarConfiguracionInterfaz(settings As RMFreeCore.Configuration.InterfaceSettings)
        AplicarTema(settings.DarkMode)
        SetViewBackgroundColors(settings.View2DBackgroundArgb, settings.View3DBackgroundArgb)
        RMFreeCore.Configuration.SondeoNameStyle.Apply(settings)
        _showActiveInTree = settings.ShowActiveInTree
        ' Only tabs whose content is a DrawViewWinForms receive the tree and raster settings.
        For Each view In tabProyectos.Items.OfType(Of TabItem)().Select(Function(t) TryCast(t.Content, DrawViewWinForms)).Where(Function(v) v IsNot Nothing)
            view.SetShowActiveInTree(settings.ShowActiveInTree)
            view.SetRasterTextureSourceAction(settings.RasterTextureAction)
        Next
        ' The left toolbars are rebuilt only when the icon size actually changes.
        If _toolbarIconSize <> CInt(settings.ToolbarSize) Then
            _toolbarIconSize = CInt(settings.ToolbarSize)
            InitLeftToolbars()
        End If
        ' Compared ignoring case, so changing "es-es" to "es-ES" does not reload the culture or
        ' localization.
        If Not String.Equals(referenciaCultural, settings.CultureName, StringComparison.OrdinalIgnoreCase) Then
            referenciaCultural = settings.CultureName
            InicializarCulture()
            ApplyLocalization()
        End If
    End Sub

    Private Sub InicializarStatusTimer()
        ' Ticks every three seconds and calls StatusClearTimer_Tick.
        _statusClearTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3)}
        AddHandler _statusClearTimer.Tick, AddressOf StatusClearTimer_Tick
    End Sub

    Public Sub InitGdal()
        ' The runtime paths are configured first, then the GDAL raster drivers and the OGR vector
        ' drivers are registered.
        GisRuntimePaths.Configure(System.AppContext.BaseDirectory)
        Gdal.AllRegister()
        Ogr.RegisterAll()
    End Sub
    Public Sub InicializarCulture()
        ' Passing False ignores the user's regional overrides, so the culture's standard formats
        ' are used.
        Dim culture As CultureInfo = New CultureInfo(referenciaCultural, False)
        ' Only the clone gets the invariant-style separators, so the UI culture keeps its own.
        ' Under es-ES, 1234.5 formatted with "N1" gives "1,234.5" instead of "1.234,5".
        Dim numericCulture As CultureInfo = DirectCast(culture.Clone(), CultureInfo)
        With numericCulture.NumberFormat
            .NumberDecimalSeparator = "."
            .NumberGroupSeparator = ","
            .CurrencyDecimalSeparator = "."
            .CurrencyGroupSeparator = ","
        End With
        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
        System.Threading.Thread.CurrentThread.CurrentCulture = numericCulture
        ' Sets the same cultures as defaults, so threads started later use them as well.
        CultureInfo.DefaultThreadCurrentUICulture = culture
        CultureInfo.DefaultThreadCurrentCulture = numericCulture
        ' Localization files are read from Resources\Localization under the application's base
        ' directory.
        Dim ruta As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources\Localization")
        LocalizationService.Initialize(referenciaCultural, ruta)
    End Sub

End Class
