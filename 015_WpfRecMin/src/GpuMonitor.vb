' Builds one snapshot per call of every hardware GPU by combining DXGI adapter enumeration with
' performance counter values and NVIDIA sensor data. Sample walks the DXGI adapters, gives each a
' LUID-based Id, reads its driver version and this process's local memory budget, then calls
' Populate. Populate matches counter instance names to that Id, sums memory, groups per-process
' rows by pid and derives utilization from per-engine totals. Failures become strings in
' Diagnostics instead of exceptions. The sampler owns the counter reader, and Dispose releases it.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports SharpDX.DXGI

Public Class GpuAdapterReading
    Public Property Index As Integer
    Public Property Id As String
    Public Property Name As String
    Public Property VendorId As Integer
    Public Property DeviceId As Integer
    Public Property DedicatedTotal As Double
    Public Property SharedLimit As Double
    Public Property DedicatedUsed As Double?
    Public Property SharedUsed As Double?
    Public Property Utilization As Double?
    Public Property ProcessUsage As Double?
    Public Property ProcessBudget As Double?
    Public Property Temperature As Double?
    Public Property Power As Double?
    Public Property PowerLimit As Double?
    Public Property Driver As String
    ''' <summary>
    ''' Keyed by the phys_…_eng_…_engtype_ tail of counter instance names, with values summed over
    ''' all processes.
    ''' </summary>
    Public Property Engines As New Dictionary(Of String, Double)
    Public Property Processes As New List(Of GpuProcessReading)
    Public ReadOnly Property DisplayName As String
        Get
            Return "GPU " & Index & " · " & Name
        End Get
    End Property
End Class

Public Class GpuProcessReading
    Public Property Pid As Integer
    Public Property Name As String
    Public Property IsCurrent As Boolean
    Public Property Dedicated As Double?
    Public Property [Shared] As Double?
    Public Property Utilization As Double?
End Class

Public Class GpuMonitorSnapshot
    Public Property Time As DateTimeOffset = DateTimeOffset.Now
    Public Property Adapters As New List(Of GpuAdapterReading)
    Public Property Diagnostics As New List(Of String)
End Class

