' Fills temperature, power draw, power limit and driver version on adapter readings from
' nvidia-smi output, matched to adapters by name. Populate does nothing unless some adapter has
' vendor ID 10DE, and it reuses the rows cached in the shared fields until they are more than 10
' seconds old. ReadRows looks for the tool in the system directory, then under Program Files, and
' runs it with a 3-second limit. It keeps only five-field CSV lines and returns an empty list when
' the tool is absent, times out, exits non-zero or throws one of the caught errors.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

''' <summary>Reads NVIDIA-SMI telemetry.</summary>
Friend NotInheritable Class NvidiaGpuSensors
    ''' <summary>
    ''' Starts at MinValue so the first Populate call always reads fresh rows.
    ''' </summary>
    Private Shared _lastRead As Date = Date.MinValue
    Private Shared _rows As New List(Of String())

    Public Shared Sub Populate(adapters As IList(Of GpuAdapterReading))
        If Not adapters.Any(Function(a) a.VendorId = &H10DE) Then Return
        ' Refresh at most every 10 s.
        If Date.UtcNow - _lastRead > TimeSpan.FromSeconds(10) Then
            _lastRead = Date.UtcNow : _rows = ReadRows()
        End If
        For Each adapter In adapters
            Dim matches = _rows.Where(Function(candidate) String.Equals(candidate(0), adapter.Name, StringComparison.OrdinalIgnoreCase)).ToArray()
            ' A row is applied only when exactly one row and exactly one adapter share the name;
            ' two identical cards, for example, are both left unset.
            If matches.Length <> 1 OrElse Enumerable.Count(adapters, Function(a) a.Name = adapter.Name) <> 1 Then Continue For
            Dim row = matches(0)
            adapter.Temperature = Number(row(1)) : adapter.Power = Number(row(2))
            adapter.PowerLimit = Number(row(3)) : adapter.Driver = row(4)
        Next
    End Sub

    Private Shared Function Number(value As String) As Double?
        Dim parsed As Double
        ' Nothing is returned for text that does not parse, non-finite values and negatives, so a
        ' non-numeric field clears the reading instead of failing.
        Return If(Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, parsed) AndAlso IsFinite(parsed) AndAlso parsed >= 0, New Double?(parsed), Nothing)
    End Function

    Private Shared Function ReadRows() As List(Of String())
        Dim rows As New List(Of String())
        Dim toolPath = {Path.Combine(Environment.SystemDirectory, "nvidia-smi.exe"),
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "NVIDIA Corporation", "NVSMI", "nvidia-smi.exe")}.FirstOrDefault(Function(candidatePath) File.Exists(candidatePath))
        If toolPath Is Nothing Then Return rows
        Try
            Dim startInfo As New ProcessStartInfo(toolPath) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            startInfo.Arguments = "--query-gpu=name,temperature.gpu,power.draw,power.limit,driver_version --format=csv,noheader,nounits"
            Using p As Process = Process.Start(startInfo)
                ' Both streams are drained asynchronously before waiting, so a full output pipe
                ' cannot stall the process until the timeout.
                Dim stdout = p.StandardOutput.ReadToEndAsync()
                p.StandardError.ReadToEndAsync()
                If Not p.WaitForExit(3000) Then p.Kill() : Return rows
                If p.ExitCode <> 0 Then Return rows
                For Each line In stdout.GetAwaiter().GetResult().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim values = line.Split(","c).Select(Function(field) field.Trim()).ToArray()
                    If values.Length = 5 Then rows.Add(values)
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is Win32Exception OrElse TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is UnauthorizedAccessException
            Trace.TraceInformation("GPU sensors unavailable: " & ex.Message)
        End Try
        Return rows
    End Function
End Class
