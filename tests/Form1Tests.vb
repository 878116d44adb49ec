''' <summary>
''' What NetworkMonitor does, each through Form1 as the program runs it. They run one at a time:
''' the program's folder is relative to the current directory.
''' </summary>
Public Class Form1Tests

    ' The start.
    <Fact> Public Sub Start_ShowsHeaderInWindowAndInNewLogFile()
        ' Run(True, ...) starts the test's web listener before the form is shown, and it enters
        ' this body only once LastHeartbeatTime has left MinValue, so the startup check has
        ' already written its lines.
        Monitor.Run(True, {}, Sub(m)
                                  Assert.Equal("DraroFen NetworkMonitor log", m.Form.Text)
                                  ' Assert.Single requires exactly one networklog_*.txt in the new
                                  ' run folder and returns its path, so a second log file from the
                                  ' same start fails here.
                                  Dim logged As String = File.ReadAllText(Assert.Single(Directory.GetFiles(m.AppFolder, "networklog_*.txt")))
                                  For Each expected In {"HA Monitor v4.3", "Monitoring VM: HomeAssistant 2026 | Target: http://127.0.0.1:",
                                                    ">>> STARTUP CHECK: Running initial deep diagnostics <<<", ">>> DEEP INVESTIGATION COMPLETED <<<"}
                                      ' Each expected line must appear both in the form's first
                                      ' control and in the file, so the window and the log carry
                                      ' the same startup text.
                                      Assert.Contains(expected, m.Form.Controls(0).Text)
                                      Assert.Contains(expected, logged)
                                  Next
                              End Sub)
    End Sub

    ' config.ini is read with its rules.
    <Fact> Public Sub Config_ReadsKeysWithItsRulesAndKeepsDefaultsForBadValues()
        ' Each odd line is paired with an assertion below: lines commented with ';' and '#', two
        ' lines that both set VmName, a line without '=', an empty key, a URL with '=' in its
        ' query, an empty value, a comma decimal and too-small integers.
        Monitor.Unshown({"; VmName=Commented", "# VmName=Hashed", "[VirtualBox]", "vmname = First VM", "VmName=Last VM", "noequals", "=orphan",
                         "HaWebUrl=http://127.0.0.1:1/?a=b", "HaIpAddress=", "CpuWarningThreshold=92,5", "MinFreeDiskSpaceGB=7.5",
                         "CpuConsecutiveHitsRequired=0", "TimerIntervalMs=999", "[Monitoring]", "LogFolder=logs"},
                        Sub(m)
                            ' Unshown leaves Timer1 off, so only this direct call reads config.ini
                            ' and no tick changes the fields before they are checked.
                            m.Invoke("LoadOrCreateConfigIni")
                            ' "Last VM" shows that the last line setting VmName wins and that the
                            ' commented lines are skipped.
                            Assert.Equal("Last VM", m.Field("VmName"))
                            ' Only the first '=' splits the key from the value, so "?a=b" stays
                            ' part of the URL.
                            Assert.Equal("http://127.0.0.1:1/?a=b", m.Field("HaWebUrl"))
                            ' An empty value keeps the default address instead of setting an empty
                            ' one.
                            Assert.Equal("192.168.1.72", m.Field("HaIpAddress"))
                            ' "92,5" comes back as 92.5, so a comma is accepted as the decimal
                            ' separator.
                            Assert.Equal(92.5, m.Field("CpuWarningThreshold"))
                            Assert.Equal(7.5, m.Field("MinFreeDiskSpaceGB"))
                            ' A hit count of 0 is refused and the default 3 stays; in the same
                            ' way, 999 ms keeps the interval at 10000.
                            Assert.Equal(3, m.Field("CpuConsecutiveHitsRequired"))
                            Assert.Equal(10000, m.Field("TimerIntervalMs"))
                            ' Keys are read whatever section header comes before them, here
                            ' [Monitoring] after [VirtualBox].
                            Assert.Equal("logs", m.Field("LogFolder"))
                        End Sub)
    End Sub

    ' A first start writes the defaults, without the timer running.
    <Fact> Public Sub Config_FirstStartWritesDefaults()
        ' No config.ini is written first, so LoadOrCreateConfigIni has to create it with the
        ' defaults.
        Monitor.Unshown({}, Sub(m)
                                m.Invoke("LoadOrCreateConfigIni")
                                Dim written As String = File.ReadAllText(m.ConfigPath)
                                For Each line In {"[Network]", "HaIpAddress=192.168.1.72", "ExternalDnsIp=8.8.8.8", "TimerIntervalMs=10000",
                                                  "CpuWarningThreshold=92", "MinFreeDiskSpaceGB=10", "VBoxManagePath=C:\Program Files\Oracle\VirtualBox\VBoxManage.exe"}
                                    ' Appending NewLine makes each default stand on its own line,
                                    ' so "CpuWarningThreshold=92" would not match a written
                                    ' "CpuWarningThreshold=92.5".
                                    Assert.Contains(line & Environment.NewLine, written)
                                Next
                            End Sub)
    End Sub

    ' README.txt from the embedded resource, never over an existing one.
    <Fact> Public Sub Readme_WrittenFromResourceOnlyWhenMissing()
        Monitor.Unshown({}, Sub(m)
                                Dim readme As String = Path.Combine(m.AppFolder, "README.txt")
                                m.Invoke("ExtractEmbeddedReadme")
                                ' The expected text is the embedded resource itself, read from
                                ' Form1's assembly, so the test follows whatever README is built
                                ' in.
                                Using reader As New StreamReader(GetType(Form1).Assembly.GetManifestResourceStream("NetworkMonitor.README.txt"))
                                    Assert.Equal(reader.ReadToEnd(), File.ReadAllText(readme))
                                End Using
                                ' Overwriting the file and extracting again shows that an existing
                                ' README is left as it is.
                                File.WriteAllText(readme, "my own notes")
                                m.Invoke("ExtractEmbeddedReadme")
                                Assert.Equal("my own notes", File.ReadAllText(readme))
                            End Sub)
    End Sub

    ' The startup deep diagnostics read the VM state and the tail of VBox.log.
    <Fact> Public Sub DeepDiagnostics_LogVmStateAndLast35LinesOfVBoxLog()
        ' VBoxManagePath points at the VBoxManage under stubs, and its reply has to produce the
        ' VMState line asserted below.
        Dim stub As String = Path.Combine(RepoRoot(), "stubs", "VBoxManage")
        Dim vmFolder As String = Path.Combine(Path.GetTempPath(), "nm-vm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(vmFolder, "Logs"))
        File.WriteAllLines(Path.Combine(vmFolder, "Logs", "VBox.log"), Enumerable.Range(1, 50).Select(Function(i) $"vbox line {i}"))
        Monitor.Run(True, {"VBoxManagePath=" & stub, "VmFolder=" & vmFolder},
                    Sub(m)
                        Dim logged As String = m.LogText()
                        Assert.Contains("  VMState=""running""", logged)
                        ' The tail lines are each indented by two spaces and follow the section
                        ' header in order, joined by NewLine.
                        Dim tail As String = String.Join(Environment.NewLine, Enumerable.Range(16, 35).Select(Function(i) $"  vbox line {i}"))
                        Assert.Contains("[5. LAST 35 LINES FROM VIRTUALBOX INTERNAL LOG (VBox.log)]" & Environment.NewLine & tail & Environment.NewLine, logged)
                    End Sub)
        ' A second run with a path that does not exist checks the not-found message, which quotes
        ' the path as configured.
        Monitor.Run(True, {"VBoxManagePath=" & Path.Combine(vmFolder, "missing")},
                    Sub(m) Assert.Contains("  VBoxManage.exe not found at: " & Path.Combine(vmFolder, "missing"), m.LogText()))
    End Sub

    ' ALERT with deep diagnostics, [ERROR PERSISTS] every 30 s, then RECOVERED.
    <Fact> Public Sub HealthCheck_AlertsPersistsAndRecovers()
        ' Run(False, ...) never starts the listener, so the HaWebUrl port refuses connections and
        ' the web check fails from the first tick.
        Monitor.Run(False, {},
                    Sub(m)
                        ' MinValue makes the time since the last deep diagnostics as large as
                        ' possible; the count of 2 below is the startup run plus the one after the
                        ' alert.
                        m.SetField("LastDeepDiagnosticTime", DateTime.MinValue)
                        m.WaitForLog("ALERT: HA FAILURE DETECTED (WEB ERROR (HTTP ERR: ")
                        m.WaitFor(Function() m.Count(">>> DEEP INVESTIGATION COMPLETED <<<") = 2, "deep diagnostics after the alert")
                        ' Moving LastErrorStatusLogTime 31 seconds back puts it past the 30-second
                        ' spacing, so the next failing tick logs ERROR PERSISTS.
                        Assert.Equal(0, m.Count("[ERROR PERSISTS]"))
                        m.SetField("LastErrorStatusLogTime", DateTime.Now.AddSeconds(-31))
                        m.WaitForLog("[ERROR PERSISTS] ")
                        ' The listener now answers 200 OK, so the next tick turns the failure into
                        ' RECOVERED.
                        m.StartWeb()
                        m.WaitForLog("RECOVERED: HA is responding again (Ping=")
                        ' \d+ accepts any ping time; only the web status is fixed.
                        Assert.Matches("RECOVERED: HA is responding again \(Ping=\d+ms, Web=200 OK\)!", m.LogText())
                    End Sub)
    End Sub

    ' The heartbeat with the 30-min statistics.
    <Fact> Public Sub Heartbeat_LoggedAfter30MinutesWithStatistics()
        ' A 101 percent threshold is never reached, so no CPU warning mixes into this log.
        Monitor.Run(True, {"CpuWarningThreshold=101"},
                    Sub(m)
                        ' Two finished ticks without HEARTBEAT show that it waits for its
                        ' interval; backdating LastHeartbeatTime by 31 minutes then makes the next
                        ' tick log it.
                        m.WaitTicks(2)
                        Assert.Equal(0, m.Count("HEARTBEAT"))
                        m.SetField("LastHeartbeatTime", DateTime.Now.AddMinutes(-31))
                        m.WaitForLog("   30-min Statistics -> CPU: Min=")
                        Dim logged As String = m.LogText()
                        Assert.Contains("| HEARTBEAT (All OK) | ", logged)
                        Assert.Contains("| HA Ping: Min=", logged)
                    End Sub)
    End Sub

    ' Sustained high CPU warns on the N-th high tick and logs when it normalizes.
    <Fact> Public Sub HighCpu_WarnsOnSecondHighTickAndNormalizes()
        ' Threshold 0 makes every sample high, and with 2 hits required the first high tick only
        ' counts while the second warns.
        Monitor.Run(True, {"CpuWarningThreshold=0", "CpuConsecutiveHitsRequired=2"},
                    Sub(m)
                        m.WaitTicks(1)
                        Assert.Equal(0, m.Count("WARNING (Sustained high CPU)"))
                        m.WaitTicks(1)
                        Assert.Equal(1, m.Count("WARNING (Sustained high CPU)"))
                        Assert.Contains("   Top CPU processes: ", m.LogText())
                        ' SetField does no conversion, so the value is given as the Double 101.0;
                        ' it makes the next sample low and ends the high run.
                        m.SetField("CpuWarningThreshold", 101.0)
                        m.WaitForLog("| INFO (CPU normalized) | CPU dropped to ")
                    End Sub)
    End Sub

    ' One low disk warning per dip, re-armed when space is back.
    <Fact> Public Sub LowDisk_WarnsOncePerDip()
        ' No drive has a billion GB free, so across the startup check and three ticks the warning
        ' must appear exactly once.
        Monitor.Run(True, {"MinFreeDiskSpaceGB=1000000000"},
                    Sub(m)
                        m.WaitTicks(3)
                        Assert.Equal(1, m.Count("CRITICAL WARNING: Low disk space on C:"))
                        ' A negative minimum is always met, which re-arms the warning without
                        ' logging; setting the billion back then warns a second time.
                        m.SetField("MinFreeDiskSpaceGB", -1000000000.0)
                        m.WaitTicks(2)
                        Assert.Equal(1, m.Count("CRITICAL WARNING: Low disk space on C:"))
                        m.SetField("MinFreeDiskSpaceGB", 1000000000.0)
                        m.WaitTicks(2)
                        Assert.Equal(2, m.Count("CRITICAL WARNING: Low disk space on C:"))
                    End Sub)
    End Sub

    ' Network events, raised on a pool thread as NetworkChange does.
    <Fact> Public Sub NetworkEvents_LogAdaptersAddedRemovedAndChanged()
        Monitor.Run(True, {},
                    Sub(m)
                        ' The earlier snapshot is built from the current one, so each difference
                        ' the handler should log is known in advance.
                        Dim now = CType(m.Invoke("CaptureNetworkSnapshot"), Dictionary(Of String, String))
                        Assert.True(now.Count >= 2, "needs two network adapters besides loopback")
                        ' The first key acts as an added adapter, since it is missing from before;
                        ' the second acts as a changed one with its speed set to 12345 Mbps; and
                        ' ghost0 acts as a removed one.
                        Dim added As String = now.Keys(0), changed As String = now.Keys(1)
                        Dim before As New Dictionary(Of String, String)(now)
                        before.Remove(added)
                        ' ExtractSpeedPart gives the speed text of the entry, so Replace swaps
                        ' only that part.
                        Dim speed As String = CStr(m.Invoke("ExtractSpeedPart", now(changed)))
                        before(changed) = now(changed).Replace("Speed=" & speed, "Speed=12345 Mbps")
                        before("ghost0") = "Status=Up | Speed=1000 Mbps | IPs=[]"
                        m.SetField("LastNetworkSnapshot", before)
                        ' Each call runs on a pool thread and ends before the next; the second
                        ' call finds nothing new and logs the "No visible" line.
                        Tasks.Task.Run(Sub() m.Invoke("NetworkAddressChanged", Nothing, EventArgs.Empty)).Wait()
                        Tasks.Task.Run(Sub() m.Invoke("NetworkAddressChanged", Nothing, EventArgs.Empty)).Wait()
                        ' NetworkAvailabilityEventArgs has no public constructor, so reflection
                        ' builds one with False.
                        Dim availability = Activator.CreateInstance(GetType(NetworkInformation.NetworkAvailabilityEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {False}, Nothing)
                        Tasks.Task.Run(Sub() m.Invoke("NetworkAvailabilityChanged", Nothing, availability)).Wait()
                        ' The lines asserted below are read only after this last event's line has
                        ' appeared.
                        m.WaitForLog("| NETWORK EVENT | Availability Changed | Available=False")
                        Dim logged As String = m.LogText()
                        Assert.Contains("| NETWORK EVENT | Address/Link Changed:", logged)
                        Assert.Contains($"   -> [NEW ADAPTER] {added}: {now(added)}", logged)
                        Assert.Contains($"   -> [CHANGED] {changed}: [WARNING: Link Speed changed from 12345 Mbps to {speed}!] Before(", logged)
                        Assert.Contains("   -> [REMOVED] ghost0", logged)
                        Assert.Contains("| NETWORK EVENT | Address Changed (No visible IP/Speed difference", logged)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Climbs from the test binary's folder, one parent at a time, until it reaches a folder that
    ''' holds stubs.
    ''' </summary>
    Private Shared Function RepoRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "stubs"))
            ' BaseDirectory ends in a separator, and GetDirectoryName of "a\b\" is "a\b", the same
            ' folder, so TrimEnd is needed to move up at all.
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function
End Class
