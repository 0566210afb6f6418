' Wraps GDAL/OGR spatial reference and coordinate transformation objects that convert WGS84
' longitude, latitude and altitude into a target EPSG system. Static helpers map UTM zones to and
' from EPSG codes and pick a default code. An instance owns three native handles and must be
' disposed; if setup fails, the constructor releases the two references itself before rethrowing.
Imports OSGeo.OSR
Imports MelviLor
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Locally owned GDAL handles for projecting Minetrack WGS84 positions into
''' OreControl's metric model space. Axis order is set to lon/lat or X/Y.
''' </summary>
Public NotInheritable Class MinetrackMapProjection
    Implements IDisposable

    Private ReadOnly _source As SpatialReference
    Private ReadOnly _target As SpatialReference
    Private ReadOnly _transform As CoordinateTransformation
    Private mEpsg As Integer
    Public ReadOnly Property Epsg As Integer
        Get
            Return mEpsg
        End Get
    End Property

    Public Sub New(epsg As Integer)
        mEpsg = epsg
        _source = New SpatialReference("")
        _target = New SpatialReference("")
        Try
            ' A nonzero return from ImportFromEPSG means the code was not accepted; it is turned
            ' into an ArgumentException, and the Catch frees both references before rethrowing.
            If _source.ImportFromEPSG(4326) <> 0 OrElse _target.ImportFromEPSG(epsg) <> 0 Then Throw New ArgumentException("EPSG")
            ' Traditional GIS order makes both systems take X as longitude or easting, matching
            ' the Longitude, Latitude argument order used in Project.
            _source.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER)
            _target.SetAxisMappingStrategy(AxisMappingStrategy.OAMS_TRADITIONAL_GIS_ORDER)
            _transform = New CoordinateTransformation(_source, _target)
        Catch
            _source.Dispose()
            _target.Dispose()
            Throw
        End Try
    End Sub

    Public Function Project(position As MinetrackPosition) As Point3D
        Dim xyz = New Double(2) {}
        ' A missing altitude becomes 0, and the transformed values are written into xyz in place.
        _transform.TransformPoint(xyz, position.Longitude, position.Latitude,
            position.Altitude.GetValueOrDefault())
        ' NaN or infinite results are rejected, so a failed transform never yields a point.
        If xyz.Any(Function(value) Not IsFinite(value)) Then Throw New ArgumentException("Coordinates")
        Return New Point3D(xyz(0), xyz(1), xyz(2))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _transform?.Dispose()
        _source.Dispose()
        _target.Dispose()
    End Sub

    Public Shared Function UtmEpsg(zone As Integer, southernHemisphere As Boolean) As Integer
        If zone < 1 OrElse zone > 60 Then Throw New ArgumentOutOfRangeException(NameOf(zone))
        ' Example: zone 30 north gives 32630, and zone 19 south gives 32719.
        Return (If(southernHemisphere, 32700, 32600)) + zone
    End Function

    Public Shared Function TryGetUtm(epsg As Integer, ByRef zone As Integer,
        ByRef southernHemisphere As Boolean) As Boolean
        zone = 0 : southernHemisphere = False
        ' Inverse of UtmEpsg; any other code returns False with zone 0 and north.
        If epsg >= 32601 AndAlso epsg <= 32660 Then
            zone = epsg - 32600 : Return True
        ElseIf epsg >= 32701 AndAlso epsg <= 32760 Then
            zone = epsg - 32700 : southernHemisphere = True : Return True
        End If
        Return False
    End Function

    Public Shared Function SuggestedEpsg(project As ProyectoGeom,
        positions As IReadOnlyList(Of MinetrackPosition)) As Integer
        Dim deposit = project.DefaultDeposit
        ' The project's default deposit wins when its zone is in range; a Hemi of S in any case
        ' means south.
        If deposit IsNot Nothing AndAlso deposit.ZonaUtm >= 1 AndAlso deposit.ZonaUtm <= 60 Then
            Return UtmEpsg(deposit.ZonaUtm, String.Equals(deposit.Hemi, "S", StringComparison.OrdinalIgnoreCase))
        End If
        Dim first = positions.FirstOrDefault()
        ' With no positions, the result is zone 30 north.
        If first Is Nothing Then Return 32630
        ' Outside the UTM latitude band from -80 to 84, positions stay in geographic WGS84.
        If first.Latitude < -80.0R OrElse first.Latitude > 84.0R Then Return 4326
        ' Zones are 6-degree bands: longitude -3.7 gives floor(176.3 / 6) = 29, plus 1 = zone 30;
        ' Clamp keeps longitude 180, which would give 61, in zone 60.
        Return UtmEpsg(Clamp(CInt(Math.Floor((first.Longitude + 180.0R) / 6.0R)) + 1, 1, 60),
            first.Latitude < 0)
    End Function

End Class
