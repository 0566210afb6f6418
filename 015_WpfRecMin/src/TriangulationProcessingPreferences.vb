' Persists triangulation-processing settings as JSON and finds again the triangulation they were
' last applied to. The memory classes carry the settings, and each one records its source as a
' RememberedTriangulation. The preferences class reads and writes one file of a memory type,
' falling back to defaults on failure. CaptureSource records a visible group by document path and
' name, adding a geometry hash only when the document has no path. FindSource later resolves that
' record against the dialog's choices, accepting only an unambiguous match.
Imports RMFreeCore
Imports GarmeRen
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Public Class TriangulationProcessingMemory
    ''' <summary>
    ''' Read accepts only files whose Version equals 1, so any other value makes Read return
    ''' defaults.
    ''' </summary>
    Public Property Version As Integer = 1
    Public Property Source As RememberedTriangulation
    Public Property OutputName As String
End Class

Public Class TaubinSmoothingMemory
    Inherits TriangulationProcessingMemory

    Public Property Intensity As Integer = 3
    Public Property PreserveBoundary As Boolean = True
    Public Property PreserveConstraints As Boolean = True
    Public Property HideOriginal As Boolean = True
End Class

Public Class MeshRemeshingMemory
    Inherits TriangulationProcessingMemory

    Public Property TargetLength As Double = 5
    Public Property MaxDeviation As Double = 0.25
    Public Property Iterations As Integer = 5
    Public Property MaxVolumeChange As Double = 2
    Public Property PreserveBoundary As Boolean = True
    Public Property PreserveFeatures As Boolean = True
    Public Property FeatureAngle As Double = 45
    Public Property Adaptive As Boolean
    Public Property Smooth As Boolean
    Public Property Intensity As Integer = 3
End Class

