Imports System.IO
Imports GarmeRen
Imports MelviLor
Imports WpfRecMin

' The smoothing and remeshing dialogs remember their surface and parameters between sessions.
Public Class TriangulationProcessingPreferencesTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID suffix keeps this instance's preference file apart, and Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinTriPrefs" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A fresh project for each test instance holds the surface being captured.
    ''' </summary>
    Private ReadOnly _project As New ProyectoGeom()

    Private Function Store() As TriangulationProcessingPreferences
        Return New TriangulationProcessingPreferences("TaubinSmoothingLastParameters.json", Path.Combine(_folder, "taubin.json"))
    End Function

    <Fact>
    Public Sub LastSurfaceAndParametersComeBackInTheNextSession()
        Dim t = _project.Triangulos
        Dim index = t.AddGroup("Topo")
        ' One triangle on three new vertices forms the "Topo" group, enough geometry for
        ' CaptureSource to hash.
        t.AddTriangleToGroup(index, t.AddVertex(New Point3D(0, 0, 1)), t.AddVertex(New Point3D(10, 0, 2)), t.AddVertex(New Point3D(0, 10, 3)), 0)

        ' CaptureSource records the group's name and a hash of its geometry, so an unsaved drawing
        ' can be matched in a later session.
        Dim source = TriangulationProcessingPreferences.CaptureSource(_project, index)
        ' Save reports success with True.
        Assert.True(Store().Save(New TaubinSmoothingMemory With {.Intensity = 7, .OutputName = "Topo smooth", .Source = source}))
        Dim read = Store().Read(Of TaubinSmoothingMemory)()
        Assert.Equal(7, read.Intensity)
        Assert.Equal("Topo", read.Source.Name)
        ' An unsaved drawing is recognised by its geometry.
        Assert.Matches("^[0-9A-F]{64}$", read.Source.GeometryHash)

        ' Once the group is hidden, CaptureSource returns Nothing, so a hidden surface is not
        ' remembered.
        t.Groups(index).Visible = False
        Assert.Null(TriangulationProcessingPreferences.CaptureSource(_project, index))
    End Sub

    <Fact>
    Public Sub OtherVersionsAndDamagedFilesGiveDefaults()
        Directory.CreateDirectory(_folder)
        ' A file with Version 2 is ignored as a whole, so the stored Intensity of 9 is not used
        ' and the default of 3 comes back.
        File.WriteAllText(Path.Combine(_folder, "taubin.json"), "{""Version"":2,""Intensity"":9}")
        Assert.Equal(3, Store().Read(Of TaubinSmoothingMemory)().Intensity)
        File.WriteAllText(Path.Combine(_folder, "taubin.json"), "{")
        ' A damaged file gives the defaults for any memory type, here a TargetLength of 5.0.
        Assert.Equal(5.0, Store().Read(Of MeshRemeshingMemory)().TargetLength)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The project is disposed before its temp folder is removed.
        _project.Dispose()
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub
End Class
