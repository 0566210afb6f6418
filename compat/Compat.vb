' Shared by every VB project: the few .NET helpers that net48 lacks (VB can't see C# extension members).
' A call site that used the newer API calls the helper of the same name here instead.
Friend Module RecMinCompat

    Friend Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ' 015 WpfRecMin: Math.Clamp (net48 lacks it); NaN passes through as in Math.Clamp.
    Friend Function Clamp(value As Double, min As Double, max As Double) As Double
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Friend Function Clamp(value As Integer, min As Integer, max As Integer) As Integer
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    ' 015 WpfRecMin: Convert.ToHexString and SHA256.HashData (net48 lacks both).
    Friend Function ToHexString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    Friend Function Sha256HashData(data As Byte()) As Byte()
        Using sha = System.Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(data)
        End Using
    End Function

    ' 015 WpfRecMin: File.Move(source, destination, overwrite) (net48 has no overwrite overload).
    Friend Sub FileMove(source As String, destination As String, overwrite As Boolean)
        If overwrite AndAlso System.IO.File.Exists(destination) Then System.IO.File.Delete(destination)
        System.IO.File.Move(source, destination)
    End Sub

    ' 015 WpfRecMin: Path.IsPathFullyQualified and Enumerable.DistinctBy (net48 lacks both).
    Friend Function IsPathFullyQualified(path As String) As Boolean
        If path.Length >= 2 AndAlso path(0) = "\"c AndAlso path(1) = "\"c Then Return True
        If path.Length >= 3 AndAlso path(1) = ":"c AndAlso (path(2) = "\"c OrElse path(2) = "/"c) Then Return True
        Return System.IO.Path.DirectorySeparatorChar = "/"c AndAlso path.StartsWith("/")
    End Function

    Friend Iterator Function DistinctBy(Of T, TKey)(source As IEnumerable(Of T), keySelector As Func(Of T, TKey), Optional comparer As IEqualityComparer(Of TKey) = Nothing) As IEnumerable(Of T)
        Dim seen As New HashSet(Of TKey)(comparer)
        For Each item In source
            If seen.Add(keySelector(item)) Then Yield item
        Next
    End Function

End Module
