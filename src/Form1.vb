' Watches a Windows host that runs a VirtualBox guest. On each timer tick it pings the guest, the
' router and an external address, fetches the guest's web page, and samples CPU, RAM, free disk
' and the VirtualBox processes, then writes to the text box and a timestamped log file. While
' everything is fine it stays quiet apart from a heartbeat every 30 minutes; once the guest stops
' answering it logs alerts, repeated status lines and periodic deep diagnostics. Deep diagnostics
' run on a worker thread and gather VBoxManage state, top processes, adapter and power details,
' recent event log errors and the tail of VBox.log. Settings are read once from an INI file at
' load, network change events are diffed under a lock, and the IsChecking flag stops startup
' diagnostics and ticks from overlapping.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' One form holds all monitor state. Timer1_Tick and the network change handlers read and update
''' these fields, and every visible or written line goes through Log.
''' </summary>
Public Class Form1

    ' ====================================================
    ' DYNAMIC CONFIGURATION (loaded from config.ini)
    ' ====================================================
    Dim VmName As String = "HomeAssistant 2026"
    ''' <summary>
    ''' Defaults used when config.ini has no usable value for a key. When the file is missing,
    ''' SaveDefaultConfigIni writes these same values out as the starting config.
    ''' </summary>
    Dim VmFolder As String = "C:\Users\User\VirtualBox VMs\HomeAssistant 2026"
    Dim VBoxManagePath As String = "C:\Program Files\Oracle\VirtualBox\VBoxManage.exe"
    Dim LogFolder As String = "C:\DraroFen\NetworkMonitor"
    Dim HaIpAddress As String = "192.168.1.72"
    Dim HaWebUrl As String = "http://192.168.1.72"
    Dim RouterIpAddress As String = "192.168.1.1"
    Dim ExternalDnsIp As String = "8.8.8.8"
    ''' <summary>
    ''' Compared with &gt;=, so a reading of exactly 92.0 already counts as a high-CPU tick.
    ''' </summary>
    Dim CpuWarningThreshold As Double = 92.0
    ''' <summary>
    ''' Number of high-CPU ticks in a row needed before a warning is logged. The INI parser only
    ''' accepts values above zero.
    ''' </summary>
    Dim CpuConsecutiveHitsRequired As Integer = 3
    Dim MinFreeDiskSpaceGB As Double = 10.0
    ''' <summary>
    ''' Tick period in milliseconds. The INI parser rejects values below 1000 and keeps this default
    ''' instead.
    ''' </summary>
    Dim TimerIntervalMs As Integer = 10000
    ''' <summary>
    ''' Stays empty until Form1_Load builds the file name, and Log skips the file write while it is
    ''' empty.
    ''' </summary>
    Dim LogFile As String = ""
    ''' <summary>
    ''' Fixed rather than read from the INI, so config.ini and README.txt are always looked up in
    ''' the same place, even when LogFolder points elsewhere.
    ''' </summary>
    ReadOnly BaseAppFolder As String = "C:\DraroFen\NetworkMonitor"
    ReadOnly IniFilePath As String = Path.Combine(BaseAppFolder, "config.ini")
    ' ====================================================

    Private CpuCounter As PerformanceCounter
    ''' <summary>
    ''' A single client shared by every instance, built once in the shared constructor and reused
    ''' for each web check.
    ''' </summary>
    Private Shared ReadOnly HttpClient As HttpClient

    ''' <summary>
    ''' True while a check or diagnostic run is in progress. Timer1_Tick returns at once when it is
    ''' set, so an awaited tick never overlaps the next one.
    ''' </summary>
    Private IsChecking As Boolean = False
    ''' <summary>
    ''' Tells a first failure, which logs the alert banner, apart from a failure that continues,
    ''' which only logs throttled status lines.
    ''' </summary>
    Private IsInErrorState As Boolean = False
    ''' <summary>
    ''' MinValue makes every elapsed-time comparison true until a real time is stored. Form1_Load
    ''' sets the heartbeat and diagnostic times after the startup diagnostics.
    ''' </summary>
    Private LastHeartbeatTime As DateTime = DateTime.MinValue
    Private LastDeepDiagnosticTime As DateTime = DateTime.MinValue
    Private LastErrorStatusLogTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Latch so the low-disk warning is logged once per dip below the threshold, not on every tick.
    ''' </summary>
    Private LowDiskWarningLogged As Boolean = False

    ''' <summary>
    ''' Adapter name mapped to its formatted status string. NetworkAddressChanged replaces it with
    ''' each new capture so the next event has something to diff against.
    ''' </summary>
    Private LastNetworkSnapshot As New Dictionary(Of String, String)
    ''' <summary>
    ''' NetworkChange events can arrive on background threads. This lock makes a capture, its
    ''' comparison and the replacement of LastNetworkSnapshot happen as one step.
    ''' </summary>
    Private ReadOnly NetLock As New Object()

    ''' <summary>
    ''' Per-tick CPU and successful HA ping times. BuildIntervalStats summarises them, and they are
    ''' cleared at each heartbeat.
    ''' </summary>
    Private CpuSamples As New List(Of Double)()
    Private HaPingSamples As New List(Of Long)()

    ''' <summary>
    ''' Cumulative processor time per process ID from the previous sample, plus the time of that
    ''' sample. GetProcessSummaries turns the difference into a percentage.
    ''' </summary>
    Private PrevProcessCpuTimes As New Dictionary(Of Integer, TimeSpan)()
    Private PrevCpuSampleTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Count of high-CPU ticks in a row. IsInHighCpuState records that the sustained warning has
    ''' already fired.
    ''' </summary>
    Private HighCpuStreak As Integer = 0
    Private IsInHighCpuState As Boolean = False
    Private LastHighCpuLogTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Serialises appends to the log file so two lines are never written into the file at the same
    ''' moment.
    ''' </summary>
    Private ReadOnly FileLock As New Object()

    ''' <summary>
    ''' Runs once before the type is first used, so the shared HttpClient exists before any form
    ''' calls CheckHaWebAsync.
    ''' </summary>
    Shared Sub New()
        Dim handler As New HttpClientHandler With {
            .ServerCertificateCustomValidationCallback =
                Function(sender, cert, chain, sslPolicyErrors) True
        }
        ' A request that runs past 4 seconds surfaces as TaskCanceledException, which
        ' CheckHaWebAsync reports as an HTTP timeout.
        HttpClient = New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(4)
        }
    End Sub

    ''' <summary>
    ''' One tick's results. Being a structure, it is copied on return from Task.Run, and
    ''' GatherBasicMetricsAsync fills the web fields on its own copy.
    ''' </summary>
    Private Structure MetricSnapshot
        Public TimeStamp As String
        Public HaPing As String
        ''' <summary>
        ''' Holds -1 when the ping failed, so Timer1_Tick adds only values of zero or more to
        ''' HaPingSamples.
        ''' </summary>
        Public HaPingMs As Long
        Public HaWebOk As Boolean
        Public HaWebStatus As String
        Public RouterPing As String
        Public ExternalDnsPing As String
        Public NetworkAvailable As String
        Public CPU As Double
        Public RAM As Double
        ''' <summary>
        ''' Holds -1 when the drive could not be read (see GetFreeDiskSpaceGB).
        ''' </summary>
        Public FreeDiskGB As Double
        Public VirtualBoxVM As String
        Public VBoxHeadless As String
        Public VBoxSVC As String
        Public TopCpuSummary As String
        Public TopRamSummary As String
    End Structure

    ' ====================================================
    ' INI CONFIG HANDLING
    ' ====================================================

    Private Sub LoadOrCreateConfigIni()
        ' With no file present, the defaults are written out and stay in effect for this run.
        If Not File.Exists(IniFilePath) Then
            SaveDefaultConfigIni()
            Return
        End If

        ' Any read failure is swallowed, which keeps the defaults and whatever keys were parsed
        ' before the error.
        Try
            Dim allLines() As String = File.ReadAllLines(IniFilePath, Encoding.UTF8)
            For Each Line As String In allLines
                Dim trimmed As String = Line.Trim()
                ' Blank lines, ';' or '#' comments and section headers are skipped. Sections are
                ' therefore ignored, and a key is honoured in any section.
                If String.IsNullOrEmpty(trimmed) OrElse trimmed.StartsWith(";") OrElse trimmed.StartsWith("#") OrElse trimmed.StartsWith("[") Then
                    Continue For
                End If

                Dim eqIndex As Integer = trimmed.IndexOf("="c)
                ' A result of -1 (no '=') or 0 (line starts with '=') means there is no key, so
                ' the line is skipped.
                If eqIndex <= 0 Then Continue For

                Dim key As String = trimmed.Substring(0, eqIndex).Trim()
                Dim value As String = trimmed.Substring(eqIndex + 1).Trim()

                ' Keys match without regard to case, and unknown keys are ignored. If a key
                ' appears twice, the later line wins because it is applied last.
                Select Case key.ToLowerInvariant()
                    Case "vmname" : If Not String.IsNullOrEmpty(value) Then VmName = value
                    Case "vmfolder" : If Not String.IsNullOrEmpty(value) Then VmFolder = value
                    Case "vboxmanagepath" : If Not String.IsNullOrEmpty(value) Then VBoxManagePath = value
                    Case "logfolder" : If Not String.IsNullOrEmpty(value) Then LogFolder = value
                    Case "haipaddress" : If Not String.IsNullOrEmpty(value) Then HaIpAddress = value
                    Case "haweburl" : If Not String.IsNullOrEmpty(value) Then HaWebUrl = value
                    Case "routeripaddress" : If Not String.IsNullOrEmpty(value) Then RouterIpAddress = value
                    Case "externaldnsip" : If Not String.IsNullOrEmpty(value) Then ExternalDnsIp = value
                    ' A comma is turned into a point before invariant parsing, so "92,5" is read
                    ' as 92.5. Text that does not parse leaves the default in place.
                    Case "cpuwarningthreshold" : Dim t As Double : If Double.TryParse(value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, t) Then CpuWarningThreshold = t
                    Case "cpuconsecutivehitsrequired" : Dim t As Integer : If Integer.TryParse(value, t) AndAlso t > 0 Then CpuConsecutiveHitsRequired = t
                    Case "minfreediskspacegb" : Dim t As Double : If Double.TryParse(value.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, t) Then MinFreeDiskSpaceGB = t
                    ' Values under one second are rejected, so a typo such as 10 cannot make the
                    ' timer fire many times a second.
                    Case "timerintervalms" : Dim t As Integer : If Integer.TryParse(value, t) AndAlso t >= 1000 Then TimerIntervalMs = t
                End Select
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current field values. It is only called before any parsing, so these are still
    ''' the built-in defaults.
    ''' </summary>
    Private Sub SaveDefaultConfigIni()
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine("; ====================================================")
            sb.AppendLine("; HA Network Monitor - Configuration File (config.ini)")
            sb.AppendLine("; Edit the values below to match your setup.")
            sb.AppendLine("; ====================================================")
            sb.AppendLine()
            sb.AppendLine("[VirtualBox]")
            sb.AppendLine($"VmName={VmName}")
            sb.AppendLine($"VmFolder={VmFolder}")
            sb.AppendLine($"VBoxManagePath={VBoxManagePath}")
            sb.AppendLine()
            sb.AppendLine("[Network]")
            sb.AppendLine($"HaIpAddress={HaIpAddress}")
            sb.AppendLine($"HaWebUrl={HaWebUrl}")
            sb.AppendLine($"RouterIpAddress={RouterIpAddress}")
            sb.AppendLine($"ExternalDnsIp={ExternalDnsIp}")
            sb.AppendLine()
            sb.AppendLine("[Monitoring]")
            sb.AppendLine($"LogFolder={LogFolder}")
            sb.AppendLine($"TimerIntervalMs={TimerIntervalMs}")
            ' Invariant culture writes doubles with a '.', which the loader reads back without
            ' change on any system locale.
            sb.AppendLine($"CpuWarningThreshold={CpuWarningThreshold.ToString(Globalization.CultureInfo.InvariantCulture)}")
            sb.AppendLine($"CpuConsecutiveHitsRequired={CpuConsecutiveHitsRequired}")
            sb.AppendLine($"MinFreeDiskSpaceGB={MinFreeDiskSpaceGB.ToString(Globalization.CultureInfo.InvariantCulture)}")

            ' A failed write is swallowed. The defaults stay in memory, and the next start tries
            ' to create the file again.
            File.WriteAllText(IniFilePath, sb.ToString(), Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies a README.txt embedded in the assembly to the app folder once, and never overwrites an
    ''' existing copy.
    ''' </summary>
    Private Sub ExtractEmbeddedReadme()
        Dim readmePath As String = Path.Combine(BaseAppFolder, "README.txt")
        If File.Exists(readmePath) Then Return

        Try
            Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
            Dim resourceNames() As String = asm.GetManifestResourceNames()
            ' The resource is matched by suffix because manifest resource names carry a namespace
            ' prefix ahead of the file name.
            Dim targetName As String = resourceNames.FirstOrDefault(Function(n) n.EndsWith("README.txt", StringComparison.OrdinalIgnoreCase))
            If targetName IsNot Nothing Then
                Using stream = asm.GetManifestResourceStream(targetName)
                    Using reader As New StreamReader(stream, Encoding.UTF8)
                        File.WriteAllText(readmePath, reader.ReadToEnd(), Encoding.UTF8)
                    End Using
                End Using
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Summarises the samples since the last heartbeat. For example, CPU samples 10, 20 and 30 give
    ''' "Min=10.0% / Avg=20.0% / Max=30.0%". Only successful pings feed the HA ping figures, so
    ''' "None" means every ping in the interval failed.
    ''' </summary>
    Private Function BuildIntervalStats() As String
        If CpuSamples.Count = 0 Then Return "No data"

        Dim minCpu As Double = CpuSamples.Min()
        Dim avgCpu As Double = CpuSamples.Average()
        Dim maxCpu As Double = CpuSamples.Max()

        Dim haPingStats As String = "None"
        If HaPingSamples.Count > 0 Then
            haPingStats = $"Min={HaPingSamples.Min()}ms, Avg={HaPingSamples.Average():0.0}ms, Max={HaPingSamples.Max()}ms"
        End If

        Return $"CPU: Min={minCpu:0.0}% / Avg={avgCpu:0.0}% / Max={maxCpu:0.0}% | HA Ping: {haPingStats} | Uptime: {GetSystemUptime()}"
    End Function

    ''' <summary>
    ''' Only called while HA is healthy. With 3 hits required and a 10 s timer, readings of 95, 96
    ''' and 97 log the sustained warning on the third tick. Later high ticks log "continues" at most
    ''' once per 30 s, and one normal tick resets the streak, logging "normalized" only if the
    ''' warning had fired.
    ''' </summary>
    Private Sub HandleHighCpuLogic(Status As MetricSnapshot, IsHighCpu As Boolean)
        If IsHighCpu Then
            HighCpuStreak += 1
            If HighCpuStreak >= CpuConsecutiveHitsRequired Then
                If Not IsInHighCpuState Then
                    IsInHighCpuState = True
                    LastHighCpuLogTime = DateTime.Now
                    Log($"{Status.TimeStamp} | WARNING (Sustained high CPU) | " & FormatStatusLine(Status))
                    Log("   Top CPU processes: " & Status.TopCpuSummary)
                    Log("   Top RAM processes: " & Status.TopRamSummary)
                ElseIf (DateTime.Now - LastHighCpuLogTime).TotalSeconds >= 30 Then
                    LastHighCpuLogTime = DateTime.Now
                    Log($"{Status.TimeStamp} | WARNING (High CPU continues) | " & FormatStatusLine(Status))
                    Log("   Top CPU processes: " & Status.TopCpuSummary)
                End If
            End If
        Else
            If IsInHighCpuState Then
                Log($"{Status.TimeStamp} | INFO (CPU normalized) | CPU dropped to {Status.CPU:0.0}% (RAM: {Status.RAM:0.0}%)")
            End If
            HighCpuStreak = 0
            IsInHighCpuState = False
        End If
    End Sub

    ''' <summary>
    ''' Seeds the per-process CPU baseline at startup so the first GetProcessSummaries call already
    ''' has earlier times to subtract.
    ''' </summary>
    Private Sub UpdateProcessCpuBaseline()
        Dim now As DateTime = DateTime.Now
        Dim newBaseline As New Dictionary(Of Integer, TimeSpan)

        For Each p As Process In Process.GetProcesses()
            Try
                ' Process 0 is skipped. Processes whose times cannot be read, for example for lack
                ' of access, throw and are left out of the baseline.
                If p.Id <> 0 Then newBaseline(p.Id) = p.TotalProcessorTime
            Catch
            Finally
                ' Each Process object is disposed whether or not its read succeeded.
                p.Dispose()
            End Try
        Next

        PrevProcessCpuTimes = newBaseline
        PrevCpuSampleTime = now
    End Sub

    ''' <summary>
    ''' Computes per-process CPU share over the time since the previous sample, and also lists
    ''' working-set sizes. Returns the top-three CPU and top-three RAM lines, and replaces the
    ''' baseline for the next call.
    ''' </summary>
    Private Function GetProcessSummaries() As Tuple(Of String, String)
        Dim now As DateTime = DateTime.Now
        Dim elapsedMs As Double = (now - PrevCpuSampleTime).TotalMilliseconds
        ' Guards against a zero or backwards clock step, which would otherwise divide by zero or
        ' give negative percentages.
        If elapsedMs <= 0 Then elapsedMs = 1000.0
        Dim cpuCount As Integer = Environment.ProcessorCount

        Dim newBaseline As New Dictionary(Of Integer, TimeSpan)
        Dim cpuList As New List(Of Tuple(Of String, Double))
        Dim ramList As New List(Of Tuple(Of String, Double))

        For Each p As Process In Process.GetProcesses()
            Try
                If p.Id = 0 Then Continue For
                Dim currentCpu As TimeSpan = p.TotalProcessorTime
                newBaseline(p.Id) = currentCpu

                Dim ramMb As Double = Math.Round(p.WorkingSet64 / 1024.0 / 1024.0, 0)
                ramList.Add(Tuple.Create(p.ProcessName, ramMb))

                ' A process that started after the previous sample has no baseline yet, so it only
                ' appears in the CPU list from the next tick on.
                If PrevProcessCpuTimes.ContainsKey(p.Id) Then
                    Dim prevCpu As TimeSpan = PrevProcessCpuTimes(p.Id)
                    Dim deltaMs As Double = (currentCpu - prevCpu).TotalMilliseconds
                    ' CPU time used, divided by the total CPU time available across all cores. For
                    ' example, 8000 ms used over a 10000 ms interval on 4 cores gives 8000 / 40000
                    ' × 100 = 20.0%.
                    Dim percent As Double = Math.Round(deltaMs / (elapsedMs * cpuCount) * 100, 1)
                    ' Readings of 0.1% or less are dropped, so idle processes never show up as
                    ' spikes.
                    If percent > 0.1 Then cpuList.Add(Tuple.Create(p.ProcessName, percent))
                End If
            Catch
            Finally
                p.Dispose()
            End Try
        Next

        ' The baseline is rebuilt from scratch, so processes that have exited drop out of it.
        PrevProcessCpuTimes = newBaseline
        PrevCpuSampleTime = now

        ' Each list is sorted descending and cut to three entries. An empty CPU list gives "No
        ' measurable spike", and an empty RAM list gives "N/A".
        Return Tuple.Create(
            If(cpuList.OrderByDescending(Function(x) x.Item2).Take(3).Select(Function(x) $"{x.Item1} ({x.Item2:0.0}%)").Any(),
               String.Join(", ", cpuList.OrderByDescending(Function(x) x.Item2).Take(3).Select(Function(x) $"{x.Item1} ({x.Item2:0.0}%)")),
               "No measurable spike"),
            If(ramList.OrderByDescending(Function(x) x.Item2).Take(3).Select(Function(x) $"{x.Item1} ({x.Item2}MB)").Any(),
               String.Join(", ", ramList.OrderByDescending(Function(x) x.Item2).Take(3).Select(Function(x) $"{x.Item1} ({x.Item2}MB)")),
               "N/A")
        )
    End Function

    ''' <summary>
    ''' Formats the one-line status used by alerts, repeated error lines, warnings and heartbeats.
    ''' </summary>
    Private Function FormatStatusLine(M As MetricSnapshot) As String
        Dim webStatus As String = If(M.HaWebOk, "OK", $"FAIL({M.HaWebStatus})")

        Return $"{M.TimeStamp} | " &
               $"HA Ping={M.HaPing} | " &
               $"HA Web={webStatus} | " &
               $"Router={M.RouterPing} | " &
               $"DNS={M.ExternalDnsPing} | " &
               $"CPU={M.CPU:0.0}% | " &
               $"RAM={M.RAM:0.0}% | " &
               $"DiskC={M.FreeDiskGB:0.0}GB | " &
               $"VBoxVM={M.VirtualBoxVM} | " &
               $"Headless={M.VBoxHeadless}"
    End Function

    ''' <summary>
    ''' Describes each non-loopback adapter by status, speed and sorted IP list. Sorting keeps the
    ''' string stable, so only a real change makes NetworkAddressChanged see a difference.
    ''' </summary>
    Private Function CaptureNetworkSnapshot() As Dictionary(Of String, String)
        Dim snapshot As New Dictionary(Of String, String)
        Try
            For Each NetIface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If NetIface.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                ' Speed is reported in bits per second. For example, 1000000000 becomes "1000
                ' Mbps", and zero or negative values become "N/A".
                Dim linkSpeed As String = If(NetIface.Speed > 0, $"{Math.Round(NetIface.Speed / 1000000.0, 0)} Mbps", "N/A")
                Dim ipProps As IPInterfaceProperties = NetIface.GetIPProperties()
                Dim ips = ipProps.UnicastAddresses.Select(Function(u) u.Address.ToString()).OrderBy(Function(s) s)
                Dim snap As String = $"Status={NetIface.OperationalStatus} | Speed={linkSpeed} | IPs=[{String.Join(", ", ips)}]"
                snapshot(NetIface.Name) = snap
            Next
        Catch
        End Try
        Return snapshot
    End Function

    ''' <summary>
    ''' Runs on a non-UI thread. Log marshals the line to the form.
    ''' </summary>
    Private Sub NetworkAvailabilityChanged(sender As Object, e As NetworkAvailabilityEventArgs)
        Log($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | NETWORK EVENT | Availability Changed | Available={e.IsAvailable}")
    End Sub

    ''' <summary>
    ''' Diffs a fresh adapter capture against the previous one and logs new, changed and removed
    ''' adapters. When nothing visible differs, it logs a single explanatory line instead.
    ''' </summary>
    Private Sub NetworkAddressChanged(sender As Object, e As EventArgs)
        SyncLock NetLock
            Dim ThisSnapshot As Dictionary(Of String, String) = CaptureNetworkSnapshot()
            Dim Changes As New List(Of String)

            For Each Pair In ThisSnapshot
                If Not LastNetworkSnapshot.ContainsKey(Pair.Key) Then
                    Changes.Add($"[NEW ADAPTER] {Pair.Key}: {Pair.Value}")
                ElseIf LastNetworkSnapshot(Pair.Key) <> Pair.Value Then
                    Dim oldVal As String = LastNetworkSnapshot(Pair.Key)
                    Dim newVal As String = Pair.Value
                    Dim speedWarning As String = ""
                    ' The speed part is compared separately so that a drop such as "1000 Mbps" to
                    ' "100 Mbps" stands out in the change line.
                    Dim prevSpeed As String = ExtractSpeedPart(oldVal)
                    Dim newSpeed As String = ExtractSpeedPart(newVal)
                    If prevSpeed <> newSpeed Then
                        speedWarning = $" [WARNING: Link Speed changed from {prevSpeed} to {newSpeed}!]"
                    End If
                    Changes.Add($"[CHANGED] {Pair.Key}:{speedWarning} Before({oldVal}) -> Now({newVal})")
                End If
            Next

            ' Adapters present before but absent now are reported as removed.
            For Each Pair In LastNetworkSnapshot
                If Not ThisSnapshot.ContainsKey(Pair.Key) Then
                    Changes.Add($"[REMOVED] {Pair.Key}")
                End If
            Next

            ' Replaced before logging, so the next event compares against this capture even if a
            ' Log call fails.
            LastNetworkSnapshot = ThisSnapshot

            If Changes.Count > 0 Then
                Log($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | NETWORK EVENT | Address/Link Changed:")
                For Each ChangeLine In Changes
                    Log("   -> " & ChangeLine)
                Next
            Else
                Log($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | NETWORK EVENT | Address Changed (No visible IP/Speed difference, possibly internal DHCP/DNS renewal)")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pulls the speed field out of a CaptureNetworkSnapshot string. For example, "Status=Up |
    ''' Speed=1000 Mbps | IPs=[...]" returns "1000 Mbps". A string without a speed field returns
    ''' "Unknown".
    ''' </summary>
    Private Function ExtractSpeedPart(SnapshotInfo As String) As String
        Dim parts As String() = SnapshotInfo.Split("|"c)
        For Each part As String In parts
            Dim p As String = part.Trim()
            If p.StartsWith("Speed=") Then Return p.Substring(6)
        Next
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Lists one indented line per adapter for the deep diagnostics.
    ''' </summary>
    Private Function GetDetailedNetworkInfo() As String
        Dim sb As New StringBuilder()
        Dim snapshot As Dictionary(Of String, String) = CaptureNetworkSnapshot()
        For Each pair As KeyValuePair(Of String, String) In snapshot
            sb.AppendLine($"  - {pair.Key}: {pair.Value}")
        Next
        Return If(sb.Length > 0, sb.ToString().TrimEnd(), "  No network adapters found.")
    End Function

    ''' <summary>
    ''' Runs VBoxManage showvminfo in machine-readable form and keeps only the lines for state,
    ''' state change time, guest additions run level, memory and CPU count.
    ''' </summary>
    Private Function GetVirtualBoxVmState() As String
        Try
            If Not File.Exists(VBoxManagePath) Then Return "  VBoxManage.exe not found at: " & VBoxManagePath
            Dim psi As New ProcessStartInfo() With {
                .FileName = VBoxManagePath,
                .Arguments = $"showvminfo ""{VmName.Replace("""", "")}"" --machinereadable",
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .UseShellExecute = False,
                .CreateNoWindow = True
            }

            Using Proc As Process = Process.Start(psi)
                ' Output is read to the end before waiting, so a child process that fills its
                ' output pipe cannot stall while this method waits for it. The wait is then capped
                ' at 4 s.
                Dim output As String = Proc.StandardOutput.ReadToEnd()
                Proc.WaitForExit(4000)
                Dim sb As New StringBuilder()
                ' Splits on both CRLF and LF so either line ending in the tool's output is
                ' handled.
                Dim lines() As String = output.Split({Environment.NewLine, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each Line As String In lines
                    If Line.StartsWith("VMState=") OrElse Line.StartsWith("VMStateChangeTime=") OrElse
                       Line.StartsWith("GuestAdditionsRunLevel=") OrElse Line.StartsWith("memory=") OrElse
                       Line.StartsWith("cpus=") Then sb.AppendLine("  " & Line)
                Next
                Return If(sb.Length = 0, "  No VMState found in output.", sb.ToString().TrimEnd())
            End Using
        Catch ex As Exception
            Return "  Error running VBoxManage: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the last LineCount lines of the VM's VBox.log. For 100 lines and a count of 35, it
    ''' starts at index 65; a shorter file is returned whole.
    ''' </summary>
    Private Function GetTailOfVBoxLog(LineCount As Integer) As String
        Try
            Dim VBoxLogPath As String = Path.Combine(VmFolder, "Logs", "VBox.log")
            If Not File.Exists(VBoxLogPath) Then Return "  Could not find VBox.log at: " & VBoxLogPath
            Dim allLines As New List(Of String)
            ' FileShare.ReadWrite lets the log be opened while VirtualBox still holds it open for
            ' writing.
            Using fs As New FileStream(VBoxLogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    While Not sr.EndOfStream
                        allLines.Add(sr.ReadLine())
                    End While
                End Using
            End Using
            Dim startIndex As Integer = Math.Max(0, allLines.Count - LineCount)
            Dim sb As New StringBuilder()
            For i As Integer = startIndex To allLines.Count - 1
                sb.AppendLine("  " & allLines(i))
            Next
            Return sb.ToString().TrimEnd()
        Catch ex As Exception
            Return "  Error reading VBox.log: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Lists the six processes with the largest working sets, with their IDs, RAM and total
    ''' processor time since each process started.
    ''' </summary>
    Private Function GetTopProcessesDetailed() As String
        Try
            Dim Procs() As Process = Process.GetProcesses()
            ' A process that throws while its working set is read sorts as 0 instead of aborting
            ' the sort.
            Dim TopProcs As List(Of Process) = Procs.OrderByDescending(Function(p)
                                                                           Try
                                                                               Return p.WorkingSet64
                                                                           Catch
                                                                               Return 0
                                                                           End Try
                                                                       End Function).Take(6).ToList()
            Dim sb As New StringBuilder()
            For Each Proc As Process In TopProcs
                Try
                    Dim ramMb As Double = Math.Round(Proc.WorkingSet64 / 1024.0 / 1024.0, 0)
                    Dim totalCpuSec As Double = Math.Round(Proc.TotalProcessorTime.TotalSeconds, 1)
                    sb.AppendLine($"  - {Proc.ProcessName} (ID:{Proc.Id}) | RAM: {ramMb} MB | Total CPU time: {totalCpuSec}s")
                Catch
                End Try
            Next
            ' Every process from the snapshot is disposed, not only the six shown.
            For Each pDispose In Procs : pDispose.Dispose() : Next
            Return sb.ToString().TrimEnd()
        Catch ex As Exception
            Return "  Could not retrieve process list: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Collects up to five errors or warnings from the last three minutes in each of the System and
    ''' Application logs.
    ''' </summary>
    Private Function GetRecentWindowsEvents() As String
        Dim sb As New StringBuilder()
        Dim fromTime As DateTime = DateTime.Now.AddMinutes(-3)
        Dim logNames() As String = {"System", "Application"}
        For Each logName In logNames
            Try
                Using windowsLog As New EventLog(logName)
                    Dim count As Integer = 0
                    ' Walks entries from newest to oldest and stops at the first one older than
                    ' the window, so older history is not scanned.
                    For i As Integer = windowsLog.Entries.Count - 1 To 0 Step -1
                        Dim Entry As EventLogEntry = windowsLog.Entries(i)
                        If Entry.TimeGenerated < fromTime Then Exit For
                        If Entry.EntryType = EventLogEntryType.Error OrElse Entry.EntryType = EventLogEntryType.Warning Then
                            ' Each message is flattened to one line and cut to 180 characters plus
                            ' "...".
                            Dim msg As String = Entry.Message.Replace(vbCr, " ").Replace(vbLf, " ")
                            If msg.Length > 180 Then msg = msg.Substring(0, 180) & "..."
                            sb.AppendLine($"  [{logName} | {Entry.EntryType} | {Entry.TimeGenerated:HH:mm:ss} | {Entry.Source}] {msg}")
                            count += 1
                            If count >= 5 Then Exit For
                        End If
                    Next
                End Using
            Catch ex As Exception
                ' A log that cannot be opened adds an error line, and the other log is still read.
                sb.AppendLine($"  Could not read {logName} log: {ex.Message}")
            End Try
        Next
        If sb.Length = 0 Then Return "  No Windows errors or warnings in the last 3 minutes."
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Looks up processes by name without the ".exe" extension and returns "RUNNING" or "STOPPED".
    ''' The returned objects are disposed.
    ''' </summary>
    Private Function IsProcessRunning(ProcessName As String) As String
        Dim Procs() As Process = Process.GetProcessesByName(ProcessName)
        Dim Running As Boolean = Procs.Length > 0
        For Each Proc In Procs : Proc.Dispose() : Next
        Return If(Running, "RUNNING", "STOPPED")
    End Function

    ''' <summary>
    ''' Sends one ping with a 1.5 s timeout. Any status other than Success, or any exception,
    ''' returns ("TIMEOUT", -1), which Timer1_Tick tests for by the exact string.
    ''' </summary>
    Private Function PingHostDetailed(IPAddress As String) As Tuple(Of String, Long)
        Try
            Using Pinger As New Ping()
                Dim Reply As PingReply = Pinger.Send(IPAddress, 1500)
                If Reply.Status = IPStatus.Success Then
                    Return Tuple.Create(Reply.RoundtripTime.ToString() & "ms", Reply.RoundtripTime)
                End If
            End Using
        Catch
        End Try
        Return Tuple.Create("TIMEOUT", -1L)
    End Function

    ''' <summary>
    ''' Used share of physical memory. For example, 16 GB total with 4 GB available gives 75.0.
    ''' </summary>
    Private Function GetRamUsagePercent() As Double
        Dim Info As New Microsoft.VisualBasic.Devices.ComputerInfo()
        Dim TotalMem As Double = Info.TotalPhysicalMemory
        Dim AvailMem As Double = Info.AvailablePhysicalMemory
        Return (TotalMem - AvailMem) / TotalMem * 100.0
    End Function

    ''' <summary>
    ''' Free space on drive C in gigabytes (1024³ bytes each). Returns -1 when the drive cannot be
    ''' read.
    ''' </summary>
    Private Function GetFreeDiskSpaceGB() As Double
        Try
            Dim di As New DriveInfo("C")
            Return di.AvailableFreeSpace / 1024.0 / 1024.0 / 1024.0
        Catch
            Return -1.0
        End Try
    End Function

    ''' <summary>
    ''' Performance-counter ticks divided by their frequency give seconds, scaled to milliseconds.
    ''' For example, 3 days, 4 hours and 5 minutes formats as "3d 4h 5m".
    ''' </summary>
    Private Function GetSystemUptime() As String
        Dim rawUptime As Double = Stopwatch.GetTimestamp() / Stopwatch.Frequency * 1000.0
        Dim uptimeTimeSpan As TimeSpan = TimeSpan.FromMilliseconds(rawUptime)
        Return $"{uptimeTimeSpan.Days}d {uptimeTimeSpan.Hours}h {uptimeTimeSpan.Minutes}m"
    End Function

    Private Sub Log(Text As String)
        ' Calls from worker threads are queued onto the UI thread with BeginInvoke. Queued calls
        ' run in the order posted, so the output keeps its order.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of String)(AddressOf Log), New Object() {Text})
            Return
        End If
        ' Once the box holds more than 25000 characters, only the last 15000 are kept, so the
        ' on-screen log stays bounded. The file keeps everything.
        If TextBox1.TextLength > 25000 Then
            TextBox1.Text = TextBox1.Text.Substring(TextBox1.TextLength - 15000)
        End If
        TextBox1.AppendText(Text & Environment.NewLine)
        TextBox1.SelectionStart = TextBox1.TextLength
        TextBox1.ScrollToCaret()
        SyncLock FileLock
            Try
                If Not String.IsNullOrEmpty(LogFile) Then
                    File.AppendAllText(LogFile, Text & Environment.NewLine)
                End If
            Catch
            End Try
        End SyncLock
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread through RunDeepDiagnosticsAsync. Each section header and result
    ''' is posted to the UI thread in this order.
    ''' </summary>
    Private Sub PerformDeepSystemInvestigation()
        Log("")
        Log("[1. VIRTUALBOX VM STATE (VBoxManage)]")
        Log(GetVirtualBoxVmState())

        Log("")
        Log("[2. WINDOWS RESOURCES & TOP PROCESSES]")
        Log(GetTopProcessesDetailed())

        Log("")
        Log("[3. ACTIVE NETWORK ADAPTERS, LINK SPEED & IP ADDRESSES]")
        Log(GetDetailedNetworkInfo())

        Log("")
        Log("[3B. NETWORK ADAPTER POWER MANAGEMENT & POWER PLAN]")
        Log(GetNetworkPowerSettings())

        Log("")
        Log("[4. WINDOWS EVENT LOG (Last 3 min errors/warnings)]")
        Log(GetRecentWindowsEvents())

        Log("")
        Log("[5. LAST 35 LINES FROM VIRTUALBOX INTERNAL LOG (VBox.log)]")
        Log(GetTailOfVBoxLog(35))
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread. The three pings run one after another, so a tick can spend up
    ''' to 4.5 s on ping timeouts alone. The web fields are filled in afterwards by
    ''' GatherBasicMetricsAsync.
    ''' </summary>
    Private Function GatherBasicMetrics() As MetricSnapshot
        Dim S As New MetricSnapshot
        S.TimeStamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim HaPingResult As Tuple(Of String, Long) = PingHostDetailed(HaIpAddress)
        S.HaPing = HaPingResult.Item1
        S.HaPingMs = HaPingResult.Item2
        S.RouterPing = PingHostDetailed(RouterIpAddress).Item1
        S.ExternalDnsPing = PingHostDetailed(ExternalDnsIp).Item1
        S.NetworkAvailable = If(NetworkInterface.GetIsNetworkAvailable(), "YES", "NO")
        ' NextValue reports the average over the time since its previous call, which here is
        ' roughly one timer interval.
        S.CPU = Math.Round(CpuCounter.NextValue(), 1)
        S.RAM = Math.Round(GetRamUsagePercent(), 1)
        S.FreeDiskGB = GetFreeDiskSpaceGB()
        S.VirtualBoxVM = IsProcessRunning("VirtualBoxVM")
        S.VBoxHeadless = IsProcessRunning("VBoxHeadless")
        S.VBoxSVC = IsProcessRunning("VBoxSVC")
        ' Also advances the shared CPU baseline, so each tick's percentages cover the time since
        ' the previous tick.
        Dim summaries As Tuple(Of String, String) = GetProcessSummaries()
        S.TopCpuSummary = summaries.Item1
        S.TopRamSummary = summaries.Item2
        Return S
    End Function

    ''' <summary>
    ''' Startup order matters. The config is loaded before LogFolder and TimerIntervalMs are used,
    ''' and LogFile is set before the first Log call so every line also reaches the file.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Directory.CreateDirectory(BaseAppFolder)
        LoadOrCreateConfigIni()
        ExtractEmbeddedReadme()

        Directory.CreateDirectory(LogFolder)

        LogFile = Path.Combine(LogFolder, "networklog_" & DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".txt")
        Timer1.Interval = TimerIntervalMs
        ' The timer starts here, but ticks are handled on the UI thread and cannot run until the
        ' first Await below. By then IsChecking is already set.
        Timer1.Enabled = True
        CpuCounter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
        ' The first NextValue call on a new counter has no earlier sample and yields 0, so it is
        ' made here and discarded.
        CpuCounter.NextValue()
        UpdateProcessCpuBaseline()

        ' Captured before the handlers are attached, so the first address change already has a
        ' baseline to compare against.
        LastNetworkSnapshot = CaptureNetworkSnapshot()
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityChanged
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf NetworkAddressChanged

        Log("====================================================")
        Log("HA Monitor v4.3 (INI-config, Link Speed & Power Settings) started " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Log($"Config file: {IniFilePath}")
        Log($"Monitoring VM: {VmName} | Target: {HaWebUrl} (Ping: {HaIpAddress})")
        Log($"Windows Uptime: {GetSystemUptime()} | Free disk (C:): {GetFreeDiskSpaceGB():0.0} GB")
        Log("Log mode: Quiet when OK (Heartbeat 30 min) | On error: Status every 30 sec + Deep analysis every 3 min")
        Log("====================================================")
        Log("")

        ' Set IsChecking to True to block Timer1_Tick during startup deep diagnostics
        IsChecking = True
        Try
            Log(">>> STARTUP CHECK: Running initial deep diagnostics <<<")
            Await Task.Delay(1500)
            Await RunDeepDiagnosticsAsync()
            ' Both times are stamped after the startup run, so the first ticks neither repeat
            ' diagnostics nor log an immediate heartbeat.
            LastDeepDiagnosticTime = DateTime.Now
            LastHeartbeatTime = DateTime.Now
        Finally
            ' Cleared in Finally so a failure in the startup diagnostics cannot leave the timer
            ' blocked for good.
            IsChecking = False
        End Try
    End Sub

    ''' <summary>
    ''' The timer keeps firing while this Async handler awaits. Ticks that arrive meanwhile are
    ''' dropped, not queued.
    ''' </summary>
    Private Async Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If IsChecking Then Return
        IsChecking = True
        Try
            Dim S As MetricSnapshot = Await GatherBasicMetricsAsync()
            CpuSamples.Add(S.CPU)
            If S.HaPingMs >= 0 Then HaPingSamples.Add(S.HaPingMs)

            ' HA counts as failed when the ping timed out or the web check did not return a
            ' success status.
            Dim IsHaError As Boolean = (S.HaPing = "TIMEOUT") OrElse (S.HaWebOk = False)
            Dim IsHighCpu As Boolean = S.CPU >= CpuWarningThreshold

            ' Logs once when free space falls below the minimum, and re-arms only after space is
            ' back at or above it.
            If S.FreeDiskGB < MinFreeDiskSpaceGB AndAlso Not LowDiskWarningLogged Then
                LowDiskWarningLogged = True
                Log($"{S.TimeStamp} | CRITICAL WARNING: Low disk space on C: ({S.FreeDiskGB:0.0} GB remaining) - VirtualBox may freeze!")
            ElseIf S.FreeDiskGB >= MinFreeDiskSpaceGB Then
                LowDiskWarningLogged = False
            End If

            If IsHaError Then
                ' First failure: log the banner and status, then run diagnostics unless the last
                ' run finished under 15 s ago.
                If Not IsInErrorState Then
                    IsInErrorState = True
                    LastErrorStatusLogTime = DateTime.Now
                    Dim reason As String = If(S.HaPing = "TIMEOUT", "PING TIMEOUT", $"WEB ERROR ({S.HaWebStatus})")
                    Log("")
                    Log("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
                    Log($"{S.TimeStamp} | ALERT: HA FAILURE DETECTED ({reason})!")
                    Log("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
                    Log(FormatStatusLine(S))
                    If (DateTime.Now - LastDeepDiagnosticTime).TotalSeconds >= 15 Then
                        Await RunDeepDiagnosticsAsync()
                        LastDeepDiagnosticTime = DateTime.Now
                    End If
                Else
                    ' Ongoing failure: a status line at most every 30 s, and fresh diagnostics at
                    ' most every 3 minutes.
                    If (DateTime.Now - LastErrorStatusLogTime).TotalSeconds >= 30 Then
                        Log("[ERROR PERSISTS] " & FormatStatusLine(S))
                        LastErrorStatusLogTime = DateTime.Now
                    End If
                    If (DateTime.Now - LastDeepDiagnosticTime).TotalMinutes >= 3 Then
                        Log("--- Updated deep diagnostics (error persists) ---")
                        Await RunDeepDiagnosticsAsync()
                        LastDeepDiagnosticTime = DateTime.Now
                    End If
                End If
            Else
                ' Recovery logs the banner and restarts the heartbeat clock. High-CPU handling is
                ' skipped on this tick.
                If IsInErrorState AndAlso Not IsHaError Then
                    IsInErrorState = False
                    Log("")
                    Log("****************************************************")
                    Log($"{S.TimeStamp} | RECOVERED: HA is responding again (Ping={S.HaPing}, Web={S.HaWebStatus})!")
                    Log("****************************************************")
                    Log(FormatStatusLine(S))
                    Log("")
                    LastHeartbeatTime = DateTime.Now
                Else
                    HandleHighCpuLogic(S, IsHighCpu)
                    ' Heartbeat every 30 minutes while healthy. Stats need at least two CPU
                    ' samples, and both sample lists are emptied afterwards, including samples
                    ' gathered during any error period.
                    If (DateTime.Now - LastHeartbeatTime).TotalMinutes >= 30 Then
                        Log($"{S.TimeStamp} | HEARTBEAT (All OK) | " & FormatStatusLine(S))
                        If CpuSamples.Count > 1 Then
                            Log("   30-min Statistics -> " & BuildIntervalStats())
                        End If
                        CpuSamples.Clear() : HaPingSamples.Clear()
                        LastHeartbeatTime = DateTime.Now
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception from the tick is logged as one line. Finally clears IsChecking, so the
            ' next tick still runs.
            Log($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | MONITOR ERROR: {ex.Message}")
        Finally
            IsChecking = False
        End Try
    End Sub

    ''' <summary>
    ''' Frames the investigation with start and end markers. The work runs on the thread pool so the
    ''' form stays responsive while it is awaited.
    ''' </summary>
    Private Async Function RunDeepDiagnosticsAsync() As Task
        Log("")
        Log(">>> STARTING DEEP SYSTEM & VIRTUALBOX INVESTIGATION <<<")
        Await Task.Run(AddressOf PerformDeepSystemInvestigation)
        Log("")
        Log(">>> DEEP INVESTIGATION COMPLETED <<<")
        Log("")
        System.GC.Collect()
    End Function

    ''' <summary>
    ''' The web request is started first, so it runs during the pings and sampling instead of after
    ''' them.
    ''' </summary>
    Private Async Function GatherBasicMetricsAsync() As Task(Of MetricSnapshot)
        Dim webTask As Task(Of Tuple(Of Boolean, String)) = CheckHaWebAsync()
        Dim S As MetricSnapshot = Await Task.Run(AddressOf GatherBasicMetrics)
        Dim webResult As Tuple(Of Boolean, String) = Await webTask
        ' S is this method's own copy of the structure, so the web fields are set here before it
        ' is returned.
        S.HaWebOk = webResult.Item1
        S.HaWebStatus = webResult.Item2
        Return S
    End Function

    ''' <summary>
    ''' Any HTTP response counts as reached. Success requires a 2xx status, and the status text
    ''' becomes "code reason", for example "503 Service Unavailable".
    ''' </summary>
    Private Async Function CheckHaWebAsync() As Task(Of Tuple(Of Boolean, String))
        Try
            Using Resp As HttpResponseMessage = Await HttpClient.GetAsync(HaWebUrl)
                Dim Code As Integer = CInt(Resp.StatusCode)
                Return Tuple.Create(Resp.IsSuccessStatusCode, $"{Code} {Resp.ReasonPhrase}")
            End Using
        Catch ex As TaskCanceledException
            ' The client's 4 s timeout surfaces as this exception type.
            Return Tuple.Create(False, "HTTP TIMEOUT (>4s)")
        Catch ex As HttpRequestException
            ' The inner exception usually names the socket or TLS cause, which is more useful than
            ' the outer message.
            Dim Msg As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            Return Tuple.Create(False, $"HTTP ERR: {Msg}")
        Catch ex As Exception
            Return Tuple.Create(False, $"ERR: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Reports the active power plan and, for each connected physical adapter, whether Windows may
    ''' power it down, along with power-saving related values from its driver registry key.
    ''' </summary>
    Private Function GetNetworkPowerSettings() As String
        Dim sb As New StringBuilder()

        ' 1. Get active Windows Power Plan
        Try
            ' Runs powercfg and logs its output verbatim. The wait is capped at 2 s after the
            ' output has been read.
            Dim psiPower As New ProcessStartInfo("powercfg", "/getactivescheme") With {
                .RedirectStandardOutput = True,
                .UseShellExecute = False,
                .CreateNoWindow = True
            }
            Using p As Process = Process.Start(psiPower)
                Dim output As String = p.StandardOutput.ReadToEnd().Trim()
                p.WaitForExit(2000)
                If Not String.IsNullOrEmpty(output) Then
                    sb.AppendLine("  - Active Windows Power Plan: " & output)
                End If
            End Using
        Catch ex As Exception
            sb.AppendLine("  - Power plan error: " & ex.Message)
        End Try

        ' 2. Get active PnP network adapters power settings (via WMI)
        Try
            ' Limited to adapters that WMI reports as physical and in connection status 2.
            Using searcher As New Management.ManagementObjectSearcher("SELECT Name, NetConnectionID, PNPDeviceID, GUID FROM Win32_NetworkAdapter WHERE NetConnectionStatus = 2 AND PhysicalAdapter = True"), adapters As Management.ManagementObjectCollection = searcher.Get()

                Dim pnpStatus As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                Try
                    ' Collects power-down permission flags keyed by instance name. If this query
                    ' fails or returns nothing, every adapter keeps the "Unknown" text.
                    Using pnpSearcher As New Management.ManagementObjectSearcher("root\WMI", "SELECT InstanceName, Enable FROM MSPower_DeviceEnable"), pnpResults As Management.ManagementObjectCollection = pnpSearcher.Get()
                        For Each obj As Management.ManagementObject In pnpResults
                            Dim instanceName As String = obj("InstanceName")?.ToString()
                            If Not String.IsNullOrEmpty(instanceName) Then
                                pnpStatus(instanceName) = Convert.ToBoolean(obj("Enable"))
                            End If
                        Next
                    End Using
                Catch
                End Try

                For Each adapter As Management.ManagementObject In adapters
                    Dim connName As String = adapter("NetConnectionID")?.ToString()
                    Dim devName As String = adapter("Name")?.ToString()
                    Dim pnpDeviceId As String = adapter("PNPDeviceID")?.ToString()
                    Dim deviceGuid As String = adapter("GUID")?.ToString()

                    sb.AppendLine($"  - Adapter: {connName} ({devName})")

                    Dim allowedToTurnOff As String = "Unknown (Run as Admin)"
                    If Not String.IsNullOrEmpty(pnpDeviceId) AndAlso pnpStatus.Count > 0 Then
                        ' Takes the first flag whose instance name begins with the adapter's PnP
                        ' device ID, compared without regard to case.
                        Dim match = pnpStatus.FirstOrDefault(Function(kvp) kvp.Key.StartsWith(pnpDeviceId, StringComparison.OrdinalIgnoreCase))
                        If match.Key IsNot Nothing Then
                            allowedToTurnOff = If(match.Value, "TRUE (WARNING: Windows is allowed to turn off adapter!)", "False (OK)")
                        End If
                    End If
                    sb.AppendLine($"    * Windows allowed to turn off device (PnP): {allowedToTurnOff}")

                    If Not String.IsNullOrEmpty(deviceGuid) Then
                        ' The subkeys of this class key are scanned for the one whose
                        ' NetCfgInstanceId matches the adapter's WMI GUID.
                        Dim baseRegPath As String = "SYSTEM\CurrentControlSet\Control\Class\{4d36e972-e325-11ce-bfc1-08002be10318}"
                        Using baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(baseRegPath)
                            If baseKey IsNot Nothing Then
                                For Each subKeyName In baseKey.GetSubKeyNames()
                                    Using subKey As Microsoft.Win32.RegistryKey = baseKey.OpenSubKey(subKeyName)
                                        If subKey IsNot Nothing Then
                                            Dim netCfgId As String = subKey.GetValue("NetCfgInstanceId")?.ToString()
                                            If String.Equals(netCfgId, deviceGuid, StringComparison.OrdinalIgnoreCase) Then
                                                Dim valNames = subKey.GetValueNames()
                                                For Each vName In valNames
                                                    ' Value names containing EEE, Green, PowerSaving or
                                                    ' Idle, in any case, are listed with their raw
                                                    ' values.
                                                    If vName.IndexOf("EEE", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                       vName.IndexOf("Green", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                       vName.IndexOf("PowerSaving", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                       vName.IndexOf("Idle", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                                        Dim val = subKey.GetValue(vName)?.ToString()
                                                        sb.AppendLine($"    * Driver key [{vName}]: {val} (0 = Disabled)")
                                                    End If
                                                Next
                                                ' Stops scanning once the matching driver subkey has
                                                ' been handled.
                                                Exit For
                                            End If
                                        End If
                                    End Using
                                Next
                            End If
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            sb.AppendLine("  - Error reading network adapter power settings: " & ex.Message)
        End Try

        ' An empty result means neither the power plan nor any adapter produced a line.
        Return If(sb.Length > 0, sb.ToString().TrimEnd(), "  No active physical network adapters found.")
    End Function
End Class
