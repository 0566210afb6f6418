' Holds project-level state that sits beside the geometry: a per-group cache of block render
' visibility, caller-owned cleanup diagnostic overlays, a document revision counter compared
' against a saved revision, and the side information windows opened for the project. Each change
' is announced through its own event so views can redraw or refresh. Windows opened here are
' registered through TrackInformationWindow, which lets CloseProjectInformation close every one of
' them together. Document state follows a counter scheme: content changes bump the revision, and
' saving or opening records which revision counts as clean.
Option Strict On
Option Explicit On
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Drawing
Imports RMFreeCore
Imports RMFreeCore.Models
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO
Imports GarmeRen
Imports System.ComponentModel
Imports System.Threading
Imports System.Collections.Generic
Imports System.Numerics
Imports System.Xml.Serialization

Partial Public Class ProyectoGeom
    Implements IDisposable

    Public ReadOnly Property DrawingGrid As DrawingCoordinateGrid
        Get
            Return _DrawingGrid
        End Get
    End Property

    ''' <summary>
    ''' Keyed by group index; each entry keeps the references and counts its visibility was built
    ''' from, so GetBlockRenderVisibility can tell whether it is still valid.
    ''' </summary>
    Private ReadOnly _blockRenderCache As New Dictionary(Of Integer, BlockRenderCacheEntry)

    Public Function GetBlockRenderVisibility(ByVal groupIndex As Integer) As BlockRenderVisibility
        SyncLock SyncGeom
            If Bloques Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= Bloques.Groups.Count Then Return Nothing
            ' A new GeometryRevision discards every entry at once; _blockRenderRevision records
            ' which revision the current entries belong to.
            If _blockRenderRevision <> GeometryRevision Then
                _blockRenderCache.Clear()
                _blockRenderRevision = GeometryRevision
            End If

            Dim group = Bloques.Groups(groupIndex)
            ' Groups that fail these checks return Nothing without touching the cache; for example
            ' DrawSizePercent 70.0 is rejected while 70.1 passes, and any Opacity below 1.0 is
            ' rejected.
            If group.Deleted OrElse Not group.Visible OrElse Not group.Active OrElse group.Count <= 0 OrElse
               Not IsFinite(group.DrawSizePercent) OrElse group.DrawSizePercent <= 70.0 OrElse
               Not IsFinite(group.Opacity) OrElse group.Opacity < 1.0 Then
                Return Nothing
            End If

            Dim cached As BlockRenderCacheEntry = Nothing
            ' A hit needs the same manager, block list and group objects plus the same start,
            ' count, total and slice. Adding one block changes Total and forces a rebuild even
            ' when the geometry revision is unchanged.
            If _blockRenderCache.TryGetValue(groupIndex, cached) AndAlso
                ReferenceEquals(cached.Manager, Bloques) AndAlso ReferenceEquals(cached.Blocks, Bloques.Blocks) AndAlso
                ReferenceEquals(cached.Group, group) AndAlso
                cached.Start = group.StartIndex AndAlso cached.Count = group.Count AndAlso
                cached.Total = Bloques.Blocks.Count AndAlso Equals(cached.Slice, group.DisplaySlice) Then
                Return cached.Visibility
            End If

            ' The result is cached even when TryBuild yields Nothing, so a failed build is not
            ' retried until one of the recorded inputs changes.
            Dim visibility = BlockRenderVisibility.TryBuild(Bloques, groupIndex)
            _blockRenderCache(groupIndex) = New BlockRenderCacheEntry With {
                .Manager = Bloques,
                .Blocks = Bloques.Blocks,
                .Group = group,
                .Start = group.StartIndex,
                .Count = group.Count,
                .Total = Bloques.Blocks.Count,
                .Slice = group.DisplaySlice,
                .Visibility = visibility
            }
            Return visibility
        End SyncLock
    End Function

    Public Event BlockSliceChanged As BlockSliceChangedEventHandler

    Friend Sub NotifyBlockSliceChanged()
        If IsDisposed Then Return
        RaiseEvent BlockSliceChanged()
    End Sub

    Private _blockSections As BlockSectionsWindow
    Public Sub ShowBlockSections(ByVal ownerHandle As IntPtr, ByVal anchor As GarmeRen.BlockEntity,
                                 ByVal dark As Boolean)
        If IsDisposed OrElse anchor.GroupIndex < 0 OrElse anchor.GroupIndex >= Bloques.Groups.Count Then Return
        ' Only one sections window exists at a time; the previous one is closed before the new one
        ' is created and tracked.
        _blockSections?.Close()
        Dim window = New BlockSectionsWindow(Me, anchor, dark)
        _blockSections = window
        TrackInformationWindow(window)
        ' A zero handle means the window is shown without an owner.
        If ownerHandle = IntPtr.Zero Then
            window.Show()
        Else
            window.Show(New InformationOwner(ownerHandle))
        End If
    End Sub

    Public ReadOnly Property CleanupDiagnosticEdges As IReadOnlyList(Of GarmeRen.LineSegment) = Array.Empty(Of GarmeRen.LineSegment)()
    Public ReadOnly Property CleanupDiagnosticPoints As IReadOnlyList(Of GarmeRen.Point3D) = Array.Empty(Of GarmeRen.Point3D)()
    Private _cleanupOwner As Object
    Public Event CleanupDiagnosticsChanged As CleanupDiagnosticsChangedEventHandler
    Public Sub ShowCleanupDiagnostics(ByVal owner As Object, ByVal edges As GarmeRen.LineSegment(),
                                      ByVal points As GarmeRen.Point3D())
        If IsDisposed Then Return
        ' The owner is remembered so that only the same caller can later clear these diagnostics.
        _cleanupOwner = owner
        _CleanupDiagnosticEdges = edges
        _CleanupDiagnosticPoints = points
        RaiseEvent CleanupDiagnosticsChanged()
    End Sub
    Public Sub ClearCleanupDiagnostics(ByVal owner As Object)
        ' A clear from any other owner is ignored, so an older caller cannot wipe diagnostics that
        ' a newer caller has since published.
        If ReferenceEquals(owner, _cleanupOwner) Then
            _cleanupOwner = Nothing
            _CleanupDiagnosticEdges = Array.Empty(Of GarmeRen.LineSegment)()
            _CleanupDiagnosticPoints = Array.Empty(Of GarmeRen.Point3D)()
            RaiseEvent CleanupDiagnosticsChanged()
        End If
    End Sub

