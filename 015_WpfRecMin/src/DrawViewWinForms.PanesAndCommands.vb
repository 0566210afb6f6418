' Adds nested helper types and small plumbing methods to a drawing view control. Undoable edit
' commands wrap geometry changes: face inversion runs the same step for Execute and Undo,
' texture-layer changes switch between captured old and new snapshots, and block colour changes
' run only asynchronously, throwing from the synchronous entry points. Each pit and calculation
' panel pairs an Attach that subscribes once, guarded by a flag, with a Detach that unsubscribes
' and stops a timer, so both can be called repeatedly. Refresh helpers pass work to the embedded
' form or the owning MainWindow when either is present.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MelviLor
Imports RMFreeCore
Imports RMFreeCore.Data
Imports RMFreeCore.Models
Imports GarmeRen
Imports WpfRecMin.Geometry
Imports WpfRecMin.ShortCommands

Partial Public Class DrawViewWinForms
    Inherits UserControl




    ''' <summary>
    ''' One pane of the split view, holding a WinForms host with an FrmDraw for 2D and a
    ''' Viewport3DView for 3D; ZoomAllPanes uses the host's visibility to decide which of the two is
    ''' live.
    ''' </summary>
    Private Class ViewPane
        Public Frame As Border
        Public Body As Grid
        Public Header As DockPanel
        Public Selector As ComboBox
        Public Host As System.Windows.Forms.Integration.WindowsFormsHost
        Public Form As FrmDraw
        ' WPF 3D viewer shown when this pane's selector is set to 3D.
        Public ThreeD As Viewport3DView
        Public State As ViewState
        Public ThreeDReady As Boolean
    End Class
    Private Class ZoneChoice
        Public Mode As SondeoZoneSelection
        Public Names As List(Of String)
    End Class
    ''' <summary>
    ''' Execute and Undo both call ApplyInvert, so undoing relies on inverting the same groups a
    ''' second time.
    ''' </summary>
    Private NotInheritable Class InvertTriangleFacesCommand
        Implements MelviLor.ModeloGeometria.IEditCommand

        Private ReadOnly _proyecto As MelviLor.ProyectoGeom
        Private ReadOnly _groupIndices As List(Of Integer)
        Private ReadOnly _description As String

        Public Sub New(proyecto As MelviLor.ProyectoGeom,
                       groupIndices As IEnumerable(Of Integer),
                       description As String)
            _proyecto = proyecto
            ' Duplicate indices are removed so each group is passed once; for example {3, 3, 5}
            ' becomes {3, 5}.
            _groupIndices = groupIndices.Distinct().ToList()
            _description = description
        End Sub

        Public ReadOnly Property Description As String _
            Implements MelviLor.ModeloGeometria.IEditCommand.Description
            Get
                Return _description
            End Get
        End Property

        Public Sub Execute() Implements MelviLor.ModeloGeometria.IEditCommand.Execute
            ApplyInvert()
        End Sub

        Public Sub Undo() Implements MelviLor.ModeloGeometria.IEditCommand.Undo
            ApplyInvert()
        End Sub

        Private Sub ApplyInvert()
            If _proyecto Is Nothing Then Return

            _proyecto.Triangulos.InvertGroupFaces(_groupIndices)
            ' Render colours are recomputed with the same fixed arguments after every inversion,
            ' whether executing or undoing.
            _proyecto.Triangulos.UpdateRenderColorsFromSun(220.0R, 50.0R, 0.6R, True)
        End Sub
    End Class
    ''' <summary>
    ''' Stores texture-layer snapshots keyed by group index; Execute applies the new snapshot and
    ''' Undo the old one, over the same distinct index list.
    ''' </summary>
    Private NotInheritable Class TriangleTextureLayersChangeCommand
        Implements MelviLor.ModeloGeometria.IEditCommand

        Private ReadOnly _groups As IList(Of GarmeRen.IEntityGroup)
        Private ReadOnly _indices As List(Of Integer)
        Private ReadOnly _oldValues As Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))
        Private ReadOnly _newValues As Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer))
        Private ReadOnly _description As String

        Public Sub New(groups As IList(Of GarmeRen.IEntityGroup),
                       indices As IEnumerable(Of Integer),
                       oldValues As Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer)),
                       newValues As Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer)),
                       description As String)
            _groups = groups
            _indices = indices.Distinct().ToList()
            _oldValues = oldValues
            _newValues = newValues
            _description = description
        End Sub

        Public ReadOnly Property Description As String _
            Implements MelviLor.ModeloGeometria.IEditCommand.Description
            Get
                Return _description
            End Get
        End Property

        Public Sub Execute() Implements MelviLor.ModeloGeometria.IEditCommand.Execute
            ApplyValues(_newValues)
        End Sub

        Public Sub Undo() Implements MelviLor.ModeloGeometria.IEditCommand.Undo
            ApplyValues(_oldValues)
        End Sub

        Private Sub ApplyValues(values As Dictionary(Of Integer, List(Of GarmeRen.TriangleTextureLayer)))
            For Each idx As Integer In _indices
                ' Indices outside the current group list are skipped rather than throwing.
                If idx < 0 OrElse idx >= _groups.Count Then Continue For

                ' Only TriangleGroup entries take texture layers; any other group kind at that
                ' index is left untouched.
                Dim group = TryCast(_groups(idx), GarmeRen.TriangleGroup)
                If group Is Nothing Then Continue For

                Dim captured As List(Of GarmeRen.TriangleTextureLayer) = Nothing
                ' An index missing from the snapshot dictionary means the group ends up with an
                ' empty layer list.
                If values.TryGetValue(idx, captured) Then
                    group.TextureLayers = CloneTextureLayers(captured)
                Else
                    group.TextureLayers = New List(Of GarmeRen.TriangleTextureLayer)()
                End If

                ' The first layer feeds the single-texture fields; for example layers [A at
                ' opacity 0.5, B] set the raster path to A, opacity to 0.5 and UsesTexture to
                ' True, while an empty list clears the path, sets opacity to 1.0 and UsesTexture
                ' to False.
                If group.TextureLayers.Count > 0 Then
                    group.TextureRasterPath = group.TextureLayers(0).RasterPath
                    group.TextureOpacity = group.TextureLayers(0).Opacity
                    group.UsesTexture = True
                Else
                    group.TextureRasterPath = Nothing
                    group.TextureOpacity = 1.0R
                    group.UsesTexture = False
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Callers must use ExecuteAsync and UndoAsync; both pass the new or old selection to the
    ''' supplied function, and the synchronous members always throw.
    ''' </summary>
    Private NotInheritable Class BlockColourFieldChangeCommand
        Implements MelviLor.ModeloGeometria.IAsyncEditCommand

        Private ReadOnly _oldSelection As BlockColourSelection
        Private ReadOnly _newSelection As BlockColourSelection
        Private ReadOnly _applySelectionAsync As Func(Of BlockColourSelection, CancellationToken, Task)
        Private ReadOnly _description As String

        Public Sub New(oldSelection As BlockColourSelection,
                       newSelection As BlockColourSelection,
                       applySelectionAsync As Func(Of BlockColourSelection, CancellationToken, Task),
                       description As String)
            ' The delegate is required because both directions go through it; the two selections
            ' are stored as given, with no null check.
            If applySelectionAsync Is Nothing Then
                Throw New ArgumentNullException(NameOf(applySelectionAsync))
            End If

            _oldSelection = oldSelection
            _newSelection = newSelection
            _applySelectionAsync = applySelectionAsync
            _description = description
        End Sub

        Public ReadOnly Property Description As String _
            Implements MelviLor.ModeloGeometria.IEditCommand.Description
            Get
                Return _description
            End Get
        End Property

        Public Sub Execute() Implements MelviLor.ModeloGeometria.IEditCommand.Execute
            Throw New InvalidOperationException("Este comando debe ejecutarse de forma asíncrona.")
        End Sub

        Public Sub Undo() Implements MelviLor.ModeloGeometria.IEditCommand.Undo
            Throw New InvalidOperationException("Este comando debe deshacerse de forma asíncrona.")
        End Sub

        Public Async Function ExecuteAsync(cancellationToken As CancellationToken) As Task _
            Implements MelviLor.ModeloGeometria.IAsyncEditCommand.ExecuteAsync
            Await _applySelectionAsync(_newSelection, cancellationToken)
        End Function

        Public Async Function UndoAsync(cancellationToken As CancellationToken) As Task _
            Implements MelviLor.ModeloGeometria.IAsyncEditCommand.UndoAsync
            Await _applySelectionAsync(_oldSelection, cancellationToken)
        End Function
    End Class
#Region "Block color field support"
    ' helper for the shared block value cache
    Private Structure BlockLogicalKey
        Implements IEquatable(Of BlockLogicalKey)

        Public ReadOnly X As Integer
        Public ReadOnly Y As Integer
        Public ReadOnly Z As Integer

        Public Sub New(xValue As Integer, yValue As Integer, zValue As Integer)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub

        ''' <summary>
        ''' Value equality over all three coordinates lets the structure serve as a dictionary key;
        ''' the Object override returns False for anything that is not a BlockLogicalKey.
        ''' </summary>
        Public Overloads Function Equals(other As BlockLogicalKey) As Boolean _
            Implements IEquatable(Of BlockLogicalKey).Equals
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is BlockLogicalKey AndAlso
                   Equals(DirectCast(obj, BlockLogicalKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Combines the same three fields Equals compares, so equal keys always hash alike.
            Return HashCode.Combine(X, Y, Z)
        End Function
    End Structure

    Private NotInheritable Class BlockColourCache
        Public Property NumericValues As Double()
        Public Property TextValues As String()
        Public Property HasValues As Boolean()
        Public Property HasStatistics As Boolean
        Public Property MinimumValue As Double
        Public Property MaximumValue As Double
    End Class

#End Region


    ''' <summary>
    ''' Refreshes the menu at once, then, for exactly one selected sondeo node with a matching
    ''' data-source context, awaits an availability check and refreshes again; as an Async Sub it is
    ''' not awaited by its caller.
    ''' </summary>
    Private Async Sub ConfigureSondeoCatalogMenu()
        UpdateSondeoCatalogMenu()
        Dim nodes As NodeVM() = SelectedNodes.ToArray()
        If _proyecto Is Nothing OrElse nodes.Length <> 1 OrElse nodes(0).Tipo <> TipoEntidad.Sondeo Then Return

        ' The project and the selected nodes are captured before the await so the check afterwards
        ' can tell whether either changed while the availability check ran.
        Dim proyecto As MelviLor.ProyectoGeom = _proyecto
        ' Guards the index before it is used to read the Groups list below.
        If nodes(0).GroupIndex < 0 OrElse nodes(0).GroupIndex >= proyecto.Sondeos.Groups.Count Then Return

        Dim context = TryCast(_proyecto.Sondeos.Groups(nodes(0).GroupIndex).DataSourceContext, SondeoDataSourceContext)
        If context Is Nothing Then Return

        Await Factory.SondeoSourceAvailability.CheckAsync(context, False)

        ' The result is applied only if the same project is still loaded and not disposed and the
        ' selection is unchanged; a click on another node during the check discards it.
        If _proyecto Is proyecto AndAlso Not proyecto.IsDisposed AndAlso SelectedNodes.SequenceEqual(nodes) Then
            UpdateSondeoCatalogMenu()
            SetMenuItemVisible(ctxSaveSondeoSelection, CanEditSondeoCatalog())
        End If
    End Sub


    ''' <summary>
    ''' The flag keeps the handler from being added twice when Attach runs repeatedly; the panel is
    ''' refreshed on every call.
    ''' </summary>
    Private Sub AttachCalculationPanel()
        If Not _calculationSubscribed Then
            AddHandler BackgroundCalculation.Changed, AddressOf Me.UpdateCalculationPanel
            _calculationSubscribed = True
        End If
        UpdateCalculationPanel()
    End Sub

    ''' <summary>
    ''' Clears the flag and stops the timer even when no handler was attached.
    ''' </summary>
    Private Sub DetachCalculationPanel()
        If _calculationSubscribed Then
            RemoveHandler BackgroundCalculation.Changed, AddressOf Me.UpdateCalculationPanel
        End If
        _calculationSubscribed = False
        _calculationTimer.Stop()
    End Sub


    ''' <summary>
    ''' With no active pane set, every non-null pane counts as inactive.
    ''' </summary>
    Private Function IsInactivePane(p As ViewPane) As Boolean
        Return p IsNot _activePane
    End Function


    ''' <summary>
    ''' Does nothing when no handler is attached to UpdateCoords.
    ''' </summary>
    Private Sub ForwardCoordinates(x As Double, y As Double, z As Double, tv As TipoVista, snapped As Boolean)
        Me.UpdateCoords?.Invoke(x, y, z, tv, snapped)
    End Sub

    Private Sub ForwardPaneCoordinates(x As Double, y As Double, z As Double, tv As TipoVista, snapped As Boolean)
        Me.UpdateCoords?.Invoke(x, y, z, tv, snapped)
    End Sub


    ''' <summary>
    ''' A visible WinForms host means the 2D form is showing; in every other case the pane's 3D
    ''' viewer is zoomed to extents instead.
    ''' </summary>
    Private Sub ZoomAllPanes()
        For Each p As ViewPane In _viewPanes
            If p.Host.Visibility = System.Windows.Visibility.Visible Then
                p.Form.VerTodo()
            Else
                p.ThreeD.VerTodo3D()
            End If
        Next
    End Sub


    ' Subscribes the pit panel to the data changes of PitJob.
    Private Sub AttachPitPanel()
        If Not _pitSubscribed Then
            AddHandler PitJob.Changed, AddressOf Me.UpdatePitPanel
            _pitSubscribed = True
        End If
        UpdatePitPanel()
    End Sub

    ''' <summary>
    ''' Mirrors DetachCalculationPanel: the flag is cleared and the timer stopped whether or not a
    ''' handler was attached.
    ''' </summary>
    Private Sub DetachPitPanel()
        If _pitSubscribed Then
            RemoveHandler PitJob.Changed, AddressOf Me.UpdatePitPanel
        End If
        _pitSubscribed = False
        _pitTimer.Stop()
    End Sub

    ''' <summary>
    ''' Polls the pit panel on each timer tick, in addition to the PitJob.Changed event.
    ''' </summary>
    Private Sub OnPitTimerTick()
        UpdatePitPanel()
    End Sub


    Private Sub ClearPitDialog()
        _pitDialog = Nothing
    End Sub


    ''' <summary>
    ''' Runs in a fixed order: the tree is rebuilt around the triangle entity at index, the 3D view
    ''' is marked for refresh, the 2D drawing is redrawn, then the main window is notified.
    ''' </summary>
    Private Sub RefreshAfterEllipsoidChange(index As Integer)
        RebuildTreeFromProyecto(TipoEntidad.Triangulo, index)
        MarkView3DForRefresh()
        _frm?.RefrescarDibujo()
        ' If the control is not hosted in a MainWindow, TryCast yields Nothing and the call is
        ' skipped.
        TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
    End Sub


    Private Sub RequestPostImportRefresh()
        TryCast(Window.GetWindow(Me), MainWindow)?.PostImportRefresh(Me)
    End Sub

    Private Sub RequestProjectRefresh()
        TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
    End Sub


    ''' <summary>
    ''' Only triangle nodes qualify, and EllipsoidOperations decides availability for the given
    ''' group index.
    ''' </summary>
    Private Function CanUseEllipsoidOperations(n As NodeVM) As Boolean
        Return n.Tipo = GarmeRen.TipoEntidad.Triangulo _
           AndAlso EllipsoidOperations.Available(_proyecto, n.GroupIndex)
    End Function

    ''' <summary>
    ''' The null check comes first, so Deleted and Visible are never read from a missing group.
    ''' </summary>
    Private Function IsVisibleEllipsoidNode(node As NodeVM) As Boolean
        Return node.Tipo = TipoEntidad.Triangulo AndAlso
           _proyecto.GetGroup(node.Tipo, node.GroupIndex) IsNot Nothing AndAlso
           Not _proyecto.GetGroup(node.Tipo, node.GroupIndex).Deleted AndAlso
           _proyecto.GetGroup(node.Tipo, node.GroupIndex).Visible
    End Function


    Private Sub ApplyLanguageChange()
        ApplyLocalization()

        ' Dispatcher.BeginInvoke avoids forcing synchronous layout during the
        ' language switch.
        Dispatcher.BeginInvoke(Sub()
                                   ' Zooms to extents before redrawing, so the redraw uses the new
                                   ' view after the localized layout has settled.
                                   _frm?.VerTodo()
                                   _frm?.RefrescarDibujo()
                               End Sub,
                               System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    Private Sub RefreshDrawing()
        _frm?.RefrescarDibujo()
    End Sub


    Private Sub FocusCurrentPolyline3D()
        ' Returns early when the 3D view is hidden, so focusing never targets an invisible
        ' viewport.
        If Not View3D.Visibility = System.Windows.Visibility.Visible Then Exit Sub
        View3D.EnfocarPolilineaEnCurso3D()
    End Sub


    Private Sub OnRefreshProjectInterface()
        RefreshProjectInterface()
    End Sub

End Class
