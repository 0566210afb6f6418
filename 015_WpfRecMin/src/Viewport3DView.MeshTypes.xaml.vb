' Defines two private helpers nested in the viewport control. One is an undirected edge key that
' stores its vertex indices in order, so either direction of an edge hashes and compares the same.
' The other accumulates vertex positions, normals and indices and turns them into a HelixToolkit
' SharpDX mesh.
Imports HelixToolkit
Imports HelixToolkit.SharpDX

Partial Public Class Viewport3DView

    Inherits System.Windows.Controls.UserControl

    Private Structure EdgeKey
        Implements IEquatable(Of EdgeKey)

        ''' <summary>
        ''' Puts the smaller index in A, so New EdgeKey(7, 3) and New EdgeKey(3, 7) both give A=3,
        ''' B=7.
        ''' </summary>
        Public Sub New(v1 As Integer, v2 As Integer)
            If v1 < v2 Then
                A = v1
                B = v2
            Else
                A = v2
                B = v1
            End If
        End Sub
        Public ReadOnly A As Integer
        Public ReadOnly B As Integer

        Public Overloads Function Equals(other As EdgeKey) As Boolean Implements IEquatable(Of EdgeKey).Equals
            Return Me.A = other.A AndAlso Me.B = other.B
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is EdgeKey AndAlso Equals(DirectCast(obj, EdgeKey))
        End Function

        ''' <summary>
        ''' Hashes the ordered pair, so both directions of an edge hash alike, in line with Equals.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(A, B)
        End Function
    End Structure

    ' Clase auxiliar para acumular geometría
    Private Class MeshAcc
        Public ReadOnly Pos As New List(Of Numerics.Vector3)
        Public ReadOnly Nor As New List(Of Numerics.Vector3)
        Public ReadOnly Ind As New List(Of Integer)

        ''' <summary>
        ''' Builds the mesh from the current list contents, with Nor serving as per-vertex normals
        ''' alongside Pos.
        ''' </summary>
        Public Function ToMeshGeometry3D() As MeshGeometry3D
            Return New MeshGeometry3D With {
                .Positions = New Vector3Collection(Pos),
                .Normals = New Vector3Collection(Nor),
                .Indices = New IntCollection(Ind)
            }
        End Function
    End Class

End Class
