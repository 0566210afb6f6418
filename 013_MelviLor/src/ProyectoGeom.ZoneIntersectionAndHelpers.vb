' Merges a zone intersection result from a database into the project's hole groups and wraps
' command execution so that each change marks the project modified. ApplyDatabaseZoneIntersection
' goes through every live group tied to the same database. For each one it registers the zone in
' the group's catalog and adds one interval to the matching hole. It then notifies the project,
' raises SondeoZonesChanged and refreshes open information windows. GroupEditService narrows a set
' of group indices to those whose value really changes before building one command. Small nested
' types hold render cache fields, snap options, selection deltas and a window-handle owner.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Xml.Serialization
Imports MelviLor.Gis
Imports MelviLor.ModeloGeometria
Imports QuavaRex.Labels
Imports GarmeRen
Imports GarmeRen.Shapes2D
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions
Imports OSGeo
Imports OSGeo.OSR
Imports System.Drawing.Text
Imports QuavaRex.Display
Imports RMFreeCore.Models
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Factory
Imports QuavaRex.Labels.TextCache
Imports RecMin.Utils
Imports RecMin.Utils.Pools
Imports GarmeRen.Geometria

Partial Public Class ProyectoGeom
    Implements IDisposable

    Friend Sub ApplyDatabaseZoneIntersection(source As SondeoDataSourceContext, result As SondeoZoneIntersectionResult)
        ' After disposal the method returns at once, so no group is touched and no event is
        ' raised.
        If IsDisposed Then Return

        Dim groups = Sondeos.Groups
        For groupIndex As Integer = 0 To groups.Count - 1
            Dim group = groups(groupIndex)
            Dim groupContext = TryCast(group.DataSourceContext, SondeoDataSourceContext)
            ' Deleted groups and groups whose context is from a different database, as judged by
            ' SameSondeoDatabase, are skipped.
            If group.Deleted OrElse Not SameSondeoDatabase(source, groupContext) Then Continue For

            ' Checking by zone id keeps one catalog entry per zone, so repeating the same result
            ' does not duplicate it.
            If Not group.ZoneCatalog.Any(Function(zone) zone.Id = result.ZoneId) Then
                group.ZoneCatalog.Add(New SondeoZoneDefinition With {.Id = result.ZoneId, .Name = result.ZoneName})
            End If

            For Each sondeo In Sondeos.GetSondeosOfGroup(groupIndex)
                Dim holeId As Integer
                ' Hole ids are kept as strings, so an id that does not parse as an integer never
                ' matches. A hole that already has an interval for this zone is left alone, which
                ' makes reapplying a result a no-op.
                If Integer.TryParse(sondeo.Id, holeId) AndAlso holeId = result.HoleId AndAlso Not sondeo.Zonas.Any(Function(interval) interval.IdItem = result.ZoneId) Then
                    Dim newInterval As New SondeoIntervalo With {
                        .Desde = result.From,
                        .Hasta = result.To,
                        .IdItem = result.ZoneId,
                        .Valor = result.ZoneName,
                        .ColorArgb = SondeoZoneDisplay.ColorFor(result.ZoneName)
                    }
                    ' Builds a highlight for the single From–To interval and takes its first path;
                    ' the start and end points come from that path's two ends.
                    Dim coordinates = SondeoIntervalHighlight.Create(
                        sondeo,
                        New SondeoIntervalHighlight.Interval() {New SondeoIntervalHighlight.Interval(result.From, result.To)}
                    ).Paths.FirstOrDefault()
                    ' When there is no path or the path is empty, PuntoInicio and PuntoFin keep
                    ' their default values.
                    If coordinates IsNot Nothing AndAlso coordinates.Count > 0 Then
                        newInterval.PuntoInicio = coordinates.First()
                        newInterval.PuntoFin = coordinates.Last()
                    End If
                    sondeo.Zonas.Add(newInterval)
                    ' The list is replaced by a copy sorted on Desde then Hasta. For example,
                    ' adding 5–10 to existing 0–5 and 10–12 gives the order 0–5, 5–10, 10–12.
                    sondeo.Zonas = sondeo.Zonas.OrderBy(Function(z) z.Desde).ThenBy(Function(z) z.Hasta).ToList()
                End If
            Next
        Next

        ' Notification happens once, after all groups are processed, even if no interval was
        ' added.
        NotifyProyectoModificado()
        RaiseEvent SondeoZonesChanged()

        ' The windows are copied to an array first, so changes to the collection during a refresh
        ' don't disturb the loop.
        For Each infoWindow As SondeoInformationWindow In _projectInformationWindows.OfType(Of SondeoInformationWindow)().ToArray()
            infoWindow.RefreshZoneInformation(source, result.HoleId)
        Next
    End Sub

    ''' <summary>
    ''' Plain field holder with no logic of its own.
    ''' </summary>
    Private Class BlockRenderCacheEntry
        Public Manager As BlockManager
        Public Blocks As List(Of BlockEntity)
        Public Group As BlockGroup
        Public Start As Integer
        Public Count As Integer
        Public Total As Integer
        Public Slice As BlockDisplaySlice
        Public Visibility As BlockRenderVisibility
    End Class

    ''' <summary>
    ''' Wraps a raw window handle so it can be passed wherever an IWin32Window owner is expected.
    ''' </summary>
    Private NotInheritable Class InformationOwner
        Implements IWin32Window

        Private ReadOnly _Handle As IntPtr

        Public Sub New(handle As IntPtr)
            _Handle = handle
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return _Handle
            End Get
        End Property
    End Class

    ' Servicio interno para aplicar cambios masivos de propiedades a partir de un subálbum (índices)
    Public Class GroupEditService
        ' Cambio genérico de propiedad escalar en un conjunto de grupos identificados por sus índices (posición en el subálbum)
        Public Shared Sub ChangeProperty(Of T)(
            proj As ProyectoGeom,
            tipo As TipoEntidad,
            indices As IEnumerable(Of Integer),
            getter As Func(Of IEntityGroup, T),
            setter As Action(Of IEntityGroup, T),
            newValue As T,
            description As String)
            If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))
            If indices Is Nothing Then Throw New ArgumentNullException(NameOf(indices))

            Dim groups = proj.GetGroups(tipo)
            Dim changedIndices As New List(Of Integer)
            ' Distinct drops repeated indices, and out-of-range, null or deleted groups are
            ' skipped without error.
            For Each idx In indices.Distinct()
                If idx < 0 OrElse idx >= groups.Count Then Continue For
                Dim g = groups(idx)
                If g Is Nothing Then Continue For
                If g.Deleted Then Continue For
                Dim oldVal = getter(g)
                ' Groups that already hold newValue under T's default comparer are left out. For
                ' example, indices {0,1,1,7} over three groups, where group 1 already has the
                ' value, leave only {0}.
                If Not EqualityComparer(Of T).Default.Equals(oldVal, newValue) Then
                    changedIndices.Add(idx)
                End If
            Next

            ' When nothing would change, no command is built or executed.
            If changedIndices.Count = 0 Then Return
            Dim cmd As New GroupPropertyChangeCommand(Of T)(proj, groups, changedIndices, getter, setter, newValue, description)
            proj.EjecutarComando(cmd)
        End Sub
    End Class

    Public Class SnapSettings
        Public Property SnapLines As Boolean = False
        Public Property SnapSurfaces As Boolean = False
        Public Property SnapTriangles As Boolean = False
        Public Property SnapPoints As Boolean = False
        Public Property SnapBarras As Boolean = True
        Public Property SnapGeo As Boolean = True
        ''' <summary>
        ''' Tolerance is measured in screen pixels.
        ''' </summary>
        Public Property SnapDistancePx As Double = 10 ' pixeles tolerancia por defecto
    End Class

    Public Class SelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Added As IReadOnlyList(Of EntityRef)
        Public ReadOnly Property Removed As IReadOnlyList(Of EntityRef)

        ''' <summary>
        ''' The lists are stored as given, without copying.
        ''' </summary>
        Public Sub New(added As IReadOnlyList(Of EntityRef), removed As IReadOnlyList(Of EntityRef))
            _Added = added
            _Removed = removed
        End Sub
    End Class

#Region "Commands"

    ''' <summary>
    ''' A null command is ignored. The project is only marked modified after ExecuteAsync completes,
    ''' so an exception skips the notification.
    ''' </summary>
    Public Async Function EjecutarComandoAsync(command As IEditCommand, Optional cancellationToken As CancellationToken = Nothing) As Task
        If command Is Nothing Then Return
        Await CommandManager.ExecuteAsync(command, cancellationToken)
        NotifyProyectoModificado()
    End Function

    Public Async Function UndoAsync(Optional cancellationToken As CancellationToken = Nothing) As Task(Of Boolean)
        Dim undone = Await CommandManager.UndoAsync(cancellationToken)
        ' Notifies only when the manager reports that an undo actually happened; RedoAsync follows
        ' the same rule.
        If undone Then NotifyProyectoModificado()
        Return undone
    End Function

    Public Async Function RedoAsync(Optional cancellationToken As CancellationToken = Nothing) As Task(Of Boolean)
        Dim redone = Await CommandManager.RedoAsync(cancellationToken)
        If redone Then NotifyProyectoModificado()
        Return redone
    End Function

#End Region

End Class
