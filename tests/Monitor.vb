''' <summary>
''' Runs Form1 as the program does: shown, with its messages pumped on one UI thread, from a new
''' folder whose config.ini names only loopback addresses, and with the HA web page served by a
''' listener of the test's own on 127.0.0.1.
''' </summary>
Friend Class Monitor
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Form As Form1
    ''' <summary>The program's fixed folder C:\DraroFen\NetworkMonitor, in a new run folder.</summary>
    Public AppFolder As String
    Private ReadOnly WebPort As Integer
    Private Web As HttpListener

    Private Sub New()
        Dim runFolder As String = Path.Combine(Path.GetTempPath(), "nm-test-" & Guid.NewGuid().ToString("N"))
        AppFolder = Path.Combine(runFolder, "C:\DraroFen\NetworkMonitor")
        Directory.CreateDirectory(AppFolder)
        Environment.CurrentDirectory = runFolder
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start() : WebPort = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
    End Sub

    Public ReadOnly Property ConfigPath As String
        Get
            Return Path.Combine(AppFolder, "config.ini")
        End Get
    End Property

    ''' <summary>Runs body with a Form1 that is never shown, its timer off.</summary>
    Public Shared Sub Unshown(configLines() As String, body As Action(Of Monitor))
        OnUiThread(Sub()
                       Dim m As New Monitor()
                       If configLines.Length > 0 Then File.WriteAllLines(m.ConfigPath, configLines)
                       m.Form = New Form1()
                       Try
                           CType(GetType(Form1).GetProperty("Timer1", Flags).GetValue(m.Form), System.Windows.Forms.Timer).Enabled = False
                           body(m)
                       Finally
                           m.Form.Dispose()
                       End Try
                   End Sub)
    End Sub

    ''' <summary>
    ''' Starts Form1 with the loopback config plus extraConfig (a later key wins), waits for the
    ''' startup check to end, runs body and closes the form.
    ''' </summary>
    Public Shared Sub Run(webUp As Boolean, extraConfig() As String, body As Action(Of Monitor))
        OnUiThread(Sub()
                       Dim m As New Monitor()
                       Try
                           File.WriteAllLines(m.ConfigPath, {"HaIpAddress=127.0.0.1", $"HaWebUrl=http://127.0.0.1:{m.WebPort}/",
                               "RouterIpAddress=127.0.0.2", "ExternalDnsIp=127.0.0.3", "TimerIntervalMs=1000"}.Concat(extraConfig))
                           If webUp Then m.StartWeb()
                           m.Form = New Form1()
                           m.Form.Show()
                           m.WaitFor(Function() CDate(m.Field("LastHeartbeatTime")) <> DateTime.MinValue, "the startup check")
                           body(m)
                       Finally
                           m.Form?.Dispose()
                           m.Web?.Close()
                       End Try
                   End Sub)
    End Sub

    Private Shared ReadOnly Work As New Concurrent.BlockingCollection(Of Action)()
    Private Shared UiThread As Thread

    ''' <summary>
    ''' Runs action on the one thread that holds every Form1 of the tests, as in the program: under
    ''' Mono, Await continuations reach only the first thread that used Windows Forms.
    ''' </summary>
    Private Shared Sub OnUiThread(action As Action)
        SyncLock Work
            If UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each queued In Work.GetConsumingEnumerable()
                                              queued()
                                          Next
                                      End Sub) With {.IsBackground = True}
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using finished As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             action()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             finished.Set()
                         End Try
                     End Sub)
            finished.Wait()
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Serves "200 OK" for every request on the HaWebUrl port.</summary>
    Public Sub StartWeb()
        Web = New HttpListener()
        Web.Prefixes.Add($"http://127.0.0.1:{WebPort}/")
        Web.Start()
        Dim listener As HttpListener = Web
        Dim serve As New Thread(Sub()
                                    Try
                                        While listener.IsListening
                                            listener.GetContext().Response.Close()
                                        End While
                                    Catch
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub

    Public Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, Flags).GetValue(Form)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(Form1).GetField(name, Flags).SetValue(Form, value)
    End Sub

    Public Function Invoke(name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, Flags).Invoke(Form, args)
    End Function

    ''' <summary>All that the program wrote to its log file so far.</summary>
    Public Function LogText() As String
        Dim logFile As String = CStr(Field("LogFile"))
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function

    Public Function Count(text As String) As Integer
        Dim logged As String = LogText()
        Return (logged.Length - logged.Replace(text, "").Length) \ text.Length
    End Function

    ''' <summary>Pumps the form's messages until condition holds, for at most 60 seconds.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until As DateTime = DateTime.Now.AddSeconds(60)
        While Not condition()
            If DateTime.Now > until Then Throw New TimeoutException("Timed out waiting for " & what & ". Log:" & vbLf & LogText())
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    Public Sub WaitForLog(text As String)
        WaitFor(Function() LogText().Contains(text), """" & text & """")
    End Sub

    ''' <summary>Waits until n more timer ticks have ended.</summary>
    Public Sub WaitTicks(n As Integer)
        Dim target As Integer = CpuSampleCount() + n
        WaitFor(Function() CpuSampleCount() >= target AndAlso Not CBool(Field("IsChecking")), n & " ticks")
    End Sub

    Private Function CpuSampleCount() As Integer
        Return CType(Field("CpuSamples"), List(Of Double)).Count
    End Function
End Class
