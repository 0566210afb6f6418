' Runs the main window's project-bound commands: the points toolbar, the controls that need an
' open project, first-run and release-notes help, the recent-files menu, auto-recovery settings
' and timer, the roof-base dialog, the 2D/3D section tool, shapefile export and CAD import
' warnings. Project-dependent controls are not switched one by one: they bind IsEnabled to the
' HasActiveProject dependency property, which UpdateProjectAvailability sets. The section tool
' keeps at most one 2D owner and one 3D owner. The _syncingSectionTool flag stops the toolbar sync
' and the Checked handler from re-entering each other. Recovery state lives in _recoveryOptions,
' _recoveryTimer, _recoveryCancel and _recoveryProjects, and the methods here keep those fields
' consistent.
Option Strict On
Option Explicit On
Option Infer On


Imports System.Configuration
Imports System.Globalization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports gdal_csharp
Imports ogr_csharp
Imports osr_csharp
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ACadSharp
Imports ACadSharp.Blocks
Imports ACadSharp.Entities
Imports ACadSharp.Exceptions
Imports ACadSharp.IO
Imports ACadSharp.Tables
Imports HelixToolkit.SharpDX
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.Wpf.SharpDX.Model
Imports HelixToolkit.Wpf.SharpDX.Model.Scene
Imports Microsoft.Win32
Imports RecMin.Dlg
Imports RecMin.Indexador
Imports MelviLor
Imports RMFreeCore.Localization
Imports RMFreeForms
Imports GarmeRen
Imports DalleTo
Imports QuavaRex.Dxf
Imports WinForms = System.Windows.Forms


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Sets IsEnabled on each child of the points toolbar grid according to its Name. The two
    ''' filter buttons and the CSV export button ask PointToolbarOperations; every other button only
    ''' needs an active project. Does nothing until the points toolbar exists in _leftToolbars.
    ''' </summary>
    Private Sub UpdatePointsToolbarAvailability()
        If _leftToolbars.ContainsKey(LeftToolbarKind.Puntos) Then
            Dim proyecto As ProyectoGeom = GetActiveProyecto()
            For Each toolbarControl As Control In _leftToolbars(LeftToolbarKind.Puntos).Grid.Children
                Select Case toolbarControl.Name
                    Case "ptsdelint3", "ptsdeloutt3"
                        toolbarControl.IsEnabled = PointToolbarOperations.CanFilter(proyecto)
                    Case "ptstocsv"
                        toolbarControl.IsEnabled = PointToolbarOperations.CanExportCsv(proyecto)
                    Case Else
                        toolbarControl.IsEnabled = proyecto IsNot Nothing
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the sender's Name. The project comes from the active WinForms view, so the
    ''' refreshes below can target that view. Every path, including the early Returns inside Try,
    ''' ends in Finally, which re-evaluates the toolbar because a delete or filter can change what
    ''' is still allowed.
    ''' </summary>
    Private Sub PointToolbar_Click(sender As Object, e As RoutedEventArgs)
        Dim button = TryCast(sender, FrameworkElement)
        Dim drawView = GetActiveWinFormsView()
        Dim proyecto = drawView?.Proyecto
        If button Is Nothing OrElse proyecto Is Nothing Then Return
        Try
            Select Case button.Name
                Case "savepts"
                    SaveEntityFile(TipoEntidad.Punto, False)
                Case "ptstocsv"
                    ' CanExportCsv is checked again at click time, so a stale enabled state cannot
                    ' start an export.
                    If PointToolbarOperations.CanExportCsv(proyecto) Then SaveEntityFile(TipoEntidad.Punto, True)
                Case "borrapts"
                    ' The view is refreshed only when DeleteAll reports that it removed something;
                    ' it receives the localized command name.
                    If PointToolbarOperations.DeleteAll(proyecto, TranslateMainWindow("PointToolbar.DeleteCommand")) Then PostImportRefresh(drawView)
                Case "ptscopy"
                    ' With no visible points the user gets a short notice and nothing is copied;
                    ' Finally still runs.
                    Dim visibles = PointToolbarOperations.VisiblePoints(proyecto)
                    If visibles.Count = 0 Then
                        MostrarMensajeTemporal(TranslateMainWindow("PointToolbar.NoVisible"), 5)
                        Return
                    End If
                    RecMinImporter.CopiarSeleccionAlPortapapeles(proyecto, visibles)
                    MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)
                Case "ptsdelint3", "ptsdeloutt3"
                    If Not PointToolbarOperations.CanFilter(proyecto) Then Return
                    Dim eliminados As Integer
                    Dim conservados As Integer
                    ' The boolean is True only for ptsdelint3 (the inside filter). Filter fills
                    ' eliminados and conservados by reference, and the message receives
                    ' filteredCount, kept and removed in that order, even when nothing was
                    ' filtered.
                    Dim filteredCount = PointToolbarOperations.Filter(
                        proyecto,
                        button.Name = "ptsdelint3",
                        If(button.Name = "ptsdelint3", TranslateMainWindow("PointToolbar.InsideCommand"), TranslateMainWindow("PointToolbar.OutsideCommand")),
                        eliminados,
                        conservados)
                    If filteredCount > 0 Then PostImportRefresh(drawView)
                    MostrarMensajeTemporal(
                        LocalizationService.T("MainWindow", "PointToolbar.Filtered", filteredCount, conservados, eliminados),
                        12)
                Case Else
                    ' Any button name not listed above falls through to the not-implemented
                    ' notice.
                    MostrarFuncionNoImplementada(sender)
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
        Finally
            UpdatePointsToolbarAvailability()
        End Try
    End Sub

    ''' <summary>
    ''' Read-only wrapper over a dependency property so bindings can observe it; only
    ''' UpdateProjectAvailability writes the value.
    ''' </summary>
    Public ReadOnly Property HasActiveProject As Boolean
        Get
            Return CBool(GetValue(HasActiveProjectProperty))
        End Get
    End Property

    ''' <summary>
    ''' Binds IsEnabled one-way to this window's HasActiveProject and returns the same control so
    ''' calls can be chained. Assigning IsEnabled directly afterwards would replace the binding with
    ''' a local value.
    ''' </summary>
    Private Function RequireActiveProject(Of T As UIElement)(control As T) As T
        BindingOperations.SetBinding(control, UIElement.IsEnabledProperty, _
            New Binding("HasActiveProject") With {.Source = Me, .Mode = BindingMode.OneWay})
        Return control
    End Function

    Private Function MakeProjectIconButton(key As String, icon As String, label As String) As Button
        Return RequireActiveProject(MakeIconButton(key, icon, label))
    End Function

    ''' <summary>
    ''' A disposed project counts as no project. Call this whenever the active project changes, or
    ''' every bound control keeps its old state.
    ''' </summary>
    Private Sub UpdateProjectAvailability()
        Dim project = GetActiveProyecto()
        SetValue(HasActiveProjectProperty, project IsNot Nothing AndAlso Not project.IsDisposed)
    End Sub

    ''' <summary>
    ''' The array is typed Object, so each element is cast to UIElement on the way into the loop.
    ''' The final update gives the new bindings a correct starting value.
    ''' </summary>
    Private Sub InitializeProjectAvailability()
        For Each control As UIElement In New Object() {
            btnPrint, btnVerTodo, btnVerArbol,
            btnVista3DConico, btnVista3DOrtogonal,
            btnVistaSuperior, btnVistaInferior, btnVistaSur, btnVistaNorte, btnVistaEste, btnVistaOeste}
            RequireActiveProject(control)
        Next
        UpdateProjectAvailability()
    End Sub

    Private Sub ShowReleaseNotesHelp()
        Dim dialog = New ReleaseNotesDialog(_darkMode) With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' ContentRendered can fire more than once; _quickStartChecked limits the startup check to the
    ''' first time.
    ''' </summary>
    Private Sub ShowFirstRunHelp(sender As Object, e As EventArgs) Handles Me.ContentRendered
        If _quickStartChecked Then Return
        _quickStartChecked = True
        If QuickStartDialog.ShouldShowOnStartup(My.Settings.AlphaWelcomeShown, My.Settings.QuickStartRevisionSeen) Then ShowQuickStartHelp()
    End Sub

    ''' <summary>
    ''' After the dialog closes, the same startup condition is tested again. If it still holds, the
    ''' welcome is marked as shown and the seen revision is raised to at least 1 (0 becomes 1, 3
    ''' stays 3) before saving. Only IO, access and configuration errors from Save are traced; any
    ''' other exception propagates.
    ''' </summary>
    Private Sub ShowQuickStartHelp()
        Dim dialog = New QuickStartDialog(_darkMode) With {.Owner = Me}
        dialog.ShowDialog()
        If QuickStartDialog.ShouldShowOnStartup(My.Settings.AlphaWelcomeShown, My.Settings.QuickStartRevisionSeen) Then
            My.Settings.AlphaWelcomeShown = True
            My.Settings.QuickStartRevisionSeen = Math.Max(My.Settings.QuickStartRevisionSeen, 1)
            Try
                My.Settings.Save()
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ConfigurationErrorsException
                Trace.TraceWarning("Could not save welcome preference: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The submenu is rebuilt on every SubmenuOpened so it shows the current list. It is also
    ''' filled once now so the item has children and behaves as a submenu from the start.
    ''' </summary>
    Private Sub AddRecentFilesMenu(parent As MenuItem)
        Dim file = New MenuItem With {.Name = "mrecentFiles", .Header = DocumentText("RecentFiles")}
        AddHandler file.SubmenuOpened, Sub() FillRecentFilesMenu(file)
        FillRecentFilesMenu(file)
        parent.Items.Add(file)
    End Sub

    ''' <summary>
    ''' An empty list yields a single disabled placeholder. Each header puts an access-key
    ''' underscore before the 1-based index and doubles underscores in the file name so WPF shows
    ''' them literally: the third entry "a_b.rmrx" becomes "_3  a__b.rmrx". Each click handler
    ''' captures that iteration's own file.
    ''' </summary>
    Private Sub FillRecentFilesMenu(menu As MenuItem)
        menu.Items.Clear()
        Dim files = _recentFiles.Read()
        If files.Length = 0 Then menu.Items.Add(New MenuItem With {.Header = DocumentText("NoRecentFiles"), .IsEnabled = False})
        For index = 0 To files.Length - 1
            Dim file = files(index)
            Dim item As New MenuItem With {
                .Header = "_" & (index + 1).ToString() & "  " & System.IO.Path.GetFileName(file.FileName).Replace("_", "__"),
                .ToolTip = file.FileName
            }
            AddHandler item.Click, Sub() OpenProjectFile(file.FileName, file.Format)
            menu.Items.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Opens one named file (a recent file) as AbrirFicheroRecMin opens each chosen file: a
    ''' .rmrx document, or any file when no project is open, in a new project; other kinds into
    ''' the active one. The file is read as the kind it was opened as (a .csv of points as PTS).
    ''' </summary>
    Private Async Sub OpenProjectFile(fileName As String, Optional format As String = Nothing)
        ' An explicit format wins. Otherwise the upper-cased extension decides: ".SU" maps to SUP,
        ' ".DWG" to DXF, and any other extension loses its dot (".shp" gives "SHP", no extension
        ' gives an empty string).
        Dim ext = System.IO.Path.GetExtension(fileName).ToUpperInvariant()
        Dim formatType = If(format, If(ext = ".SU", "SUP", If(ext = ".DWG", "DXF", ext.TrimStart("."c))))
        ' Only a .rmrx is opened as the document (ProyectoGeom.MarkDocumentOpened takes no other kind).
        Dim asDocument = formatType = "RMRX"
        ' A new project is created for an .rmrx or when none is open. A Nothing view ends the open
        ' silently, and the view zooms to all only when a new project received the file.
        Dim newProject = asDocument OrElse Not HayProyectoActivo()
        Dim view = ObtenerProyectoDestino(newProject, System.IO.Path.GetFileName(fileName))
        If view Is Nothing Then Return
        Dim opened = Await ImportarEnProyectoAsync(view, fileName, formatType, Nothing, GetActiveProyecto(), asDocument, False)
        If opened AndAlso newProject Then view.Frm?.VerTodo()
    End Sub

    ''' <summary>
    ''' Looks up keys in the ProjectRecovery localization section; it is Shared so it can be used
    ''' without a window instance.
    ''' </summary>
    Friend Shared Function RecoveryText(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("ProjectRecovery", key, args)
    End Function

    ''' <summary>
    ''' Copies the stored recovery options into the interface settings. SaveRecoveryPreferences
    ''' performs the reverse copy.
    ''' </summary>
    Private Sub LoadRecoveryPreferences()
        _interfaceSettings.AutoRecoveryEnabled = _recoveryOptions.Enabled
        _interfaceSettings.AutoRecoveryMinutes = _recoveryOptions.IntervalMinutes
        _interfaceSettings.AutoRecoveryVersions = _recoveryOptions.Versions
        _interfaceSettings.AutoRecoveryTransientSeconds = _recoveryOptions.TransientDelaySeconds
    End Sub

    ''' <summary>
    ''' Builds a fresh options object from the interface settings. If saving fails, the error is
    ''' logged and a warning shown, but the new options stay in effect in memory. Turning recovery
    ''' off cancels any running recovery work through _recoveryCancel.
    ''' </summary>
    Private Sub SaveRecoveryPreferences()
        _recoveryOptions = New RMFreeCore.Common.RecoveryOptions With {
            .Enabled = _interfaceSettings.AutoRecoveryEnabled,
            .IntervalMinutes = _interfaceSettings.AutoRecoveryMinutes,
            .Versions = _interfaceSettings.AutoRecoveryVersions,
            .TransientDelaySeconds = _interfaceSettings.AutoRecoveryTransientSeconds
        }
        Try
            _recoveryOptions.Save()
        Catch ex As Exception
            RMFreeCore.Common.RecoveryStore.Current?.Log("Recovery preferences not saved", ex)
            MessageBox.Show(Me, RecoveryText("Error", ex.Message), RecoveryText("Title"), MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        If Not _recoveryOptions.Enabled Then _recoveryCancel?.Cancel()
    End Sub

    ''' <summary>
    ''' Returns at once if there is no recovery store or if already initialized, so repeated calls
    ''' create only one timer. The timer ticks every 5 seconds at ApplicationIdle priority, so ticks
    ''' wait for the UI to be idle. The list of recoverable versions is queued at the same priority
    ''' so it appears after pending startup work.
    ''' </summary>
    Private Sub InitializeRecovery()
        If RMFreeCore.Common.RecoveryStore.Current Is Nothing OrElse _recoveryTimer IsNot Nothing Then Return
        _recoveryTimer = New DispatcherTimer(DispatcherPriority.ApplicationIdle) With {
            .Interval = TimeSpan.FromSeconds(5)
        }
        AddHandler _recoveryTimer.Tick, AddressOf RecoveryTick
        _recoveryTimer.Start()
        Dispatcher.BeginInvoke(New Action(Sub() ShowRecoveryVersions(True)), DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Null or untracked projects are ignored. If writing the close marker fails, the failure is
    ''' only logged and the project is still removed from _recoveryProjects.
    ''' </summary>
    Private Sub ForgetRecoveryProject(project As ProyectoGeom)
        Dim state As RecoveryProjectState = Nothing
        If project Is Nothing OrElse Not _recoveryProjects.TryGetValue(project, state) Then Return
        Try
            RMFreeCore.Common.RecoveryStore.Current?.CloseProject(state.Id)
        Catch ex As Exception
            RMFreeCore.Common.RecoveryStore.Current?.Log("Recovery project close marker failed", ex)
        End Try
        _recoveryProjects.Remove(project)
    End Sub

    ''' <summary>
    ''' Raises the stopping flag before stopping the timer and cancelling work. The
    ''' null-conditionals let this run even if InitializeRecovery never created them.
    ''' </summary>
    Private Sub StopRecovery()
        _recoveryStopping = True
        _recoveryTimer?.Stop()
        _recoveryCancel?.Cancel()
    End Sub

    ''' <summary>
    ''' Uses the exception message as a key in the ReportBLK section, so a message with a
    ''' translation comes back localized. When the lookup yields the message itself, that message is
    ''' returned.
    ''' </summary>
    Private Shared Function ReportBLKError(ex As Exception) As String
        Dim translated = RMFreeCore.Localization.LocalizationService.T("ReportBLK", ex.Message)
        Return If(translated <> ex.Message, translated, ex.Message)
    End Function

    ''' <summary>
    ''' Marks the routed event handled and lets the current selection decide the groups.
    ''' </summary>
    Private Sub StartRoofBaseModel(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        OpenRoofBaseModel(Nothing)
    End Sub

    ''' <summary>
    ''' Only one roof-base dialog exists at a time: a second request just activates it. With no
    ''' groups given, the selected Sondeo entities' group indices are used. That LINQ query is
    ''' deferred, so it reads the selection when the dialog enumerates it. The Closed handler clears
    ''' the field so the dialog can be reopened, and the theme brushes are copied in because the
    ''' modeless dialog does not inherit them.
    ''' </summary>
    Public Sub OpenRoofBaseModel(groups As IEnumerable(Of Integer))
        If _roofBaseDialog IsNot Nothing Then
            _roofBaseDialog.Activate()
            Return
        End If
        Dim view = GetActiveWinFormsView()
        Dim project = view?.Proyecto
        If project Is Nothing Then Return
        Dim requestedGroups = If(groups, From item In project.SelectedEntities
                                 Where item.Tipo = TipoEntidad.Sondeo
                                 Select item.GroupIndex)
        Dim dialog = New RoofBaseModelDialog(project, requestedGroups, Sub(index) ShowNewGroup(view, TipoEntidad.Triangulo, index), Nothing) With {.Owner = Me}
        For Each resourceName In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(resourceName) = FindResource(resourceName)
        Next
        _roofBaseDialog = dialog
        AddHandler dialog.Closed, Sub() _roofBaseDialog = Nothing
        dialog.Show()
    End Sub

    ''' <summary>
    ''' Enabled only when no history operation is running and the project can undo a section. The
    ''' extra tooltip line appears only when a project exists but cannot undo. The automation name
    ''' always gets the plain label.
    ''' </summary>
    Private Sub SyncSectionUndoToolbar()
        If btnUndoSection Is Nothing Then Return
        Dim project = GetActiveProyecto()
        btnUndoSection.IsEnabled = Not _projectHistoryOperationRunning AndAlso project IsNot Nothing AndAlso project.CanUndoSection
        Dim toolTip = LocalizationService.T("Sections", "UndoSection")
        btnUndoSection.ToolTip = If(project IsNot Nothing AndAlso Not project.CanUndoSection,
                                    toolTip & Environment.NewLine & LocalizationService.T("Sections", "UndoSectionUnavailable"),
                                    toolTip)
        AutomationProperties.SetName(btnUndoSection, toolTip)
    End Sub

    ''' <summary>
    ''' _projectHistoryOperationRunning blocks re-entry and, through ActualizarEstadoUndoRedo, other
    ''' history commands while the undo runs. Section drawing in progress in 2D and 3D is cancelled
    ''' before the undo. The view is refreshed only if UndoSection returns True. Finally restores
    ''' the cursor and flag and resyncs the section tool, which also resyncs this button.
    ''' </summary>
    Private Sub btnUndoSection_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim drawView = GetActiveWinFormsView()
        Dim proyecto = drawView?.Proyecto
        If _projectHistoryOperationRunning OrElse proyecto Is Nothing OrElse Not proyecto.CanUndoSection Then Return
        _projectHistoryOperationRunning = True
        ActualizarEstadoUndoRedo()
        Dim previousCursor = Me.Cursor
        Try
            drawView.Frm?.CancelSectionDrawing()
            drawView.View3D?.CancelSectionDrawing3D()
            Me.Cursor = Cursors.Wait
            If proyecto.UndoSection() Then
                RefreshAfterProjectChange(drawView)
                MostrarMensajeTemporal(LocalizationService.T("Sections", "SectionUndone"), 6)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, LocalizationService.T("Sections", "UndoSection"), MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            Me.Cursor = previousCursor
            _projectHistoryOperationRunning = False
            ActualizarEstadoUndoRedo()
            SyncSectionToolbar()
        End Try
    End Sub

    ''' <summary>
    ''' Setting IsChecked from code here can raise the toggle events again; the _syncingSectionTool
    ''' flag makes such nested calls return at once. Starting the tool cancels any previous owner in
    ''' both modes, turns off the draw and point tools, and records which view now owns the section
    ''' drawing. Unchecking, or having no view, cancels both owners and forces the button off.
    ''' </summary>
    Private Sub btnSection_Checked(sender As Object, e As RoutedEventArgs)
        If _syncingSectionTool Then Return
        _syncingSectionTool = True
        Try
            Dim view = GetActiveWinFormsView()
            Dim draw = view?.Frm
            ' IsChecked is a nullable Boolean, so an indeterminate state counts as off.
            If btnSection.IsChecked = True AndAlso draw IsNot Nothing Then
                _sectionToolOwner?.CancelSectionDrawing()
                _sectionToolOwner3D?.CancelSectionDrawing3D()
                btnDraw.IsChecked = False
                btnDrawPoints.IsChecked = False
                view.cancelar_dibujo_3D()
                If view.EstaEnVista3D Then
                    draw.CancelSectionDrawing()
                    _sectionToolOwner = Nothing
                    _sectionToolOwner3D = view.View3D
                    view.View3D.BeginSectionDrawing3D()
                Else
                    _sectionToolOwner3D = Nothing
                    _sectionToolOwner = draw
                    draw.BeginSectionDrawing()
                End If
            Else
                _sectionToolOwner?.CancelSectionDrawing()
                _sectionToolOwner = Nothing
                _sectionToolOwner3D?.CancelSectionDrawing3D()
                _sectionToolOwner3D = Nothing
                btnSection.IsChecked = False
            End If
        Finally
            _syncingSectionTool = False
        End Try
        ' Runs after the guard is released so the button is reconciled with the view's real
        ' drawing state.
        SyncSectionToolbar()
        UpdateLeftToolbarsVisibilityFromProject()
        UpdateEncajesToolbarFromProject()
    End Sub

    ''' <summary>
    ''' The undo button is synced before the guard check, so it updates even during a nested call.
    ''' The 2D owner is cancelled if it is not the current view's drawing, there is no view, or the
    ''' view is now 3D. The 3D owner is cancelled unless the view is in 3D with that same View3D.
    ''' Example: switching a 2D section drawing to 3D cancels the 2D owner, and the button turns off
    ''' unless 3D is already drawing.
    ''' </summary>
    Private Sub SyncSectionToolbar()
        SyncSectionUndoToolbar()
        If btnSection Is Nothing OrElse _syncingSectionTool Then Return
        _syncingSectionTool = True
        Try
            Dim view = GetActiveWinFormsView()
            Dim draw = view?.Frm
            Dim active = draw IsNot Nothing
            Dim view3D = active AndAlso view.EstaEnVista3D
            If _sectionToolOwner IsNot Nothing AndAlso
                    (_sectionToolOwner IsNot draw OrElse Not active OrElse view3D) Then
                _sectionToolOwner.CancelSectionDrawing()
                _sectionToolOwner = Nothing
            End If
            If _sectionToolOwner3D IsNot Nothing AndAlso
                    (Not view3D OrElse _sectionToolOwner3D IsNot view.View3D) Then
                _sectionToolOwner3D.CancelSectionDrawing3D()
                _sectionToolOwner3D = Nothing
            End If
            btnSection.IsEnabled = active
            ' The checked state mirrors the drawing flag of the current mode, and the matching
            ' owner is then recorded again; an unchecked button leaves no owner at all.
            btnSection.IsChecked = active AndAlso If(view3D, view.View3D.IsDrawingSection3D, draw.IsDrawingSection)
            If btnSection.IsChecked = True Then
                If view3D Then
                    _sectionToolOwner3D = view.View3D
                Else
                    _sectionToolOwner = draw
                End If
            Else
                _sectionToolOwner = Nothing
                _sectionToolOwner3D = Nothing
            End If
        Finally
            _syncingSectionTool = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same refresh sequence as the end of btnSection_Checked.
    ''' </summary>
    Private Sub OnSectionToolStateChanged()
        SyncSectionToolbar()
        UpdateLeftToolbarsVisibilityFromProject()
        UpdateEncajesToolbarFromProject()
    End Sub

    Private Function MakeShapeExportButton() As Button
        Return MakeShapeButton("exportshape", LocalizationService.T("ShapeExport", "Title"))
    End Function

    ''' <summary>
    ''' Starts from a normal icon button, then replaces its content with a bold "SHP" label in a
    ''' 24-unit bordered box. A Viewbox scales that box uniformly to the toolbar icon size. The
    ''' resource references make the border and text follow later theme brush changes.
    ''' </summary>
    Private Function MakeShapeButton(tag As String, title As String) As Button
        Dim button = MakeIconButton(tag, "opencapa", title)
        Dim text As New TextBlock() With {
            .Text = "SHP",
            .FontWeight = FontWeights.Bold,
            .FontSize = 10,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center
        }
        Dim accent As New Border() With {
            .Width = 24,
            .Height = 24,
            .CornerRadius = New CornerRadius(3),
            .BorderThickness = New Thickness(1),
            .Child = text
        }
        accent.SetResourceReference(Border.BorderBrushProperty, "AppForegroundBrush")
        text.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        button.Content = New Viewbox With {
            .Width = _toolbarIconSize,
            .Height = _toolbarIconSize,
            .Stretch = Stretch.Uniform,
            .Child = accent
        }
        Return button
    End Function

    ''' <summary>
    ''' The folder name comes from the project name: invalid file-name characters become "_", spaces
    ''' and trailing dots are trimmed, the result is capped at 80 characters, and "RecMin" is the
    ''' fallback. Example: "Mina: Norte." becomes "Mina_ Norte" and the folder "Mina_ Norte_SHP".
    ''' </summary>
    Private Sub ExportVisibleShape()
        Dim proyecto = GetActiveProyecto()
        If proyecto Is Nothing Then
            MostrarMensajeTemporal(LocalizationService.T("DxfExport", "NoProject"), 5)
            Return
        End If
        Dim title = LocalizationService.T("ShapeExport", "Title")
        Dim folderDialog As New System.Windows.Forms.FolderBrowserDialog() With {
            .Description = LocalizationService.T("ShapeExport", "Folder")
        }
        If folderDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
        Dim projectName = If(String.IsNullOrWhiteSpace(proyecto.Nombre), "RecMin", proyecto.Nombre)
        For Each invalid In System.IO.Path.GetInvalidFileNameChars()
            projectName = projectName.Replace(invalid, "_"c)
        Next
        projectName = projectName.Trim().TrimEnd("."c)
        If projectName.Length > 80 Then projectName = projectName.Substring(0, 80)
        If projectName.Length = 0 Then projectName = "RecMin"
        Dim baseOutputRoot = System.IO.Path.Combine(folderDialog.SelectedPath, projectName & "_SHP")
        Dim outputRoot = baseOutputRoot
        Dim suffix = 2
        ' Counts both folders and files as taken, trying "_2", "_3" and so on until a free name is
        ' found.
        While System.IO.Directory.Exists(outputRoot) OrElse System.IO.File.Exists(outputRoot)
            outputRoot = baseOutputRoot & "_" & suffix.ToString(CultureInfo.InvariantCulture)
            suffix += 1
        End While
        Dim report As QuavaRex.Gis.ShapeExportReport = Nothing
        ' The export runs on the thread pool with the window's cancellation token, and the closure
        ' stores the report for later. ShowDialog blocks until that work ends. Brushes are copied
        ' only when the theme defines them.
        Dim progress = New GeometryExportProgressWindow(
            Function(reportProgress, cancellationToken)
                Return Task.Run(
                    Sub()
                        report = QuavaRex.Gis.ShapeExporter.Export(proyecto, outputRoot, cancellationToken)
                    End Sub,
                    cancellationToken)
            End Function,
            "ShapeExport") With {.Owner = Me}
        For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            Dim resource As Object = TryFindResource(key)
            If resource IsNot Nothing Then progress.Resources(key) = resource
        Next
        progress.ShowDialog()
        ' The failure message works as a code: the three known codes get localized text and any
        ' other message is shown as is. When the export neither failed nor succeeded, nothing is
        ' shown.
        If progress.Failure IsNot Nothing Then
            Dim code = progress.Failure.Message
            Dim message = progress.Failure.Message
            If code = "SHP_EMPTY" Then message = LocalizationService.T("ShapeExport", "Empty")
            If code = "SHP_EXISTS" Then message = LocalizationService.T("ShapeExport", "Exists")
            If code = "SHP_DRIVER" Then message = LocalizationService.T("ShapeExport", "Driver")
            MessageBox.Show(Me, message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        ElseIf progress.Succeeded Then
            ' The report fields fill the localized template in this order: directory, shapefiles,
            ' features, invalid, raster groups, textured groups, truncated attributes.
            Dim notice = String.Format(LocalizationService.T("ShapeExport", "Report"), report.Directory, report.Shapefiles, report.Features, report.Invalid, report.RasterGroups, report.TexturedGroups, report.TruncatedAttributes)
            MessageBox.Show(Me, notice, title, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Shows nothing for an empty list; otherwise lists at most the first 12 warnings under a
    ''' header naming the file.
    ''' </summary>
    Private Sub ShowCadWarnings(fileName As String, warnings As IList(Of String))
        If warnings.Count = 0 Then Return
        MessageBox.Show(
            Me,
            LocalizationService.T("DwgImport", "Warning", System.IO.Path.GetFileName(fileName)) & Environment.NewLine & Environment.NewLine &
            String.Join(Environment.NewLine, warnings.Take(12)),
            LocalizationService.T("DwgImport", "Title"),
            MessageBoxButton.OK,
            MessageBoxImage.Warning)
    End Sub

End Class
