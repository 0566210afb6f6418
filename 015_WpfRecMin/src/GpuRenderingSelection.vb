' Chooses the GPU that the Helix toolkit renders on and keeps the outcome in shared state.
' CreateEffectsManager enumerates DXGI adapters and ranks the hardware ones by dedicated memory.
' It tries each in turn and keeps the first one whose index maps to the same LUID in Direct3D9Ex
' and whose created device really sits on that adapter. If no candidate works it falls back to the
' toolkit's default manager. Current, Preferred and FailureDetails expose the result, which
' StatusText and MonitorId turn into text.
Imports HelixToolkit.SharpDX
Imports SharpDX
Imports SharpDX.DXGI
Imports SharpDX.Direct3D9

''' <summary>
''' Snapshot of one adapter. Index is its position in the enumeration that produced it, and Id is
''' its LUID, which the code compares to decide whether two records are the same GPU.
''' </summary>
Public Class GpuRenderingAdapter
    Public Property Index As Integer
    Public Property Name As String
    Public Property Id As Long
    Public Property DedicatedBytes As Double
    Public Property IsSoftware As Boolean
    Public Property HasAttachedDisplay As Boolean
End Class

Public NotInheritable Class GpuRenderingSelection
    ''' <summary>
    ''' Every CreateEffectsManager call overwrites these, and the properties below read them.
    ''' </summary>
    Private Shared _current As GpuRenderingAdapter
    Private Shared _preferred As GpuRenderingAdapter
    Private Shared _failureDetails As String = ""

    Public Shared ReadOnly Property Current As GpuRenderingAdapter
        Get
            Return _current
        End Get
    End Property

    Public Shared ReadOnly Property Preferred As GpuRenderingAdapter
        Get
            Return _preferred
        End Get
    End Property

    Public Shared ReadOnly Property FailureDetails As String
        Get
            Return _failureDetails
        End Get
    End Property

    Public Shared ReadOnly Property UsedFallback As Boolean
        Get
            ' AndAlso binds tighter than OrElse. A software renderer always counts as fallback;
            ' otherwise the LUIDs of Current and Preferred are compared, but only when a preferred
            ' adapter exists.
            Return Current IsNot Nothing AndAlso (Current.IsSoftware OrElse Preferred IsNot Nothing AndAlso Current.Id <> Preferred.Id)
        End Get
    End Property

    ''' <summary>
    ''' Drops software adapters, then sorts by dedicated memory descending, with enumeration index
    ''' breaking ties. For example, indices 0 (1 GB), 1 (4 GB) and 2 (4 GB) rank as 1, 2, 0.
    ''' </summary>
    Public Shared Function Rank(adapters As IEnumerable(Of GpuRenderingAdapter)) As List(Of GpuRenderingAdapter)
        Return adapters.
            Where(Function(a) Not a.IsSoftware).
            OrderByDescending(Function(a) a.DedicatedBytes).
            ThenBy(Function(a) a.Index).
            ToList()
    End Function

    Public Shared Function CreateEffectsManager() As DefaultEffectsManager
        ' Reset first so that no result from an earlier call stays visible during or after this
        ' one.
        _current = Nothing
        _preferred = Nothing
        _failureDetails = ""

        Dim failures As New List(Of String)
        Dim adapters As New List(Of GpuRenderingAdapter)

        ' An enumeration error is recorded, and selection continues with whatever adapters were
        ' read before it, possibly none.
        Try
            Using dxgiFactory As New Factory1()
                Dim nativeAdapters = dxgiFactory.Adapters1

                For index = 0 To nativeAdapters.Length - 1
                    Using nativeAdapter As Adapter1 = nativeAdapters(index)
                        Dim info = nativeAdapter.Description1

                        adapters.Add(New GpuRenderingAdapter With {
                            .Index = index,
                            .Name = info.Description.Trim(),
                            .Id = info.Luid,
                            .DedicatedBytes = CLng(info.DedicatedVideoMemory),
                            .IsSoftware = (info.Flags And AdapterFlags.Software) <> 0,
                            .HasAttachedDisplay = DirectCast(nativeAdapter, SharpDX.DXGI.Adapter).GetOutputCount() > 0})
                    End Using
                Next
            End Using

        Catch ex As SharpDXException
            failures.Add(ex.Message)
        End Try

        adapters = Rank(adapters)
        ' Preferred is the top-ranked adapter whether or not it turns out to be usable.
        _preferred = adapters.FirstOrDefault

        For Each candidate In adapters
            ' The DXGI index is reused for Direct3D9Ex, so the candidate is skipped unless that
            ' index holds the same LUID there.
            If Not CanPresentInWpf(candidate) Then
                failures.Add($"{candidate.Name}: incompatible WPF/D3D9 presentation path.")
                Continue For
            End If

            Dim manager As DefaultEffectsManager = Nothing

            Try
                manager = New DefaultEffectsManager(candidate.Index)
                Dim actual = ReadActualAdapter(manager)
                ' Creating by index is checked rather than trusted. A LUID mismatch becomes an
                ' exception so that the same catch disposes the manager and moves to the next
                ' candidate.
                If actual.Id <> candidate.Id Then Throw New InvalidOperationException("The rendering adapter differs from the requested adapter.")
                _current = actual
                _failureDetails = String.Join(Environment.NewLine, failures)
                Return manager

            Catch ex As Exception When TypeOf ex Is SharpDXException OrElse TypeOf ex Is PlatformNotSupportedException OrElse TypeOf ex Is InvalidOperationException
                ' manager is still Nothing when the constructor itself threw.
                manager?.Dispose()
                failures.Add($"{candidate.Name}: {ex.Message}")
            End Try
        Next

        ' Reached when no ranked adapter worked or none was enumerated. Preferred may still be
        ' set, so UsedFallback reports this case when the LUIDs differ or the device is software.
        Dim fallback As New DefaultEffectsManager()
        Try
            _current = ReadActualAdapter(fallback)
            _failureDetails = String.Join(Environment.NewLine, failures)
            Return fallback

        Catch
            ' Disposed before rethrowing, and _current stays Nothing.
            fallback.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns False for Nothing, a software adapter, an index outside the Direct3D9Ex adapter
    ''' range, a LUID mismatch, or a SharpDX error while creating Direct3D9Ex.
    ''' </summary>
    Public Shared Function CanPresentInWpf(adapter As GpuRenderingAdapter) As Boolean
        If adapter Is Nothing OrElse adapter.IsSoftware Then Return False

        Try
            Using d3d As New Direct3DEx()
                Return adapter.Index >= 0 AndAlso adapter.Index < d3d.AdapterCount AndAlso d3d.GetAdapterLuid(adapter.Index) = adapter.Id
            End Using

        Catch ex As SharpDXException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the adapter behind the manager's device through its DXGI interface. This description
    ''' carries no flags, so software is recognised by one fixed vendor and device ID pair, and
    ''' HasAttachedDisplay is left False.
    ''' </summary>
    Public Shared Function ReadActualAdapter(manager As DefaultEffectsManager) As GpuRenderingAdapter
        Using dxgiDevice = DirectCast(manager.Device, ComObject).QueryInterface(Of SharpDX.DXGI.Device)()
            Using dxgiAdapter = dxgiDevice.Adapter
                Dim info = dxgiAdapter.Description

                Return New GpuRenderingAdapter With {
                    .Index = manager.AdapterIndex,
                    .Name = info.Description.Trim(),
                    .Id = info.Luid,
                    .DedicatedBytes = CLng(info.DedicatedVideoMemory),
                    .IsSoftware = info.VendorId = &H1414 AndAlso info.DeviceId = &H8C}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Splits the 64-bit LUID into its high and low 32-bit halves as eight-digit lowercase hex. On
    ''' a little-endian machine, an Id of &amp;H100002A3B yields luid_0x00000001_0x00002a3b.
    ''' </summary>
    Public Shared Function MonitorId(adapter As GpuRenderingAdapter) As String
        If adapter Is Nothing Then Return Nothing

        Dim luidBytes = BitConverter.GetBytes(adapter.Id)
        Return "luid_0x" & BitConverter.ToUInt32(luidBytes, 4).ToString("x8") & "_0x" & BitConverter.ToUInt32(luidBytes, 0).ToString("x8")
    End Function

    Public Shared Function StatusText() As String
        ' Before any selection only the pending text is returned. After selection a fallback line
        ' is appended when UsedFallback holds, with a dash when there is no preferred adapter.
        If Current Is Nothing Then Return GpuMonitorWindow.T("RendererPending")

        Dim result = GpuMonitorWindow.T(
            "Renderer",
            Current.Name,
            MemoryMonitorWindow.GiB(CLng(Current.DedicatedBytes)))

        If UsedFallback Then result &= Environment.NewLine & GpuMonitorWindow.T("RendererFallback", If(Preferred?.Name, "—"))

        Return result
    End Function
End Class