''' <summary>
''' Reuses one counter reader across samples, while the process-name cache lasts only for a single
''' Sample call.
''' </summary>
Public NotInheritable Class GpuMonitorSampler
    Implements IDisposable

    Private ReadOnly _counters As New GpuPerformanceCounters()
    Private ReadOnly _processNames As New Dictionary(Of Integer, String)()

    Public Function Sample() As GpuMonitorSnapshot
        Dim snapshot As New GpuMonitorSnapshot()
        ' Counters are read once per sample and shared by every adapter's Populate call.
        Dim counters = _counters.Read()
        snapshot.Diagnostics.AddRange(_counters.Errors)

        Try
            Using factory As New Factory1()
                For Each adapter In factory.Adapters1
                    Using adapter
                        Dim description = adapter.Description1
                        ' Software adapters are skipped before Index is assigned, so indexes stay
                        ' consecutive over the kept adapters.
                        If (description.Flags And AdapterFlags.Software) <> 0 Then Continue For
                        ' Bytes 4-7 of the LUID become the high part and bytes 0-3 the low part,
                        ' each as 8 hex digits. For example, high 0 and low 0x13D68 give
                        ' luid_0x00000000_0x00013d68, the same form AdapterKey produces.
                        Dim luid = BitConverter.GetBytes(description.Luid)
                        Dim reading As New GpuAdapterReading With {
                            .Index = snapshot.Adapters.Count,
                            .Id = "luid_0x" & BitConverter.ToUInt32(luid, 4).ToString("x8") & "_0x" & BitConverter.ToUInt32(luid, 0).ToString("x8"),
                            .Name = description.Description.Trim(),
                            .VendorId = description.VendorId,
                            .DeviceId = description.DeviceId,
                            .DedicatedTotal = CLng(description.DedicatedVideoMemory),
                            .SharedLimit = CLng(description.SharedSystemMemory)
                        }
                        ' The probe type's GUID goes to the adapter's interface-support check,
                        ' which reports the driver version as one 64-bit value. Its four 16-bit
                        ' words, highest first, become the dotted string. When the check fails,
                        ' Driver stays Nothing.
                        Dim driverVersion As Long
                        If adapter.IsInterfaceSupported(GetType(Direct3D10DriverProbe), driverVersion) Then
                            Dim driverBytes = BitConverter.GetBytes(driverVersion)
                            reading.Driver = String.Join(".", {
                                BitConverter.ToUInt16(driverBytes, 6),
                                BitConverter.ToUInt16(driverBytes, 4),
                                BitConverter.ToUInt16(driverBytes, 2),
                                BitConverter.ToUInt16(driverBytes, 0)
                            }.Select(Function(part) part.ToString(CultureInfo.InvariantCulture)))
                        End If
                        ' This memory info covers only the calling process on node 0, local
                        ' segment group. If the interface is unavailable, a diagnostic is added
                        ' but the rest of the reading is kept.
                        Try
                            Using adapter3 = adapter.QueryInterface(Of Adapter3)()
                                Dim memoryInfo = adapter3.QueryVideoMemoryInfo(0, MemorySegmentGroup.Local)
                                reading.ProcessUsage = memoryInfo.CurrentUsage
                                reading.ProcessBudget = memoryInfo.Budget
                            End Using
                        Catch ex As SharpDX.SharpDXException
                            snapshot.Diagnostics.Add(reading.Name & " DXGI: " & ex.ResultCode.ToString())
                        End Try
                        ' This must run after Id is set, because every counter entry is matched
                        ' against it.
                        Populate(reading, counters)
                        snapshot.Adapters.Add(reading)
                    End Using
                Next
            End Using
        Catch ex As SharpDX.SharpDXException
            snapshot.Diagnostics.Add("DXGI: " & ex.Message)
        End Try

        NvidiaGpuSensors.Populate(snapshot.Adapters)
        ' Clearing here limits the name cache to one sample, so a reused pid is looked up again
        ' next time.
        _processNames.Clear()
        Return snapshot
    End Function


    ''' <summary>
    ''' Normalizes a sampler adapter key such as "luid_0x00000000_0x00013d68_phys_0"
    ''' without depending on localized adapter descriptions.
    ''' </summary>
    Public Shared Function AdapterKey(instance As String) As String
        ' Any text containing the pattern is accepted, case-insensitively, and both parts are
        ' re-padded to 8 lowercase digits. For example, LUID_0x0_0x13D68_phys_0 becomes
        ' luid_0x00000000_0x00013d68. Text without the pattern, or with a part above 32 bits,
        ' yields Nothing.
        Dim match = Regex.Match(instance, "luid_0x([0-9a-f]+)_0x([0-9a-f]+)", RegexOptions.IgnoreCase)
        If Not match.Success Then Return Nothing
        Dim high As UInt32, low As UInt32
        If Not UInt32.TryParse(match.Groups(1).Value, NumberStyles.HexNumber, CultureInfo.InvariantCulture, high) _
           OrElse Not UInt32.TryParse(match.Groups(2).Value, NumberStyles.HexNumber, CultureInfo.InvariantCulture, low) _
           Then Return Nothing
        Return "luid_0x" & high.ToString("x8") & "_0x" & low.ToString("x8")
    End Function

    ''' <summary>Fills adapter metrics and process rows from counter samples.</summary>
    Public Sub Populate(adapter As GpuAdapterReading, counters As Dictionary(Of String, Dictionary(Of String, Double)))
        ' Nothing, rather than 0, means the counter is absent or has no instance for this adapter.
        adapter.DedicatedUsed = SumMemory(counters, "Dedicated", adapter.Id)
        adapter.SharedUsed = SumMemory(counters, "Shared", adapter.Id)

        Dim processes As New Dictionary(Of Integer, GpuProcessReading)
        Dim engines As New Dictionary(Of Integer, Dictionary(Of String, Double))
        For Each metric In {"ProcessDedicated", "ProcessShared", "Engines"}
            If Not counters.ContainsKey(metric) Then Continue For
            For Each entry In counters(metric)
                ' A key without a LUID gives Nothing, which never equals an Id, so it is skipped
                ' too.
                If AdapterKey(entry.Key) <> adapter.Id Then Continue For
                ' The pid must start the key or follow an underscore. Keys without a pid, or with
                ' one too large for Integer, are dropped.
                Dim pidMatch = Regex.Match(entry.Key, "(?:^|_)pid_(\d+)", RegexOptions.IgnoreCase)
                Dim pid As Integer
                If Not pidMatch.Success OrElse Not Integer.TryParse(pidMatch.Groups(1).Value, pid) Then Continue For
                If Not processes.ContainsKey(pid) Then
                    ' A row is created the first time a pid appears in any metric, so a process
                    ' seen only in Engines keeps Dedicated and Shared as Nothing.
                    processes.Add(pid, New GpuProcessReading With {.Pid = pid, .Name = ProcessName(pid), .IsCurrent = pid = Process.GetCurrentProcess().Id})
                End If
                Dim processReading = processes(pid)
                If metric = "ProcessDedicated" Then
                    processReading.Dedicated = If(processReading.Dedicated, 0R) + entry.Value
                ElseIf metric = "ProcessShared" Then
                    processReading.Shared = If(processReading.Shared, 0R) + entry.Value
                Else
                    ' An Engines entry without this shape adds no utilization, but it has already
                    ' created the process row.
                    Dim engine = Regex.Match(entry.Key, "phys_\d+_eng_\d+_engtype_.+", RegexOptions.IgnoreCase).Value
                    If engine.Length > 0 Then
                        If Not engines.ContainsKey(pid) Then engines.Add(pid, New Dictionary(Of String, Double))
                        AddEngine(engines(pid), engine, entry.Value)
                        AddEngine(adapter.Engines, engine, entry.Value)
                    End If
                End If
            Next
        Next

        If adapter.Engines.Count > 0 Then
            ' Utilization is the busiest engine, not an average: engines at 30 and 85 give 85,
            ' which is then passed to Clamp with bounds 0 and 100.
            adapter.Utilization = Clamp(adapter.Engines.Values.Max(), 0R, 100R)
        End If
        For Each processEngine In engines
            processes(processEngine.Key).Utilization = Clamp(processEngine.Value.Values.Max(), 0R, 100R)
        Next
        ' Missing values sort as 0, so rows without dedicated memory fall below those with any.
        adapter.Processes = processes.Values.
            OrderByDescending(Function(processRow) processRow.Dedicated.GetValueOrDefault()).
            ThenByDescending(Function(processRow) processRow.Utilization.GetValueOrDefault()).
            ToList()
    End Sub

    Private Shared Sub AddEngine(values As Dictionary(Of String, Double), key As String, value As Double)
        If Not values.ContainsKey(key) Then values(key) = 0R
        values(key) += value
    End Sub

    Private Shared Function SumMemory(counters As Dictionary(Of String, Dictionary(Of String, Double)), metric As String, id As String) As Double?
        If Not counters.ContainsKey(metric) Then Return Nothing
        Dim values = counters(metric).Where(Function(entry) AdapterKey(entry.Key) = id).ToArray()
        If values.Length = 0 Then Return Nothing
        Return values.Sum(Function(entry) entry.Value)
    End Function
    ''' <summary>
    ''' Falls back to "PID n" when the process is gone or cannot be queried. The fallback is cached
    ''' as well, so a failed lookup is not retried within the same sample.
    ''' </summary>
    Private Function ProcessName(pid As Integer) As String
        If _processNames.ContainsKey(pid) Then Return _processNames(pid)
        Dim name = "PID " & pid
        Try
            Using runningProcess = Process.GetProcessById(pid)
                name = runningProcess.ProcessName
            End Using
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        Catch ex As Win32Exception
        End Try
        _processNames(pid) = name
        Return name
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _counters.Dispose()
    End Sub

    ''' <summary>
    ''' Exists only to supply the GUID for the interface-support check in Sample.
    ''' </summary>
    <Guid("9b7e4c0f-342c-4106-a19f-4f2704f689f0")>
    Private Class Direct3D10DriverProbe
    End Class
End Class