#Region "Información de documento"

    Private _documentPath As String
    Private _documentRevision As Long
    Private _savedDocumentRevision As Long

    Public Event DocumentStateChanged As DocumentStateChangedEventHandler

    Public ReadOnly Property DocumentPath As String
        Get
            Return _documentPath
        End Get
    End Property

    Public ReadOnly Property DocumentRevision As Long
        Get
            ' Interlocked.Read gives an atomic 64-bit read even on 32-bit processes.
            Return Threading.Interlocked.Read(_documentRevision)
        End Get
    End Property

    Public ReadOnly Property HasUnsavedChanges As Boolean
        Get
            ' Dirty whenever the current revision differs from the saved one: saved at 5 with
            ' revision 5 gives False, and one edit moves the revision to 6 and gives True.
            Return Not DocumentRevision = Threading.Interlocked.Read(_savedDocumentRevision)
        End Get
    End Property

    Private Sub DocumentContentChanged()
        Threading.Interlocked.Increment(_documentRevision)
        RaiseEvent DocumentStateChanged()
    End Sub

    Public Sub MarkDocumentSaved(ByVal path As String, ByVal revision As Long)
        If IsDisposed Then Return
        ' The path is made absolute before the extension check; anything but .rmrx throws and
        ' leaves path and saved revision unchanged.
        Dim full = System.IO.Path.GetFullPath(path)
        If Not String.Equals(System.IO.Path.GetExtension(full), ".rmrx", StringComparison.OrdinalIgnoreCase) Then _
            Throw New ArgumentException("InvalidDocumentFormat")
        _documentPath = full
        ' The caller supplies the revision it actually wrote, so edits made while the save was
        ' running keep the document dirty.
        Threading.Interlocked.Exchange(_savedDocumentRevision, revision)
        RaiseEvent DocumentStateChanged()
    End Sub

    Public Sub MarkDocumentOpened(ByVal path As String)
        ' Opening treats whatever revision exists now as the clean baseline.
        MarkDocumentSaved(path, DocumentRevision)
    End Sub

    Public Sub InitializeUntitledDocument()
        _documentPath = Nothing
        ' An untitled document starts with no path and no unsaved changes.
        Threading.Interlocked.Exchange(_savedDocumentRevision, DocumentRevision)
        RaiseEvent DocumentStateChanged()
    End Sub

