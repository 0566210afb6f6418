' Fills in the missing depth coordinate when a point picked in a 2D view becomes a 3D point, and
' projects 3D points to screen pixels for a given view. Both methods read the shared ProyectoGeom.
' ResolvePoint takes depth first from the last existing vertex, then from the project's center.
' WorldToPlane uses the project's Vista origin, zoom and offset.
Imports GarmeRen

Public Class PlaneSolver
    ' -----------------------------------------------------------------------
    '  Resolución del punto pseudo 3D
    ' -----------------------------------------------------------------------

    Private ReadOnly _proj As ProyectoGeom

#Region "Constructor"

    Public Sub New(proj As ProyectoGeom)
        _proj = proj
    End Sub

#End Region

#Region "Resolver punto 3D diferido"

    Public Function SolveCoordinate(
                    view As TipoVista,
                    fixed As Point3D,
                    prevSnap As Point3D?,
                    nextSnap As Point3D?,
                    t As Double) As Point3D
    End Function

#End Region

#Region "Resolve3D — finalizar punto (4 pasos)"

    Public Function ResolvePoint(pWorld As Point3D, vista As TipoVista,
                            existing As List(Of Point3D)) As Point3D

        '--- 0) vértice previo ya materializado → está en el plano local ---
        If existing.Count > 0 Then
            ' The last existing vertex supplies the depth, so every new vertex stays in its plane;
            ' e.g. XY view, pWorld (5,7,0), last (1,2,9) gives (5,7,9). A view other than XY, XZ
            ' or YZ falls through to the center step.
            Dim last = existing.Last()
            Select Case vista
                Case TipoVista.XY : Return New Point3D(pWorld.X, pWorld.Y, last.Z)
                Case TipoVista.XZ : Return New Point3D(pWorld.X, last.Y, pWorld.Z)
                Case TipoVista.YZ : Return New Point3D(last.X, pWorld.Y, pWorld.Z)
            End Select
        End If

        '--- 1) centro/limit fijo ---
        _proj.RecalcularLimites3D()
        Dim centroYRadio = _proj.GetCentroYRadio()
        Dim centro As New Point3D(centroYRadio.Item1.X, centroYRadio.Item1.Y, centroYRadio.Item1.Z)

        '--- 2)---
        Select Case vista
            Case TipoVista.XY : Return New Point3D(pWorld.X, pWorld.Y, centro.Z)
            Case TipoVista.XZ : Return New Point3D(pWorld.X, centro.Y, pWorld.Z)
            Case TipoVista.YZ : Return New Point3D(centro.X, pWorld.Y, pWorld.Z)
            ' Other view types keep the world point as given.
            Case Else
                Return pWorld
        End Select

    End Function

#End Region

#Region "Proyectar punto 3D → PlanePoint (px pantalla)"

    Public Function WorldToPlane(p As Point3D, vista As TipoVista) As Point

        Dim vs = _proj.Vista

        '--- 1. Coordenadas locales del plano ---
        Dim relX, relY As Double

        ' For a view not listed, relX and relY stay 0, so the point lands on the offset.
        Select Case vista
            Case TipoVista.XY : relX = p.X - vs.OrigenX : relY = p.Y - vs.OrigenY
            Case TipoVista.XZ : relX = p.X - vs.OrigenX : relY = p.Z - vs.OrigenY
            Case TipoVista.YZ : relX = p.Y - vs.OrigenX : relY = p.Z - vs.OrigenY
        End Select

        '--- 2. PlanePoint ---
        Dim screenX As Integer = CInt(relX * vs.Zoom + vs.OffsetX)
        ' Y is negated because screen Y grows downward; e.g. relY 2, zoom 10, OffsetY 300 gives
        ' 280. CInt rounds to the nearest integer.
        Dim screenY As Integer = CInt(-relY * vs.Zoom + vs.OffsetY)
        Return New Point(screenX, screenY)

    End Function

#End Region

End Class
