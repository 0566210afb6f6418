' Samples Windows GPU performance counters through the PDH API and returns their values per
' instance. The first Read call opens one query and adds five wildcard counters, keeping each
' counter that was added under a short key. Every call then collects the query once and expands
' each kept handle into a case-insensitive map from instance name to value. Errors is cleared at
' the start of each Read and lists the status codes of whatever failed during that call. The query
' handle persists across calls until Dispose closes it.
Imports System.Runtime.InteropServices

Friend NotInheritable Class GpuPerformanceCounters
    Implements IDisposable

    ''' <summary>
    ''' Mirrors the native formatted value as a status word followed by a double; sequential layout
    ''' lets Marshal read it straight out of the PDH buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CounterValue
        Public Status As UInteger
        Public Number As Double
    End Structure

    ''' <summary>
    ''' One element of the array PDH writes: a pointer to the instance name string followed by its
    ''' value. Its Marshal size is used as the stride when walking the buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CounterItem
        Public Name As IntPtr
        Public Value As CounterValue
    End Structure

    <DllImport("pdh.dll", EntryPoint:="PdhOpenQueryW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function PdhOpenQueryW(source As String, userData As IntPtr, ByRef query As IntPtr) As UInteger
    End Function

    <DllImport("pdh.dll", EntryPoint:="PdhAddEnglishCounterW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function PdhAddEnglishCounterW(query As IntPtr, path As String, userData As IntPtr, ByRef counter As IntPtr) As UInteger
    End Function

    <DllImport("pdh.dll", EntryPoint:="PdhCollectQueryData", ExactSpelling:=True)>
    Private Shared Function PdhCollectQueryData(query As IntPtr) As UInteger
    End Function

    <DllImport("pdh.dll", EntryPoint:="PdhGetFormattedCounterArrayW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function PdhGetFormattedCounterArrayW(counter As IntPtr, format As UInteger, ByRef bytes As UInteger, ByRef count As UInteger, buffer As IntPtr) As UInteger
    End Function

    <DllImport("pdh.dll", EntryPoint:="PdhCloseQuery", ExactSpelling:=True)>
    Private Shared Function PdhCloseQuery(query As IntPtr) As UInteger
    End Function

    Private _query As IntPtr
    Private ReadOnly _handles As New Dictionary(Of String, IntPtr)
    Private _initialized As Boolean
    ''' <summary>
    ''' True only after a Read whose collection succeeded; it decides whether the engine counter is
    ''' formatted.
    ''' </summary>
    Private _collected As Boolean

    Public ReadOnly Errors As New List(Of String)

    Public Function Read() As Dictionary(Of String, Dictionary(Of String, Double))
        Dim frame As New Dictionary(Of String, Dictionary(Of String, Double))()

        Errors.Clear()

        If Not _initialized Then
            ' Set before opening, so a failed open is not retried; later calls then find a zero
            ' query and return an empty result.
            _initialized = True

            Dim openStatus = PdhOpenQueryW(Nothing, IntPtr.Zero, _query)
            If openStatus <> 0 Then
                Errors.Add("PDH: 0x" & openStatus.ToString("X8"))
                Return frame
            End If

            ' Wildcard paths yield one value per instance. A counter that cannot be added is only
            ' reported, and the other counters still run.
            For Each item In New Dictionary(Of String, String) From {
                {"Engines", "\GPU Engine(*)\Utilization Percentage"},
                {"Dedicated", "\GPU Adapter Memory(*)\Dedicated Usage"},
                {"Shared", "\GPU Adapter Memory(*)\Shared Usage"},
                {"ProcessDedicated", "\GPU Process Memory(*)\Dedicated Usage"},
                {"ProcessShared", "\GPU Process Memory(*)\Shared Usage"}
            }
                Dim counter As IntPtr
                Dim addStatus = PdhAddEnglishCounterW(_query, item.Value, IntPtr.Zero, counter)

                If addStatus = 0 Then
                    _handles.Add(item.Key, counter)

                Else
                    Errors.Add(item.Key & ": 0x" & addStatus.ToString("X8"))
                End If
            Next
        End If

        Dim values As New Dictionary(Of String, Dictionary(Of String, Double))()

        If _query = IntPtr.Zero Then
            Return values
        End If

        Dim collectStatus = PdhCollectQueryData(_query)
        If collectStatus <> 0 Then
            Errors.Add("PDH: 0x" & collectStatus.ToString("X8"))
            ' Cleared so the engine counter is skipped again until a later collection succeeds.
            _collected = False
            Return values
        End If

        For Each entry In _handles
            ' The engine counter is formatted only when the previous Read also collected
            ' successfully, so its values span two samples; on the first call it is absent from
            ' the result.
            If entry.Key = "Engines" AndAlso Not _collected Then
                Continue For
            End If

            Dim bytes As UInteger
            Dim count As UInteger
            ' The engine counter is formatted with a different flag set than the four memory
            ' counters.
            Dim format = If(entry.Key = "Engines", CType(&H8200, UInteger), CType(&H1200, UInteger))
            ' A null buffer makes this first call report only the byte size and item count that
            ' the second call needs.
            Dim sizeStatus = PdhGetFormattedCounterArrayW(entry.Value, format, bytes, count, IntPtr.Zero)
            ' PDH_MORE_DATA (0x800007D2) means the preceding size query succeeded.
            If sizeStatus <> &H800007D2UI OrElse bytes = 0 Then
                Errors.Add(entry.Key & " array size: 0x" & sizeStatus.ToString("X8"))
                Continue For
            End If

            ' Allocated per counter and released in Finally, which also runs when Continue For
            ' leaves the Try early.
            Dim buffer = Marshal.AllocHGlobal(CInt(bytes))
            Try
                Dim status = PdhGetFormattedCounterArrayW(entry.Value, format, bytes, count, buffer)
                If status <> 0 Then
                    Errors.Add(entry.Key & " array: 0x" & status.ToString("X8"))
                    Continue For
                End If

                Dim instances As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
                Dim itemSize = Marshal.SizeOf(Of CounterItem)()
                Dim issue As UInteger

                For i As Integer = 0 To CInt(count) - 1
                    Dim item = Marshal.PtrToStructure(Of CounterItem)(IntPtr.Add(buffer, i * itemSize))
                    ' Statuses 0 and 1 are accepted. A higher status or a non-finite number skips
                    ' the instance and remembers that status for the message below.
                    If item.Value.Status > 1 OrElse Not IsFinite(item.Value.Number) Then
                        issue = item.Value.Status
                        Continue For
                    End If

                    Dim instanceName = Marshal.PtrToStringUni(item.Name)
                    ' Negative values are clamped to 0, and names that differ only in case
                    ' overwrite the earlier entry.
                    If instanceName IsNot Nothing Then instances(instanceName) = Math.Max(0, item.Value.Number)
                Next

                values(entry.Key) = instances
                ' A counter whose instances were all rejected still appears with an empty map. The
                ' message gives the item count and the last rejected status, so four rejected
                ' items report "4 unavailable instances".
                If instances.Count = 0 Then Errors.Add($"{entry.Key}: {count} unavailable instances; 0x{issue:X8}")
            Finally
                Marshal.FreeHGlobal(buffer)
            End Try
        Next

        _collected = True
        Return values
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the query also releases the counters added to it; the zero reset makes a second
        ' Dispose do nothing.
        If _query <> IntPtr.Zero Then
            PdhCloseQuery(_query)
            _query = IntPtr.Zero
        End If
    End Sub
End Class