#End Region

    Private _dynamicInformation As DynamicInformationWindow
    Private _dynamicInformationPoint As Point3D?
    Public Event DynamicInformationPointChanged As DynamicInformationPointChangedEventHandler

    Public ReadOnly Property DynamicInformationPoint As Point3D?
        Get
            Return _dynamicInformationPoint
        End Get
    End Property

    Friend Sub SetDynamicInformationPoint(ByVal point As Point3D?)
        ' The event is raised only when the point really changes, including to or from Nothing.
        If Nullable.Equals(_dynamicInformationPoint, point) Then Return
        _dynamicInformationPoint = point
        RaiseEvent DynamicInformationPointChanged()
    End Sub

    Public Sub ShowDynamicInformation(ByVal ownerHandle As IntPtr, Optional ByVal blocks As Boolean = False)
        If _disposed Then Return
        ' An existing live window is reused; a new one is created only when there is none or it
        ' has been disposed.
        If _dynamicInformation Is Nothing OrElse _dynamicInformation.IsDisposed Then
            _dynamicInformation = New DynamicInformationWindow(Me, Nothing)
            If ownerHandle = IntPtr.Zero Then
                _dynamicInformation.Show()
            Else
                _dynamicInformation.Show(New InformationOwner(ownerHandle))
            End If
        End If
        If blocks Then _dynamicInformation.SelectBlocks()
        _dynamicInformation.Activate()
    End Sub

    Public Sub UpdateDynamicInformation(ByVal mouse As PointF, ByVal project As Func(Of Point3D, PointF))
        ' Updates are skipped while the window is hidden.
        If _dynamicInformation IsNot Nothing AndAlso Not _dynamicInformation.IsDisposed AndAlso _dynamicInformation.Visible Then _
            _dynamicInformation.UpdateInformation(mouse, project)
    End Sub

    Public Sub ClearDynamicInformation()
        If _dynamicInformation Is Nothing OrElse _dynamicInformation.IsDisposed Then Return
        _dynamicInformation.SuspendInformation()
    End Sub

    Public Sub CloseDynamicInformation()
        _dynamicInformation?.Close()
        _dynamicInformation = Nothing
        SetDynamicInformationPoint(Nothing)
    End Sub

    Private ReadOnly _projectInformationWindows As New HashSet(Of Form)
    Friend Sub TrackInformationWindow(ByVal window As Form)
        _projectInformationWindows.Add(window)
        ' Removing the form when it closes keeps the set from holding closed windows.
        AddHandler window.FormClosed, Sub() _projectInformationWindows.Remove(window)
    End Sub
    Public Sub CloseProjectInformation()
        CloseDynamicInformation()
        ' The set is copied first because closing a window raises FormClosed, which removes it
        ' from the set during the loop.
        For Each informationWindow In _projectInformationWindows.ToArray()
            ' Planning windows are closed through CloseForProject instead of a plain Close.
            If TypeOf informationWindow Is SondeoGridPlanningWindow Then
                DirectCast(informationWindow, SondeoGridPlanningWindow).CloseForProject()
            Else
                informationWindow.Close()
            End If
        Next
        _projectInformationWindows.Clear()
        ' The sondeo interval mark is cleared for whichever owner currently holds it.
        ClearSondeoIntervalMark(_sondeoIntervalMarkOwner)
    End Sub

    Private _entitySelection As EntitySelectionController

    <XmlIgnore>
    Public ReadOnly Property EntitySelection As EntitySelectionController
        Get
            ' Created lazily on first access; XmlIgnore keeps the controller out of XML
            ' serialization.
            If _entitySelection Is Nothing Then
                _entitySelection = New EntitySelectionController(Me)
            End If
            Return _entitySelection
        End Get
    End Property
    Public Event LiveMachinesChanged As LiveMachinesChangedEventHandler
    <XmlIgnore>
    Public ReadOnly Property LiveMachines As IReadOnlyList(Of LiveMachineMarker)
        Get
            Return _liveMachines
        End Get
    End Property
    Public Sub SetLiveMachines(ByVal markers As IEnumerable(Of LiveMachineMarker))
        If IsDisposed Then Return
        ' The markers are copied into an array, so later changes to the caller's sequence do not
        ' show up in LiveMachines.
        _liveMachines = markers.ToArray()
        RaiseEvent LiveMachinesChanged()
    End Sub
    Public ReadOnly Property CanUndoSection As Boolean
        Get
            Return Not IsDisposed AndAlso CommandManager.CanUndoSection
        End Get
    End Property
    Public Function UndoSection() As Boolean
        If Not CanUndoSection Then Return False
        ' The project is flagged as modified only when the undo actually succeeded.
        Dim result = CommandManager.UndoSection()
        If result Then NotifyProyectoModificado()
        Return result
    End Function

End Class
