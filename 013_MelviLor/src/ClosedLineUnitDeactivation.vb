' Builds an undoable command that switches the Active flag of points, blocks, boreholes or unit
' triangles by testing one representative point of each against a closed prism volume.
' BuildCommand accepts either a line index or a ready volume. It filters the entities of one kind
' into lists and returns Nothing when none would change. UnitDeactivationCommand keeps those
' captured indices and references. Execute writes the requested state and Undo writes its
' opposite, both under the project's SyncGeom lock.
Imports MelviLor.ModeloGeometria.Clipping
Imports GarmeRen

''' <summary>
''' Propone suprimir puntos, bloques, sondeos y unidades geologicas cuyo
''' centroide esta dentro o fuera de un contorno cerrado de una linea. Un
''' punto en una arista o vertice no cae simultaneamente dentro y fuera.
''' </summary>
Public NotInheritable Class ClosedLineUnitDeactivation

    Public Shared Function T(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("UnitDeactivation", key)
    End Function

    ''' <summary>
    ''' Turns the line into a prism volume with CreateVolume; the other overload checks that volume
    ''' and throws "InvalidContour" when it is Nothing or invalid.
    ''' </summary>
    Public Shared Function BuildCommand(project As ProyectoGeom, lineIndex As Integer, kind As TipoEntidad, deactivateInside As Boolean,
            Optional activate As Boolean = False) As UnitDeactivationCommand
        Return BuildCommand(project, ClosedLineClipOperations.CreateVolume(project, lineIndex), kind, deactivateInside, activate)
    End Function

    Public Shared Function BuildCommand(project As ProyectoGeom, volume As PrismClipVolume, kind As TipoEntidad,
            deactivateInside As Boolean, Optional activate As Boolean = False) As UnitDeactivationCommand
        If project Is Nothing OrElse project.IsDisposed Then Throw New ArgumentException(NameOf(project))
        If volume Is Nothing OrElse Not volume.IsValid Then Throw New ArgumentException("InvalidContour")
        ' Only these four kinds are accepted; any other kind throws with the parameter name as the
        ' message.
        If kind <> TipoEntidad.Bloque AndAlso kind <> TipoEntidad.Sondeo AndAlso kind <> TipoEntidad.Capa AndAlso kind <> TipoEntidad.Punto Then Throw New ArgumentException(NameOf(kind))

        Dim points As New List(Of Integer)()
        Dim blocks As New List(Of Integer)()
        Dim holes As New List(Of Sondeo)()
        Dim units As New List(Of CapaEntity)()

        ' Points with a non-finite coordinate never match. The boundary test is compared with
        ' deactivateInside, so one lambda picks inside or outside entities. A point on an edge is
        ' counted as inside, so it is picked only when deactivateInside is True.
        Dim inside As Func(Of Point3D, Boolean) = Function(p)
                                                      Return IsFinite(p.X) AndAlso IsFinite(p.Y) AndAlso IsFinite(p.Z) AndAlso
                                                          ContainsIncludingBoundary(volume, p) = deactivateInside
                                                  End Function
        If kind = TipoEntidad.Punto Then
            For i = 0 To project.Puntos.Points.Count - 1
                Dim p = project.Puntos.Points(i)
                ' The group index must be in range and the group eligible. Active <> activate
                ' keeps only entities whose state would change: when activating, only inactive
                ' points are taken.
                If p.GroupIndex >= 0 AndAlso p.GroupIndex < project.Puntos.Groups.Count AndAlso
                        Eligible(project.Puntos.Groups(p.GroupIndex)) AndAlso
                        p.Active <> activate AndAlso
                        inside(p.Position) Then points.Add(i)
            Next
        ElseIf kind = TipoEntidad.Bloque Then
            Dim groups = project.Bloques.Groups
            For i = 0 To project.Bloques.Blocks.Count - 1
                Dim b = project.Bloques.Blocks(i)
                If b.GroupIndex >= 0 AndAlso b.GroupIndex < groups.Count AndAlso
                        Eligible(groups(b.GroupIndex)) AndAlso
                        b.Active <> activate AndAlso
                        inside(b.Center) Then blocks.Add(i)
            Next
        ElseIf kind = TipoEntidad.Sondeo Then
            Dim groups = project.Sondeos.Groups
            For Each sondeo In project.Sondeos.Sondeos
                If sondeo IsNot Nothing AndAlso sondeo.Active <> activate AndAlso
                        sondeo.GroupIndex >= 0 AndAlso sondeo.GroupIndex < groups.Count AndAlso
                        Eligible(groups(sondeo.GroupIndex)) Then
                    ' A borehole is tested at its first 3D point, or at X0, Y0, Z0 when it has no
                    ' 3D points.
                    Dim p = If(sondeo.Puntos3D IsNot Nothing AndAlso sondeo.Puntos3D.Count > 0, sondeo.Puntos3D.First(), New Point3D(sondeo.X0, sondeo.Y0, sondeo.Z0))
                    If inside(p) Then holes.Add(sondeo)
                End If
            Next
        Else
            For Each capa In project.Capas.Groups
                If Eligible(capa) Then
                    For Each unit In capa.Units
                        ' Units with any vertex index outside the layer's vertex list are skipped,
                        ' not treated as errors.
                        If unit.Active <> activate AndAlso unit.V0 >= 0 AndAlso unit.V1 >= 0 AndAlso unit.V2 >= 0 AndAlso unit.V0 < capa.Vertices.Count AndAlso unit.V1 < capa.Vertices.Count AndAlso unit.V2 < capa.Vertices.Count Then
                            Dim a = capa.Vertices(unit.V0).Center, b = capa.Vertices(unit.V1).Center, c = capa.Vertices(unit.V2).Center
                            ' This is a + ((b - a) + (c - a)) / 3, which equals (a + b + c) / 3.
                            ' For example, a=(0,0,0), b=(3,0,0) and c=(0,3,0) give (1,1,0).
                            Dim centroid As New Point3D(a.X + (b.X - a.X + (c.X - a.X)) / 3, a.Y + (b.Y - a.Y + (c.Y - a.Y)) / 3, a.Z + (b.Z - a.Z + (c.Z - a.Z)) / 3)
                            If inside(centroid) Then units.Add(unit)
                        End If
                    Next
                End If
            Next
        End If

        ' Callers must handle Nothing, which means no entity would change.
        If blocks.Count + holes.Count + units.Count + points.Count = 0 Then Return Nothing
        ' The description key joins the flags. For example, activate True with deactivateInside
        ' False gives "ActivateOutside", then ": " and the localized kind name.
        Return New UnitDeactivationCommand(project, blocks, holes, units,
            ClosedLineUnitDeactivation.T(If(activate, "Activate", "") & If(deactivateInside, "Inside", "Outside")) & ": " & ClosedLineUnitDeactivation.T(kind.ToString()), points, activate)
    End Function

    Private Shared Function Eligible(group As IEntityGroup) As Boolean
        Return group IsNot Nothing AndAlso Not group.Deleted AndAlso group.Visible AndAlso group.Active
    End Function

    Private Shared Function ContainsIncludingBoundary(volume As PrismClipVolume, p As Point3D) As Boolean
        ' Projects the point onto the volume's plane: u and v are dot products of its offset from
        ' Origin with AxisU and AxisV. The Z offset along the prism is not checked here.
        Dim d = New Point3D(p.X - volume.Origin.X, p.Y - volume.Origin.Y, p.Z - volume.Origin.Z)
        Dim u = d.X * volume.AxisU.X + d.Y * volume.AxisU.Y + d.Z * volume.AxisU.Z
        Dim v = d.X * volume.AxisV.X + d.Y * volume.AxisV.Y + d.Z * volume.AxisV.Z
        Dim poly = volume.Polygon2D
        For i = 0 To poly.Count - 1
            Dim a = poly(i), b = poly((i + 1) Mod poly.Count)
            Dim dx = b.X - a.X, dy = b.Y - a.Y, l2 = dx * dx + dy * dy
            ' t is the point's projection onto edge a→b, clamped to the segment. A zero-length
            ' edge uses t = 0, which is the distance to vertex a.
            Dim t = If(l2 > 0, Clamp(((u - a.X) * dx + (v - a.Y) * dy) / l2, 0.0, 1.0), 0.0)
            Dim ex = u - (a.X + t * dx), ey = v - (a.Y + t * dy)
            ' A squared distance of at most 1e-12 (a distance of 1e-6) counts as on the boundary.
            ' Otherwise the result comes from volume.Contains.
            If ex * ex + ey * ey <= 0.000000000001 Then Return True
        Next
        Return volume.Contains(p)
    End Function
End Class

Public NotInheritable Class UnitDeactivationCommand
    Implements ModeloGeometria.IEditCommand
    Private ReadOnly _project As ProyectoGeom, _points As List(Of Integer), _activate As Boolean
    Private ReadOnly _blocks As List(Of Integer), _holes As List(Of Sondeo), _units As List(Of CapaEntity)
    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
    Public ReadOnly Property ChangedCount As Integer
        Get
            Return _blocks.Count + _holes.Count + _units.Count + _points.Count
        End Get
    End Property

    Friend Sub New(project As ProyectoGeom, blocks As List(Of Integer), holes As List(Of Sondeo), units As List(Of CapaEntity),
            description As String, Optional points As List(Of Integer) = Nothing, Optional activate As Boolean = False)
        ' Missing points become an empty list so Apply and ChangedCount can iterate without a null
        ' check.
        _points = If(points, New List(Of Integer)()) : _activate = activate
        _project = project : _blocks = blocks : _holes = holes : _units = units : Me._Description = description
    End Sub

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        Apply(_activate)
    End Sub

    ''' <summary>
    ''' Writing the opposite state restores the prior one, because only entities whose Active
    ''' differed from _activate were captured.
    ''' </summary>
    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        Apply(Not _activate)
    End Sub
    ''' <summary>
    ''' Points and blocks are read, changed and written back by the indices captured at build time,
    ''' so those lists must keep their order until Undo. Boreholes and units are changed through the
    ''' captured references.
    ''' </summary>
    Private Sub Apply(active As Boolean)
        SyncLock _project.SyncGeom
            For Each index In _points
                Dim point = _project.Puntos.Points(index)
                point.Active = active
                _project.Puntos.Points(index) = point
            Next
            For Each index In _blocks
                Dim block = _project.Bloques.Blocks(index)
                block.Active = active
                _project.Bloques.Blocks(index) = block
            Next
            For Each sondeo In _holes : sondeo.Active = active : Next
            For Each unit In _units : unit.Active = active : Next
        End SyncLock
    End Sub
End Class
