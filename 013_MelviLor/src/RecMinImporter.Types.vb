' Declares helper types nested in the importer, plus public data classes for color legends and
' import progress. Both iterator functions call RecoveryCheckpoint before handing out each
' element, so the check runs once per step of whatever loop consumes them. Point3DKey turns
' coordinates into scaled integers, giving exact equality and hashing for use as a dictionary or
' set key.
Imports GalvaRo
Imports GarmeRen
Imports System.Text.Json.Serialization
Imports System.Security.Cryptography

Partial Public Class RecMinImporter

    Partial Private Class SavedTriangleTexture

        Public Property Layer As TriangleTextureLayer
            Get
                Return _Layer
            End Get
            Set(value As TriangleTextureLayer)
                _Layer = value
            End Set
        End Property

        Public Property Raster As RasterImageEntity
            Get
                Return _Raster
            End Get
            Set(value As RasterImageEntity)
                _Raster = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Runs lazily: nothing happens until enumeration starts, and each checkpoint runs just before
    ''' its item is yielded.
    ''' </summary>
    Private Shared Iterator Function CheckedRecoveryItems(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
        For Each item In items
            RecoveryCheckpoint()
            Yield item
        Next
    End Function

    Private Shared Iterator Function CheckedRecoveryFaces(project As ProyectoGeom, index As Integer) As IEnumerable(Of Integer)
        Dim group As TriangleGroup = project.Triangulos.Groups(index)
        ' Clamps the group's end to the triangle count, so an overrunning group stops early;
        ' StartIndex 8, Count 5 over 10 triangles gives last = 9. If last is below StartIndex, the
        ' loop does not run.
        Dim last As Integer = Math.Min(project.Triangulos.Triangles.Count, group.StartIndex + group.Count) - 1
        For face As Integer = group.StartIndex To last
            RecoveryCheckpoint()
            ' Faces in the range that belong to another group are skipped, but the checkpoint
            ' still runs for them.
            If project.Triangulos.Triangles(face).GroupIndex = index Then Yield face
        Next
    End Function

    Private Structure Point3DKey
        Implements IEquatable(Of Point3DKey)

        ''' <summary>
        ''' CLng rounds the scaled value to the nearest integer, so 1.2345674 becomes 1234567.
        ''' Coordinates closer than about half a millionth usually share a key.
        ''' </summary>
        Private Const Scale As Double = 1000000.0
        Public ReadOnly X As Long
        Public ReadOnly Y As Long
        Public ReadOnly Z As Long

        Public Sub New(p As Point3D)
            X = CLng(p.X * Scale)
            Y = CLng(p.Y * Scale)
            Z = CLng(p.Z * Scale)
        End Sub

        Public Overloads Function Equals(other As Point3DKey) As Boolean Implements IEquatable(Of Point3DKey).Equals
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3DKey AndAlso Equals(DirectCast(obj, Point3DKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(X, Y, Z)
        End Function
    End Structure

    Public Delegate Sub ProgressChangedEventHandler(info As ImportProgress)

    Public Enum RMRXExportMode As Integer
        VisibleOnly = 0
        AllExceptDeleted = 1
        SelectionOnly = 2
    End Enum
End Class

Public Class RmrxAlphaLegend
    Public Sub New()
        ' Keys compare case-insensitively, so "Rock" and "ROCK" map to one ARGB entry.
        Entries = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Property Name As String
    Public Property Mode As String
    Public Property NullColorArgb As Integer
    Public Property Entries As Dictionary(Of String, Integer)
End Class

Public Class RmrxNumericLegend
    Public Sub New()
        Entries = New List(Of RmrxNumericLegendEntry)()
    End Sub

    Public Property Name As String
    Public Property Mode As String
    Public Property NullColorArgb As Integer
    Public Property Entries As List(Of RmrxNumericLegendEntry)
End Class

Public Class RmrxNumericLegendEntry
    Public Property Key As Double
    Public Property ColorArgb As Integer
End Class

Public Class ImportProgress
    Public Property Percent As Double
    Public Property Message As String
End Class