Public NotInheritable Class TriangulationProcessingPreferences
    Private ReadOnly _path As String

    Public Sub New(fileName As String, Optional path As String = Nothing)
        ' When no explicit path is given, the file name is placed under RecMinPaths.AppDrawPath.
        _path = If(path, System.IO.Path.Combine(RMFreeCore.Common.RecMinPaths.AppDrawPath, fileName))
    End Sub

    ''' <summary>
    ''' Missing, unreadable, unparsable or wrong-version files all return a fresh T with its
    ''' property defaults, so callers never receive Nothing.
    ''' </summary>
    Public Function Read(Of T As {TriangulationProcessingMemory, New})() As T
        Try
            If File.Exists(_path) Then
                Dim memory As T = JsonSerializer.Deserialize(Of T)(File.ReadAllText(_path))
                If memory IsNot Nothing AndAlso memory.Version = 1 Then
                    Return memory
                End If
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
            ' Missing or corrupt file.
        End Try

        Return New T()
    End Function

    ''' <summary>
    ''' Returns False instead of throwing for I/O, access, serialization or argument failures, and
    ''' logs a trace warning.
    ''' </summary>
    Public Function Save(Of T As TriangulationProcessingMemory)(memory As T) As Boolean
        Dim temporary As String = Nothing
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_path)))
            ' Writing to a uniquely named sibling file and then moving it over the target keeps a
            ' failed write from leaving a half-written settings file.
            temporary = _path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            File.WriteAllText(temporary, JsonSerializer.Serialize(memory))
            FileMove(temporary, _path, overwrite:=True)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException
            Trace.TraceWarning("Could not save triangulation parameters: " & ex.Message)
            Return False
        Finally
            ' After a successful move the temporary file no longer exists, so this only removes
            ' leftovers from a failed attempt; errors while deleting are swallowed.
            Try
                If temporary IsNot Nothing AndAlso File.Exists(temporary) Then
                    File.Delete(temporary)
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Rejects NaN and infinities, then compares inclusively unless strictlyGreater is set, e.g.
    ''' ValidNumber(0, 0) is True but ValidNumber(0, 0, True) is False.
    ''' </summary>
    Public Shared Function ValidNumber(value As Double, minimum As Double, Optional strictlyGreater As Boolean = False) As Boolean
        If Not IsFinite(value) Then
            Return False
        End If

        Return If(strictlyGreater, value > minimum, value >= minimum)
    End Function

    ''' <summary>
    ''' Returns Nothing when the group is not available for processing or is hidden, so only a
    ''' visible eligible group is remembered.
    ''' </summary>
    Public Shared Function CaptureSource(project As MelviLor.ProyectoGeom, index As Integer) As RememberedTriangulation
        If Not MelviLor.TaubinSmoothingOperations.Available(project, index) OrElse Not project.Triangulos.Groups.Item(index).Visible Then
            Return Nothing
        End If

        Return New RememberedTriangulation() With {
            .DocumentPath = project.DocumentPath,
            .Name = project.Triangulos.Groups.Item(index).Name,
            .GeometryHash = If(String.IsNullOrWhiteSpace(project.DocumentPath), GeometryHash(project, index), Nothing)
        }
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one choice can be tied to the memory, so an ambiguous name
    ''' never picks an arbitrary group.
    ''' </summary>
    Public Shared Function FindSource(project As MelviLor.ProyectoGeom, choices As List(Of MeshIntersectionDialog.Choice), memory As RememberedTriangulation) As MeshIntersectionDialog.Choice
        If memory Is Nothing OrElse String.IsNullOrWhiteSpace(memory.Name) Then
            Return Nothing
        End If

        Dim namedChoices As MeshIntersectionDialog.Choice() = choices.Where(Function(c) String.Equals(c.Name, memory.Name, StringComparison.Ordinal)).ToArray()
        If Not String.IsNullOrWhiteSpace(memory.DocumentPath) Then
            ' With a document path, the paths must match ignoring case, exactly one choice must
            ' carry the name, and exactly one non-deleted group in the project may have it;
            ' Take(2) stops counting at the second hit.
            Return If(String.Equals(memory.DocumentPath, project.DocumentPath, StringComparison.OrdinalIgnoreCase) AndAlso
                      namedChoices.Length = 1 AndAlso
                      project.Triangulos.Groups.Where(Function(g) Not g.Deleted AndAlso g.Name = memory.Name).Take(2).Count() = 1,
                      namedChoices(0), Nothing)
        End If

        If String.IsNullOrEmpty(memory.GeometryHash) Then
            Return Nothing
        End If

        ' A stored hash is non-empty, so a choice whose hash comes back Nothing never matches; two
        ' or more matches count as ambiguous.
        Dim matches As MeshIntersectionDialog.Choice() = namedChoices.Where(Function(c) GeometryHash(project, c.Index) = memory.GeometryHash).Take(2).ToArray()
        Return If(matches.Length = 1, matches(0), Nothing)
    End Function

    ''' <summary>
    ''' Hashes the group's corner coordinates in triangle order with SHA-256, returning Nothing for
    ''' an out-of-range vertex index or a non-finite coordinate.
    ''' </summary>
    Private Shared Function GeometryHash(project As MelviLor.ProyectoGeom, index As Integer) As String
        Using algorithm As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            Dim bytes(23) As Byte
            Dim coordinates(2) As Double
            For Each triangle As Triangle In project.Triangulos.GetTrianglesOfGroup(index)
                For corner As Integer = 0 To 2
                    Dim vertex As Integer = If(corner = 0, triangle.V0, If(corner = 1, triangle.V1, triangle.V2))
                    If vertex < 0 OrElse vertex >= project.Triangulos.Vertices.Count Then
                        Return Nothing
                    End If

                    Dim position As Point3D = project.Triangulos.Vertices.Item(vertex).Position
                    If Not (IsFinite(position.X) AndAlso IsFinite(position.Y) AndAlso IsFinite(position.Z)) Then
                        Return Nothing
                    End If

                    ' Comparing -0.0 = 0 is True, so negative zero is stored as 0 and hashes the
                    ' same as positive zero.
                    coordinates(0) = If(position.X = 0, 0, position.X)
                    coordinates(1) = If(position.Y = 0, 0, position.Y)
                    coordinates(2) = If(position.Z = 0, 0, position.Z)
                    ' Three doubles fill the 24-byte buffer, which is appended per corner in the
                    ' machine's byte order.
                    Buffer.BlockCopy(coordinates, 0, bytes, 0, 24)
                    algorithm.AppendData(bytes)
                Next
            Next

            Return ToHexString(algorithm.GetHashAndReset())
        End Using
    End Function
End Class
