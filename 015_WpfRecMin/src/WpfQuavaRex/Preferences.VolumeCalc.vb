' Keeps surface-volume grid settings (two positive grid sizes, a non-negative minimum height and a
' mesh side) in memory and in a JSON file. The constructor loads the file once and falls back to
' defaults. GetSizes hands out copies, so callers can't alter the held state. SaveOptions
' validates its input, skips values that haven't changed, writes a temporary file and moves it
' onto the target, and only then updates the held copy.
Imports WpfRecMin
Imports GalvaRo
Imports System.IO
Imports System.Text.Json

Namespace Global.WpfQuavaRex

''' <summary>
''' These property defaults are what callers get when no valid stored file exists.
''' </summary>
Public Class SurfaceVolumeGridSizes
    Public Property SizeX As Double = 1
    Public Property SizeY As Double = 1
    Public Property MinimumHeight As Double = 0.5
    Public Property MeshSide As Surfaces.SurfaceVolumeMeshSide = Surfaces.SurfaceVolumeMeshSide.None
End Class

Public NotInheritable Class SurfaceVolumePreferences

    Private ReadOnly _path As String
    Private _sizes As SurfaceVolumeGridSizes

    Public Sub New(Optional path As String = Nothing)
        _path = If(path, IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, "SurfaceVolumePreferences.json"))
        _sizes = New SurfaceVolumeGridSizes()
        ' A missing, unreadable or invalid file leaves the defaults.
        Try
            If Not File.Exists(_path) Then Return
            Dim stored = JsonSerializer.Deserialize(Of SurfaceVolumeGridSizes)(File.ReadAllText(_path))
            ' Sizes must be positive and the height non-negative, or the whole stored object is
            ' dropped.
            If stored IsNot Nothing AndAlso Valid(stored.SizeX, stored.SizeY) AndAlso IsFinite(stored.MinimumHeight) AndAlso stored.MinimumHeight >= 0 Then _sizes = stored
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
        End Try
    End Sub

    Private Shared Function Valid(x As Double, y As Double) As Boolean
        Return IsFinite(x) AndAlso IsFinite(y) AndAlso x > 0 AndAlso y > 0
    End Function

    Public Function GetSizes() As SurfaceVolumeGridSizes
        Return New SurfaceVolumeGridSizes() With {.SizeX = _sizes.SizeX, .SizeY = _sizes.SizeY, .MinimumHeight = _sizes.MinimumHeight, .MeshSide = _sizes.MeshSide}
    End Function

    ''' <summary>
    ''' Keeps the current minimum height and mesh side, so only the grid sizes change.
    ''' </summary>
    Public Sub SaveSizes(x As Double, y As Double)
        SaveOptions(x, y, _sizes.MinimumHeight, _sizes.MeshSide)
    End Sub

    Public Sub SaveOptions(x As Double, y As Double, minimumHeight As Double, meshSide As Surfaces.SurfaceVolumeMeshSide)
        If Not Valid(x, y) Then Throw New ArgumentException("InvalidGrid")
        If Not IsFinite(minimumHeight) OrElse minimumHeight < 0 OrElse Not [Enum].IsDefined(GetType(Surfaces.SurfaceVolumeMeshSide), meshSide) Then Throw New ArgumentException("InvalidTolerance")
        ' Identical values return early without any file write, using exact Double equality.
        If x = _sizes.SizeX AndAlso y = _sizes.SizeY AndAlso minimumHeight = _sizes.MinimumHeight AndAlso meshSide = _sizes.MeshSide Then Return
        Dim sizes = New SurfaceVolumeGridSizes() With {.SizeX = x, .SizeY = y, .MinimumHeight = minimumHeight, .MeshSide = meshSide}
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(_path)))
        ' The GUID suffix gives each save its own temp file next to the target.
        Dim tempPath = $"{_path}.{Guid.NewGuid():N}.tmp"
        Try
            File.WriteAllText(tempPath, JsonSerializer.Serialize(sizes))
            FileMove(tempPath, _path, True)
            ' Runs only after the move returns, so a failed write or move leaves the held settings
            ' unchanged, and the Finally removes any leftover temp file.
            _sizes = sizes
        Finally
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

End Class

End Namespace
