''' <summary>
''' Value key identifying an entity by its type, group index and an optional sub key, usable in
''' dictionaries and with = and &lt;&gt;. A null sub key is treated as empty at construction and
''' again in Equals, GetHashCode and ToString, so keys built with Nothing or "" are equal and hash
''' alike.
''' </summary>
Public Structure EntityKey
    Implements IEquatable(Of EntityKey)
    Public Property Tipo As GarmeRen.TipoEntidad
    Public Property GroupIndex As Integer
    Public Property SubKey As String
    Public Sub New(tipo As GarmeRen.TipoEntidad, groupIndex As Integer, Optional subKey As String = "")
        Me.Tipo = tipo
        Me.GroupIndex = groupIndex
        Me.SubKey = NormalizeSubKey(subKey)
    End Sub

    Public Overloads Function Equals(other As EntityKey) As Boolean Implements IEquatable(Of EntityKey).Equals
        ' Sub keys compare ordinally, so case matters: "a" and "A" make different keys.
        Return Tipo = other.Tipo AndAlso
               GroupIndex = other.GroupIndex AndAlso
               String.Equals(NormalizeSubKey(SubKey), NormalizeSubKey(other.SubKey), StringComparison.Ordinal)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is EntityKey AndAlso Equals(CType(obj, EntityKey))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash uses the normalized sub key, so it stays consistent with Equals even if SubKey
        ' is later set to Nothing.
        Return HashCode.Combine(Tipo, GroupIndex, NormalizeSubKey(SubKey))
    End Function

    Public Shared Operator =(left As EntityKey, right As EntityKey) As Boolean
        Return left.Equals(right)
    End Operator

    Public Shared Operator <>(left As EntityKey, right As EntityKey) As Boolean
        Return Not left.Equals(right)
    End Operator

    ''' <summary>
    ''' An empty sub key prints as "Triangulo:3"; otherwise the output is "Triangulo:3:abc".
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(NormalizeSubKey(SubKey)) Then
            Return $"{Tipo}:{GroupIndex}"
        End If

        Return $"{Tipo}:{GroupIndex}:{SubKey}"
    End Function

    Private Shared Function NormalizeSubKey(value As String) As String
        Return If(value, String.Empty)
    End Function
End Structure
