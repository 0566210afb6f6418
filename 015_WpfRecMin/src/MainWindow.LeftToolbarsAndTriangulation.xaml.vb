' Runs the main window's importer progress bar, decides which left-side toolbars are shown and how
' many columns they use, accepts dropped files, runs the triangulation commands, and creates new
' empty projects with their view and tab. Toolbar panels are registered once in the _leftToolbars
' dictionary by AddLeftToolbar. UpdateLeftToolbarsVisibilityFromProject sets their visibility
' flags, and UpdateLeftToolbarsLayout then picks a shared column count from those flags. Each
' triangulation command follows the same order: snapshot the project, triangulate, append the
' result as a new triangle group, snapshot again, and register an undoable command built from the
' two snapshots. The refresh helpers then update the tree and views, and they touch toolbars and
' undo/redo state only when the changed view is the active one.
Imports HelixToolkit.Wpf
Imports OreControl
Imports OSGeo.GDAL
Imports OSGeo.OGR
Imports QuavaRex.Dxf
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Configuration
Imports RMFreeCore.Geometry.Operations
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports RMFreeCore.Modeling
Imports RMFreeForms.Models.Alg
Imports RMFreeForms.Models.Geo
Imports GarmeRen
Imports DalleTo
Imports SharpDX
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window


    ' ============================================================
    '  ESTADO DE LA BARRA DE PROGRESO (importador)
    ' ============================================================
    Public Sub BeginImporterProgress(Optional initialMessage As String = "")
        ' Stops the status-clear timer, if one exists, while the importer controls the status bar.
        _statusClearTimer?.Stop()

        ' The flag stays set until EndImporterProgress clears it.
        _showImporterProgress = True

        pbStatus.Minimum = 0
        ' The range is 0 to 100, so callers report progress as a percentage.
        pbStatus.Maximum = 100
        pbStatus.Value = 0
        pbStatus.Visibility = Windows.Visibility.Visible

        lblStatus.Text = initialMessage
    End Sub

    Public Sub EndImporterProgress()
        ' Undoes BeginImporterProgress: clears the flag, zeroes and hides the bar, and shows the
        ' translated ready text.
        _showImporterProgress = False

        pbStatus.Value = 0
        pbStatus.Visibility = Windows.Visibility.Collapsed

        lblStatus.Text = TranslateMainWindow("Status.Ready")
    End Sub

    ' ============================================================
    '  MANEJO BOTONES
    ' ============================================================

    Private Sub UpdateLeftToolbarsVisibilityFromProject()
        ' With no active project, only the Abrir and Principal toolbars end up visible, because
        ' every other case requires a project or project content.
        Dim proyecto = GetActiveProyecto()

        ' Every enum value is visited, so a new LeftToolbarKind with no case falls to Case Else
        ' and stays hidden.
        For Each kind In [Enum].GetValues(GetType(LeftToolbarKind))
            Dim visible As Boolean

            Select Case CType(kind, LeftToolbarKind)
                Case LeftToolbarKind.Abrir
                    visible = True

                Case LeftToolbarKind.Principal
                    visible = True

                Case LeftToolbarKind.Edicion
                    visible = (proyecto IsNot Nothing)

                Case LeftToolbarKind.SeleccionElementos
                    visible = (proyecto IsNot Nothing)

                Case LeftToolbarKind.Encajes
                    ' The snap toolbar needs two things: at least one drawing, section or
                    ' element-editing mode must be active, and HayGeometriaParaEncajar must report
                    ' geometry. The `= True` comparisons turn a Nothing from the ?. chains into
                    ' False, so a missing view or form counts as "not drawing".
                    visible = (btnDraw.IsChecked = True OrElse btnDrawPoints.IsChecked = True OrElse
                           GetActiveWinFormsView()?.Frm?.IsDrawingLinearGeometry = True OrElse
                           GetActiveFrmDraw()?.IsDrawingSection = True OrElse
                           GetActiveWinFormsView()?.View3D?.IsDrawingSection3D = True OrElse
                           (proyecto IsNot Nothing AndAlso proyecto.ElementEditor.IsActive)) AndAlso
                   HayGeometriaParaEncajar(proyecto)

                Case LeftToolbarKind.Lineas
                    ' Lines and surfaces count by segments, so a collection that exists but holds
                    ' zero segments still hides the toolbar.
                    visible = proyecto IsNot Nothing AndAlso proyecto.Lineas IsNot Nothing AndAlso proyecto.Lineas.SegmentCount > 0

                Case LeftToolbarKind.Superficies
                    visible = proyecto IsNot Nothing AndAlso proyecto.Superficies IsNot Nothing AndAlso proyecto.Superficies.SegmentCount > 0

                Case LeftToolbarKind.Puntos
                    ' Points and triangles need a non-deleted group with Count > 0; notes, blocks
                    ' and drill holes only need any non-deleted group, even an empty one.
                    visible = proyecto IsNot Nothing AndAlso proyecto.Puntos IsNot Nothing AndAlso
                      proyecto.Puntos.Groups.Any(Function(g) Not g.Deleted AndAlso g.Count > 0)

                Case LeftToolbarKind.Notas
                    visible = proyecto IsNot Nothing AndAlso proyecto.Notas.Groups.Any(Function(g) Not g.Deleted)

                Case LeftToolbarKind.Triangulos
                    visible = proyecto IsNot Nothing AndAlso proyecto.Triangulos IsNot Nothing AndAlso
                      proyecto.Triangulos.Groups.Any(Function(g) Not g.Deleted AndAlso g.Count > 0)

                Case LeftToolbarKind.Bloques
                    visible = proyecto IsNot Nothing AndAlso proyecto.Bloques IsNot Nothing AndAlso
                      proyecto.Bloques.Groups.Any(Function(g) Not g.Deleted)

                Case LeftToolbarKind.Sondeos
                    visible = proyecto IsNot Nothing AndAlso proyecto.Sondeos IsNot Nothing AndAlso
                      proyecto.Sondeos.Groups.Any(Function(group) Not group.Deleted)

                Case LeftToolbarKind.Pentaedros
                    ' This toolbar is driven by the Capas collection, not by a collection named
                    ' after the toolbar.
                    visible = proyecto IsNot Nothing AndAlso
                      proyecto.Capas.Groups.Any(Function(group) Not group.Deleted)

                Case Else
                    visible = False
            End Select

            SetLeftToolbarVisible(CType(kind, LeftToolbarKind), visible)
        Next

        ' Layout runs after all flags are set, because UpdateLeftToolbarsLayout reads IsVisible to
        ' choose the column count.
        SyncElementEditingToolbar()
        UpdateLeftToolbarsLayout()
    End Sub

    Private Sub AddLeftToolbar(kind As LeftToolbarKind, panel As Border, Optional defaultVisible As Boolean = False)
        ' The panel must be a Border whose Child is a UniformGrid, because layout later changes
        ' Grid.Columns; any other child throws.
        Dim grid = TryCast(panel.Child, UniformGrid)
        If grid Is Nothing Then Throw New InvalidOperationException("El panel debe contener un UniformGrid como Child.")

        ' Aplicar fondo y borde con recursos dinámicos
        panelizq.SetResourceReference(Border.BackgroundProperty, "ToolbarBackgroundBrush")
        ' Dynamic resource references let the panel brushes follow a theme change without
        ' re-registering the toolbar.
        panel.SetResourceReference(Border.BackgroundProperty, "ToolbarPanelBackgroundBrush")
        panel.SetResourceReference(Border.BorderBrushProperty, "ToolbarBorderBrush")

        ' ButtonCount is captured once here, so buttons added to the grid later are not counted by
        ' ComputeBestColumns.
        Dim info As New LeftToolbarInfo With {
            .Kind = kind,
            .Panel = panel,
            .Grid = grid,
            .ButtonCount = grid.Children.Count,
            .IsVisible = defaultVisible
        }
        _leftToolbars(kind) = info

        ' Starts hidden unless defaultVisible is set; the real value arrives from
        ' UpdateLeftToolbarsVisibilityFromProject.
        panel.Visibility = If(defaultVisible, Visibility.Visible, Visibility.Collapsed)

        spLeftToolbars.Children.Add(panel)
    End Sub

    Private Sub UpdateLeftToolbarsLayout()
        ' Both the IsVisible flag and the panel's actual Visibility must agree for a toolbar to
        ' count toward the height.
        Dim visibles = _leftToolbars.Values.Where(Function(t) t.IsVisible AndAlso t.Panel.Visibility = Visibility.Visible).ToList()
        If visibles.Count = 0 Then Exit Sub

        Dim availableH = panelizq.ActualHeight
        ' An ActualHeight of 10 or less means the panel has not been measured yet; leaving the
        ' columns alone avoids jumping to MaxCols on startup.
        If availableH <= 10 Then Exit Sub

        Dim best = ComputeBestColumns(visibles, availableH)

        For Each info In visibles
            If info.Grid.Columns <> best Then
                info.Grid.Columns = best
                ' Rows = 0 lets the UniformGrid derive its row count from its children and the new
                ' column count.
                info.Grid.Rows = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Returns the vertical part of a Thickness (top plus bottom), which is the only part that
    ''' affects stacked height.
    ''' </summary>
    Private Shared Function V(t As Thickness) As Double
        Return t.Top + t.Bottom
    End Function

    ''' <summary>
    ''' Tries column counts from MinCols upward and returns the first one whose total stacked
    ''' toolbar height fits availableH, so it finds the fewest columns that fit; if none fits it
    ''' returns MaxCols. All visible toolbars share the same count.
    ''' </summary>
    Private Function ComputeBestColumns(visibles As List(Of LeftToolbarInfo), availableH As Double) As Integer
        If visibles Is Nothing OrElse visibles.Count = 0 Then Return MinCols

        For cols = MinCols To MaxCols
            Dim totalH As Double = 0
            For Each info In visibles
                ' Math.Max(1, …) keeps an empty toolbar at one row. The `/` is floating-point
                ' division, so 7 buttons in 3 columns gives 2.33, which rounds up to 3 rows.
                Dim rows As Integer = CInt(Math.Ceiling(Math.Max(1, info.ButtonCount) / cols))

                Dim hExtra As Double = 0
                hExtra += V(info.Panel.Margin)
                hExtra += V(info.Panel.BorderThickness)
                hExtra += V(info.Panel.Padding)
                hExtra += V(info.Grid.Margin)
                ' Chrome height per toolbar is the sum of the panel and grid thicknesses plus 4
                ' px.
                hExtra += 4 ' margen visual interno arbitrario

                Dim iconSize As Double = _toolbarIconSize
                Dim btnExtra As Double = 2 + 2 + 2 ' Padding 1px + Border 1px (x2)
                Dim rowH As Double = iconSize + btnExtra
                Dim rowGap As Double = 2
                ' Each row takes iconSize + 6 + 2 px. With a 24 px icon that is 32 px per row, so
                ' 10 buttons cost 160 px at 2 columns and 128 px at 3 columns, before chrome.
                Dim hButtons As Double = rows * (rowH + rowGap)

                totalH += (hExtra + hButtons)
            Next
            If totalH <= availableH Then Return cols
        Next
        Return MaxCols
    End Function

    ' --- 1. DRAG ENTER: Solo permitir si hay archivos ---
    Private Sub Window_DragEnter(sender As Object, e As System.Windows.DragEventArgs)
        ' Only file drops are accepted, and they are shown as a copy; anything else shows the
        ' no-drop cursor.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub

    ' --- 2. DRAG OVER: aceptar la copia ---
    Private Sub Window_DragOver(sender As Object, e As System.Windows.DragEventArgs)
        e.Effects = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
        ' Marking the event handled keeps other handlers from overriding the effect chosen here.
        e.Handled = True
    End Sub


#Region "TRIANGULACION"

    ''' <summary>
    ''' Recalculates the project's 3D bounds for any view; toolbar and undo/redo state follow the
    ''' active project, so they are refreshed only when this view is the active one.
    ''' </summary>
    Public Sub RefreshAfterProjectChange(view As DrawViewWinForms)
        If view Is Nothing Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        proyecto.RecalcularLimites3D()

        If Object.ReferenceEquals(GetActiveWinFormsView(), view) Then
            UpdateTriangulosToolbarFromProject()
            UpdateEncajesToolbarFromProject()
            UpdateLeftToolbarsVisibilityFromProject()
            ActualizarEstadoUndoRedo()
        End If
    End Sub


    ''' <summary>
    ''' Helper que refresca el proyecto después de una triangulación exitosa:
    ''' - Recalcula límites
    ''' - Incorpora la entidad TRI recién añadida a la lista de entidades (inserta el nodo en el TreeView)
    ''' - Refresca la vista 2D
    ''' </summary>
    Private Sub PostTriangulationRefresh(view As DrawViewWinForms, groupIndex As Integer)
        ' A negative group index means nothing was added, so the refresh is skipped.
        If view Is Nothing OrElse groupIndex < 0 Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        proyecto.RecalcularLimites3D()
        ' Inserts only the tree node for the given triangle group instead of rebuilding the whole
        ' tree.
        view.IncorporarEntidadNueva(TipoEntidad.Triangulo, groupIndex)

        view.Refresh2DAfterGeometryChange()

        If Object.ReferenceEquals(GetActiveWinFormsView(), view) Then
            UpdateTriangulosToolbarFromProject()
            UpdateEncajesToolbarFromProject()
            UpdateLeftToolbarsVisibilityFromProject()
            ActualizarEstadoUndoRedo()
        End If
    End Sub

    ''' <summary>
    ''' Unlike PostTriangulationRefresh, this rebuilds the whole entity tree from the project and
    ''' marks the 3D view for refresh before redrawing 2D.
    ''' </summary>
    Public Sub PostImportRefresh(view As DrawViewWinForms)
        If view Is Nothing Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        proyecto.RecalcularLimites3D()
        view.RebuildTreeFromProyecto(Nothing, -1)

        Dim frm = view.Frm
        view.MarkView3DForRefresh()
        view.Refresh2DAfterGeometryChange()

        If Object.ReferenceEquals(GetActiveWinFormsView(), view) Then
            UpdateTriangulosToolbarFromProject()
            UpdateEncajesToolbarFromProject()
            UpdateLeftToolbarsVisibilityFromProject()
            ActualizarEstadoUndoRedo()
        End If
    End Sub

    ''' <summary>
    ''' Triangulates the boundary segments of a surface group into a new "&lt;name&gt;_TRI" triangle
    ''' group, undoable as one command.
    ''' </summary>
    Public Sub TriangularSuperficie(view As DrawViewWinForms, groupIndex As Integer)
        If view Is Nothing Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        ' The snapshot is taken before any change so the command can compare before and after; the
        ' early returns below leave the project untouched.
        Dim sourceSnapshot = ImportEditService.TakeSnapshot(proyecto)
        Dim segments = ProyectoTriangulationSource.GetSegmentsFromSurfaceGroup(proyecto, groupIndex)

        ' Fewer than three segments returns without triangulating or registering anything.
        If segments.Count < 3 Then
            Return
        End If

        Dim options = New TriangulationOptions() With {
            .Mode = TriangulationMode.SurfaceConstrained,
            .GroupName = proyecto.Superficies.Groups(groupIndex).Name & "_TRI"
        }

        Dim triangulator = New PointCloudTriangulator()
        Dim result = triangulator.TriangulateSurface(segments, options)

        If result Is Nothing OrElse result.Triangles Is Nothing OrElse result.Triangles.Count = 0 Then
            Return
        End If

        ProyectoTriangulationWriter.AddTriangulationResult(proyecto, proyecto.Superficies.Groups(groupIndex).Name, result)

        ' Assumes AddTriangulationResult appended the new group as the last triangle group.
        Dim newGroupIndex = proyecto.Triangulos.Groups.Count - 1
        Dim triSnapshot = ImportEditService.TakeSnapshot(proyecto)

        ' 1) Primero registramos el comando.
        Dim cmd = ImportEditService.BuildAddedGroupsCommand(proyecto, sourceSnapshot, triSnapshot, TranslateMainWindow("Command.TriangulateSurface"))
        ' BuildAddedGroupsCommand may return Nothing; the tree is still refreshed, but nothing is
        ' added to the undo history.
        If cmd IsNot Nothing Then
            proyecto.RegistrarComandoEjecutado(cmd)
        End If

        ' 2) Después incorporamos la entidad nueva al TreeView (sincronización con la lista de entidades).
        PostTriangulationRefresh(view, newGroupIndex)
    End Sub


    ''' <summary>
    ''' Asks for a cell size (default "10"). A cancelled prompt, an unparsable value, NaN, infinity
    ''' or a value of zero or less ends the call.
    ''' </summary>
    Public Sub TriangularSuperficieRegularConstrained(view As DrawViewWinForms, groupIndex As Integer)
        If view Is Nothing OrElse view.Proyecto Is Nothing Then
            Return
        End If

        Dim cellInput As String = InputBox(TranslateMainWindow("Triangulation.CellSizePrompt"), TranslateMainWindow("Triangulation.RegularConstrainedTitle"), "10")
        Dim cellSize As Double

        ' Parsing uses the invariant culture with NumberStyles.Float, so "2.5" is accepted while
        ' "2,5" fails and returns.
        If Not Double.TryParse(cellInput, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, cellSize) OrElse Double.IsNaN(cellSize) OrElse Double.IsInfinity(cellSize) OrElse cellSize <= 0.0 Then
            Return
        End If

        ' Passes a maximum segment length of 0 and the parsed cell size.
        ShowConstrainedTriangulationStatus(view, groupIndex, 0.0, cellSize)
    End Sub

    ''' <summary>
    ''' Same entry point as the regular variant, but with the roles swapped: the segment length is
    ''' passed through and the cell size is 0.
    ''' </summary>
    Public Sub TriangularSuperficieConstrained(view As DrawViewWinForms, groupIndex As Integer, Optional maxSegmentLength As Double = 0.0)

        ShowConstrainedTriangulationStatus(view, groupIndex, maxSegmentLength, 0.0)

    End Sub

    ''' <summary>
    ''' Builds a regular mesh over a surface group: first a constrained triangulation of its
    ''' densified boundary, then RegularMeshGenerator.Generate with the chosen cell size. The mesh
    ''' is stored as a new triangle group and registered for undo.
    ''' </summary>
    Public Sub TriangularSuperficieRegular(view As DrawViewWinForms, groupIndex As Integer)
        If view Is Nothing Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        Dim cellInput As String = InputBox(TranslateMainWindow("Triangulation.CellSizePrompt"), TranslateMainWindow("Triangulation.RegularTitle"), "10")
        Dim cellSize As Double
        ' The same cell-size validation as TriangularSuperficieRegularConstrained, so a cancelled
        ' prompt or a non-positive value does nothing.
        If Not Double.TryParse(cellInput, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, cellSize) OrElse Double.IsNaN(cellSize) OrElse Double.IsInfinity(cellSize) OrElse cellSize <= 0.0 Then
            Return
        End If

        ' Snapshot del estado ANTES de triangular (para el Undo a nivel de proyecto).
        Dim sourceSnapshot = ImportEditService.TakeSnapshot(proyecto)

        Dim segments = ProyectoTriangulationSource.GetSegmentsFromSurfaceGroup(proyecto, groupIndex)
        ' The densify step gets 0.7 × the cell size, so a cell size of 10 passes 7.
        segments = ProyectoTriangulationSource.DensifySegments(segments, cellSize * 0.7)
        ' The three-segment minimum is checked after densifying.
        If segments.Count < 3 Then
            Return
        End If

        Dim options = New TriangulationOptions() With {
            .Mode = TriangulationMode.SurfaceConstrained,
            .GroupName = proyecto.Superficies.Groups(groupIndex).Name & "_REG"
        }

        Dim triangulator = New PointCloudTriangulator()
        Dim triangulationResult = triangulator.TriangulateSurface(segments, options)

        If triangulationResult Is Nothing OrElse triangulationResult.Triangles.Count = 0 Then
            Return
        End If

        Dim meshGenerator = New RegularMeshGenerator()
        ' The regular mesh is built from the constrained triangulation and the cell size; an empty
        ' mesh ends the call before the project is changed.
        Dim regularResult = RegularMeshGenerator.Generate(triangulationResult, cellSize)

        If regularResult Is Nothing OrElse regularResult.Triangles.Count = 0 Then
            Return
        End If

        ' The new group is recorded against the source surface group's name, like the plain
        ' triangulation.
        ProyectoTriangulationWriter.AddTriangulationResult(proyecto, proyecto.Superficies.Groups(groupIndex).Name, regularResult)
        Dim newGroupIndex = proyecto.Triangulos.Groups.Count - 1

        Dim triSnapshot = ImportEditService.TakeSnapshot(proyecto)

        ' 1) Primero registramos el comando.
        Dim cmd = ImportEditService.BuildAddedGroupsCommand(proyecto, sourceSnapshot, triSnapshot, TranslateMainWindow("Command.TriangulateRegularSurface"))
        If cmd IsNot Nothing Then
            proyecto.RegistrarComandoEjecutado(cmd)
        End If

        ' 2) Después incorporamos la entidad nueva al TreeView (sincronización con la lista de entidades).
        PostTriangulationRefresh(view, newGroupIndex)
    End Sub

    ''' <summary>
    ''' Triangulates a point group as a point cloud (Triangulate rather than TriangulateSurface)
    ''' into a "&lt;name&gt;_TRI" triangle group, with the same snapshot, command and refresh
    ''' sequence.
    ''' </summary>
    Public Sub TriangularGrupoDePuntos(view As DrawViewWinForms, groupIndex As Integer)
        If view Is Nothing Then
            Return
        End If

        Dim proyecto = view.Proyecto
        If proyecto Is Nothing Then
            Return
        End If

        Dim points = ProyectoTriangulationSource.GetPointsFromPointGroup(proyecto, groupIndex)
        ' Fewer than three points returns before any snapshot or change.
        If points.Count < 3 Then
            Return
        End If

        Dim options = New TriangulationOptions() With {
            .Mode = TriangulationMode.PointCloud,
            .GroupName = proyecto.Puntos.Groups(groupIndex).Name & "_TRI"
        }

        ' Snapshot del estado ANTES de triangular puntos (para el Undo del proyecto).
        Dim sourceSnapshot = ImportEditService.TakeSnapshot(proyecto)

        Dim triangulator = New PointCloudTriangulator()
        Dim result = triangulator.Triangulate(points, options)

        If result Is Nothing OrElse result.Triangles Is Nothing OrElse result.Triangles.Count = 0 Then
            Return
        End If

        ProyectoTriangulationWriter.AddTriangulationResult(proyecto, proyecto.Puntos.Groups(groupIndex).Name, result)

        Dim triSnapshot = ImportEditService.TakeSnapshot(proyecto)
        Dim cmd = ImportEditService.BuildAddedGroupsCommand(proyecto, sourceSnapshot, triSnapshot, TranslateMainWindow("Command.TriangulatePoints"))
        If cmd IsNot Nothing Then
            proyecto.RegistrarComandoEjecutado(cmd)
        End If

        ' Incorpora la nueva entidad TRI al TreeView (sincronización con la lista de entidades).
        PostTriangulationRefresh(view, proyecto.Triangulos.Groups.Count - 1)
    End Sub



#End Region


#Region "PROYECTO GEOM"

    ' ---------------------------
    ' Crear un nuevo proyecto y su vista asociada y un nuevo Tab
    ' ---------------------------
    Private Function CrearProyectoNuevoVacio(nombre As String) As DrawViewWinForms
        ' Builds a project, its view and its tab, wires all events and returns the view. The order
        ' matters: SetProyecto comes before view.Frm is used, and the untitled document is
        ' initialized before its state event is subscribed.
        Dim proyecto = New ProyectoGeom() With {.Nombre = nombre}
        ' The handler is attached to every project, but it updates the undo/redo buttons only when
        ' this project is the active one, so background tabs cannot change them.
        AddHandler proyecto.CommandManager.HistoryChanged,
        Sub()
            If Object.ReferenceEquals(GetActiveProyecto(), proyecto) Then
                ActualizarEstadoUndoRedo()
            End If
        End Sub


        Dim view = New DrawViewWinForms()
        ' Coordinate updates may arrive off the UI thread; they run at once when already on the
        ' dispatcher's thread, and are queued with BeginInvoke otherwise.
        view.UpdateCoords = Sub(x, y, z, tv, snapped)
                                Dim update As Action = CreateCursorCoordinatesUpdate(x, y, z, tv, snapped)
                                If Dispatcher.CheckAccess() Then
                                    update.Invoke()
                                    Return
                                End If
                                Dispatcher.BeginInvoke(update)
                            End Sub

        Dim tab As New TabItem With {.Content = view, .AllowDrop = True}
        ' If the header is not a FrameworkElement, headerCtrl is Nothing and the tab gets no
        ' drag-and-drop handlers.
        Dim headerCtrl = TryCast(CrearHeaderConCerrar(nombre, tab), FrameworkElement)

        ' Enable drag from tab header
        If headerCtrl IsNot Nothing Then
            headerCtrl.AllowDrop = True
            ' The Tag links the header back to its tab for the drop handlers; enter and over share
            ' the same handler.
            headerCtrl.Tag = tab
            AddHandler headerCtrl.PreviewDragEnter, AddressOf ProyectoTab_DragOver
            AddHandler headerCtrl.PreviewDragOver, AddressOf ProyectoTab_DragOver
            AddHandler headerCtrl.PreviewDrop, AddressOf ProyectoTab_Drop
        End If

        tab.Header = headerCtrl

        tab.Header = headerCtrl
        tabProyectos.Items.Add(tab)
        tabProyectos.SelectedItem = tab

        ' The entity list starts hidden for a new project.
        proyecto.MostrarListaEntidades = False

        view.SetProyecto(proyecto)
        ' Registers the new view's form in _configuredPaneForms right after the project is set.
        _configuredPaneForms.Add(view.Frm, New Object())

        AddHandler view.ActiveViewportChanged, AddressOf ActiveViewportChanged

        If view.Frm IsNot Nothing Then
            ' Each tab gets its own key handler, built for that tab.
            AddHandler view.Frm.KeyDown, CreateDocumentKeyDownHandler(tab)
        End If

        ' Toolbar del árbol de entidades: aplicar la preferencia actual del usuario
        view.SetShowActiveInTree(_showActiveInTree)
        view.SetRasterTextureSourceAction(_interfaceSettings.RasterTextureAction)
        view.AplicarConfiguracionToolbarArbol(_toolbarIconSize, _darkMode)

        view.MostrarVista2D()

        view.SetViewBackgroundColors(_view2DBackgroundArgb, _view3DBackgroundArgb)
        view.Frm.AplicarTemaVisual(_darkMode)

        ' RefreshAfterProjectChange checks again whether this view is active, so edits in
        ' background tabs only recalculate bounds.
        AddHandler view.ProyectoModificado, Sub() RefreshAfterProjectChange(view)
        AddHandler view.Frm.MeasurementStateChanged, AddressOf SyncMeasurementToolbar
        AddHandler view.View3D.MeasurementStateChanged, AddressOf SyncMeasurementToolbar
        AddHandler view.Frm.SectionToolStateChanged, AddressOf OnSectionToolStateChanged
        AddHandler view.Frm.SectionMessage, Sub(message) SetStatus(message)
        AddHandler view.View3D.SectionToolStateChanged, AddressOf OnSectionToolStateChanged
        AddHandler view.View3D.SectionMessage, Sub(message) SetStatus(message)
        ' CreateDrawingRefresh(view) runs once here; the handler is the Invoke of that single
        ' delegate, bound to this view.
        AddHandler view.OrdenDibujoModificado, AddressOf CreateDrawingRefresh(view).Invoke

        ActualizarUI_TipoVistaSeleccionado()
        ActualizarEstadoBotonesVista()

        ' Inicializar el documento vacío del proyecto.
        proyecto.InitializeUntitledDocument()
        ' Subscribing after InitializeUntitledDocument means events from that call are not seen,
        ' so UpdateDocumentTab sets the initial header explicitly.
        AddHandler proyecto.DocumentStateChanged, AddressOf CreateDocumentTabUpdate(proyecto).Invoke
        UpdateDocumentTab(proyecto)

        ' Editing setup runs last, once the project, view, tab and handlers are all in place.
        InicializarEdicion(view)

        Return view
    End Function


#End Region


End Class
