' Shared by every VB project: the few .NET helpers that net48 lacks (VB can't see C# extension members).
' A call site that used the newer API calls the helper of the same name here instead.
Friend Module RecMinCompat

    Friend Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ' 015 WpfRecMin: SHA256.HashData (net48 lacks it); Math.Clamp and Convert.ToHexString are below.
    Friend Function Sha256HashData(data As Byte()) As Byte()
        Using sha = System.Security.Cryptography.SHA256.Create()
            Return sha.ComputeHash(data)
        End Using
    End Function

    ' 013 MelviLor (also 015): the newer .NET members its files call.

    Friend Function Clamp(value As Double, min As Double, max As Double) As Double
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Friend Function Clamp(value As Single, min As Single, max As Single) As Single
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Friend Function Clamp(value As Integer, min As Integer, max As Integer) As Integer
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Friend Function Clamp(value As Long, min As Long, max As Long) As Long
        If min > max Then Throw New ArgumentException("min > max")
        Return If(value < min, min, If(value > max, max, value))
    End Function

    Friend Sub FillArray(Of T)(array As T(), value As T)
        For i = 0 To array.Length - 1
            array(i) = value
        Next
    End Sub

    Friend Function TickCount64() As Long
        Return CLng(System.Diagnostics.Stopwatch.GetTimestamp() * (1000.0 / System.Diagnostics.Stopwatch.Frequency))
    End Function

    Friend Function ToHexString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    <System.Runtime.CompilerServices.Extension>
    Friend Function TryAdd(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        If dictionary.ContainsKey(key) Then Return False
        dictionary.Add(key, value)
        Return True
    End Function

    <System.Runtime.CompilerServices.Extension>
    Friend Function GetValueOrDefault(Of TKey, TValue)(dictionary As Dictionary(Of TKey, TValue), key As TKey) As TValue
        Dim value As TValue = Nothing
        dictionary.TryGetValue(key, value)
        Return value
    End Function

    <System.Runtime.CompilerServices.Extension>
    Friend Sub EnsureCapacity(Of T)(list As List(Of T), capacity As Integer)
        If list.Capacity < capacity Then list.Capacity = capacity
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Friend Function MinBy(Of T, TKey)(source As IEnumerable(Of T), key As Func(Of T, TKey)) As T
        Return source.OrderBy(key).FirstOrDefault()
    End Function

    <System.Runtime.CompilerServices.Extension>
    Friend Function MaxBy(Of T, TKey)(source As IEnumerable(Of T), key As Func(Of T, TKey)) As T
        Return source.OrderByDescending(key).FirstOrDefault()
    End Function

    ' 005 QuavaRex.BlockReports: Control.DeviceDpi, which Mono's WinForms lacks; there the DPI of the
    ' control's graphics. Late bound, so a VB project without WinForms still compiles this module.
    Friend Function DeviceDpiOf(control As Object) As Integer
        Try
            Return control.DeviceDpi
        Catch ex As MissingMemberException
            Dim graphics = control.CreateGraphics()
            Dim dpi = CInt(graphics.DpiX)
            graphics.Dispose()
            Return dpi
        End Try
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

    ' 015 WpfRecMin: HttpRequestException.StatusCode (net48 lacks it): the code EnsureSuccessStatusCode puts in
    ' its message ("... does not indicate success: 401 (Unauthorized)."), Nothing when there is none.
    Friend Function HttpStatusCodeOf(ex As Exception) As Integer?
        Dim match = System.Text.RegularExpressions.Regex.Match(If(ex?.Message, ""), ":\s*(\d{3})\s*\(")
        If match.Success Then Return Integer.Parse(match.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    ' 015 WpfRecMin: Enumerable.Chunk (net48 lacks it).
    Friend Iterator Function Chunk(Of T)(source As IEnumerable(Of T), size As Integer) As IEnumerable(Of T())
        Dim part As New List(Of T)(size)
        For Each item In source
            part.Add(item)
            If part.Count = size Then Yield part.ToArray() : part.Clear()
        Next
        If part.Count > 0 Then Yield part.ToArray()
    End Function

End Module
