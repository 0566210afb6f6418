' Stores volume-block sizes, an optional origin and an average density in a JSON file. The
' constructor reads and validates the file once, and the getters serve those cached values. Each
' save validates first and writes only when something changed. It writes to a temporary file,
' moves that file over the target, and updates the cache only after the move.
Imports System.IO
Imports System.Text.Json
Imports GalvaRo.Blocks
Imports GarmeRen

Public Class VolumeBlockSizes
    Public Property AverageDensity As Double = 1.0
    Public Property SizeX As Double
    Public Property SizeY As Double
    Public Property SizeZ As Double
    ''' <summary>
    ''' The origin is kept as three nullable coordinates so that a file with no origin can leave
    ''' them out.
    ''' </summary>
    Public Property OriginX As Double?
    Public Property OriginY As Double?
    Public Property OriginZ As Double?
End Class

Public NotInheritable Class VolumeBlockPreferences
    Private ReadOnly _path As String
    Private _sizes As Double()
    Private _origin As Point3D?
    Private _density As Double

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "VolumeBlockPreferences.json"))
        _density = New VolumeBlockSizes().AverageDensity
        ' A missing, unreadable or invalid file leaves no stored sizes and the default density.
        Try
            If Not File.Exists(_path) Then Return
            Dim data = JsonSerializer.Deserialize(Of VolumeBlockSizes)(File.ReadAllText(_path))
            If data Is Nothing Then Return
            Dim origin As Point3D? = Nothing
            ' An origin counts only when all three coordinates are present; a partial origin is
            ' read as none.
            If data.OriginX.HasValue AndAlso data.OriginY.HasValue AndAlso data.OriginZ.HasValue Then origin = New Point3D(data.OriginX.Value, data.OriginY.Value, data.OriginZ.Value)
            ' Validation runs before any field is assigned, so a rejected file leaves nothing
            ' half-loaded.
            Call New VolumeBlockParameters With {.SizeX = data.SizeX, .SizeY = data.SizeY, .SizeZ = data.SizeZ, .Origin = origin.GetValueOrDefault(), .AverageDensity = data.AverageDensity}.Validate()
            _sizes = {data.SizeX, data.SizeY, data.SizeZ}
            _origin = origin
            _density = data.AverageDensity
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    Public Function GetDensity() As Double
        Return _density
    End Function

    Public Function GetSizes() As Double()
        ' Callers get a copy, so changing the returned array cannot alter the cache; Nothing means
        ' no sizes are stored.
        If _sizes IsNot Nothing Then Return CType(_sizes.Clone(), Double())
        Return Nothing
    End Function

    Public Function GetOrigin() As Point3D?
        Return _origin
    End Function

    Public Sub SaveSizes(sizes As Double())
        ' The current origin and density are carried over unchanged.
        Save(sizes, _origin, _density)
    End Sub

    Public Sub SaveParameters(parameters As VolumeBlockParameters)
        parameters.Validate()
        Save({parameters.SizeX, parameters.SizeY, parameters.SizeZ},
               parameters.Origin, parameters.AverageDensity)
    End Sub

    Private Sub Save(sizes As Double(), origin As Point3D?, density As Double)
        ' The sizes array needs at least three elements; a missing origin is validated as the
        ' default point.
        Dim t As New VolumeBlockParameters With {.SizeX = sizes(0), .SizeY = sizes(1), .SizeZ = sizes(2), .Origin = origin.GetValueOrDefault(), .AverageDensity = density}
        t.Validate()
        ' A file is written only when nothing is cached yet or any value differs, e.g. saving
        ' {10,10,5} with the same origin and density again writes nothing.
        If _sizes Is Nothing OrElse Not _sizes.SequenceEqual(sizes) OrElse Not Nullable.Equals(_origin, origin) OrElse Not _density = density Then
            Dim data As New VolumeBlockSizes With {.SizeX = sizes(0), .SizeY = sizes(1), .SizeZ = sizes(2), .AverageDensity = density}
            If origin.HasValue Then
                data.OriginX = origin.Value.X
                data.OriginY = origin.Value.Y
                data.OriginZ = origin.Value.Z
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
            ' The unique temporary name sits beside the target, so the following move stays inside
            ' one folder.
            Dim tempPath = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(tempPath, JsonSerializer.Serialize(data))
                FileMove(tempPath, _path, True)
                _sizes = CType(sizes.Clone(), Double())
                _origin = origin
                _density = density
            Finally
                ' The temporary file is removed if the write or the move fails.
                If File.Exists(tempPath) Then File.Delete(tempPath)
            End Try
        End If
    End Sub

End Class
