Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the service as the README starts it, under mono-service in its own data folder.
''' </summary>
Public Class ServiceTests
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Const Data As String = "C:\ProgramData\rParentControl\"

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Private Function Log() As String
        ' Data is not rooted on Linux, so Path.Combine keeps Folder and the whole Windows-style
        ' path becomes one file name inside it, as the service writes it.
        Dim file As String = Path.Combine(Folder, Data & "log.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Private Sub WaitFor(ByVal logText As String)
        ' Polls for up to 15 seconds; the final Assert.Contains then fails showing the log.
        For wait As Integer = 1 To 150
            If Log().Contains(logText) Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains(logText, Log())
    End Sub

    Private Sub Start(Optional ByVal proxy As String = "")
        ' -l names the file that receives the service's process id, which Stop reads; -d makes
        ' Folder its working directory.
        Dim info As New ProcessStartInfo("mono-service", "-l:lock -d:""" & Folder & """ """ & GetType(Service1).Assembly.Location & """") With {.UseShellExecute = False, .WorkingDirectory = Folder}
        ' The service's WebClient follows http_proxy, so the upload meant for the vendor's host
        ' reaches the local listener with an absolute-URL request line.
        info.EnvironmentVariables("http_proxy") = proxy
        Process.Start(info).WaitForExit()
        ' SendToRemote logs "sent rulestatus" once a tick has told the tray, so the wait ends
        ' after the first tick.
        WaitFor("sent rulestatus")
    End Sub

    ' Stops the service as the README does, and returns whether the process ended.
    Private Function [Stop]() As Boolean
        Dim pid As String = IO.File.ReadAllText(Path.Combine(Folder, "lock")).Trim()
        ' kill with no option sends SIGTERM, which mono-service turns into the service's stop.
        Process.Start("kill", pid).WaitForExit()
        For wait As Integer = 1 To 100
            ' A process's /proc entry goes when it exits; this allows ten seconds.
            If Not Directory.Exists("/proc/" & pid) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Sub WriteSchedule(ByVal slot As Char)
        ' Seven encrypted lines, days 0 to 6, each with 48 half-hour slots all set to slot.
        IO.File.WriteAllLines(Path.Combine(Folder, Data & "t.dat"), Enumerable.Range(0, 7).Select(Function(day) EnCrypt(day & "=" & New String(slot, 48))))
    End Sub

    Private Function RuleConfig() As String
        Return DeCrypt(IO.File.ReadAllLines(Path.Combine(Folder, Data & "RO.dat"))(0))
    End Function

    ''' <summary>The service logs its start, writes an empty schedule and runs its first tick.</summary>
    <Fact>
    Public Sub StartRunsTheWorker()
        Start()
        Try
            ' Substring(20) skips the "yyyy-MM-dd HH:mm:ss " stamp that Settext writes first.
            Assert.StartsWith("Service start.", Log().Substring(20))
            Dim schedule() As String = IO.File.ReadAllLines(Path.Combine(Folder, Data & "t.dat")).Select(AddressOf DeCrypt).ToArray()
            ' With no t.dat, the service writes every day with all 48 slots 0, and that schedule
            ' leaves the rule off.
            Assert.Equal(Enumerable.Range(0, 7).Select(Function(day) day & "=" & New String("0"c, 48)), schedule)
            Assert.Equal("RULEENABLE=False", RuleConfig())
        Finally
            [Stop]()
        End Try
    End Sub

    ''' <summary>A tick applies the schedule to RO.dat and the rule, tells the tray and uploads the status.</summary>
    <Fact>
    Public Sub TickAppliesTheSchedule()
        For Each slot As Char In {"1"c, "0"c}
            Dim enabled As String = CStr(slot = "1"c)
            WriteSchedule(slot)
            Using tray As New UdpClient(New IPEndPoint(IPAddress.Loopback, 10078))
                Dim vendor As New TcpListener(IPAddress.Loopback, 0)
                vendor.Start()
                ' AcceptTcpClient blocks, so the fake server waits on a task while the service
                ' starts.
                Dim request As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function() Answer(vendor))
                Start("http://127.0.0.1:" & CType(vendor.LocalEndpoint, IPEndPoint).Port)
                Try
                    tray.Client.ReceiveTimeout = 10000
                    Assert.Equal("rulestatus", Text.Encoding.Default.GetString(tray.Receive(Nothing)))
                    Assert.True(request.Wait(15000))
                    Assert.StartsWith("POST http://www.vendor.example/pc/html5/sys/us.php ", request.Result)
                    ' The body is the RULEENABLE line read back from RO.dat, so it shows the
                    ' schedule was applied before the upload.
                    Assert.EndsWith(vbCrLf & vbCrLf & "RULEENABLE=" & enabled, request.Result)
                    Assert.Equal("RULEENABLE=" & enabled, RuleConfig())
                    Dim rule As String = IO.File.ReadAllLines(Path.Combine(Folder, "firewall-rules.txt")).Single()
                    Assert.Contains("Name=rParentalControl" & vbTab, rule)
                    Assert.Contains("Enabled=" & enabled & vbTab, rule)
                Finally
                    ' Stopping in Finally keeps a failed assertion from leaving the service
                    ' running into the next round.
                    [Stop]()
                    vendor.Stop()
                End Try
            End Using
        Next
    End Sub

    ' Takes one HTTP request as the vendor's server would, and returns its head and body.
    Private Shared Function Answer(ByVal vendor As TcpListener) As String
        Using client As TcpClient = vendor.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
            Dim received As String = ""
            Dim buffer(4095) As Byte
            Do Until received.Contains(vbCrLf & vbCrLf)
                received &= Text.Encoding.UTF8.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length))
            Loop
            ' A client that sent Expect: 100-continue may hold the body back until this interim
            ' reply; 25 is its byte count.
            If received.Contains("Expect: 100-continue") Then stream.Write(Text.Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf), 0, 25)
            ' "Content-Length:" is 15 characters, so the rest is the number, which CInt parses
            ' past the leading space.
            Dim length As Integer = CInt(received.Split({vbCrLf}, StringSplitOptions.None).First(Function(line) line.StartsWith("Content-Length:")).Substring(15))
            ' Content-Length counts bytes, so the body so far is measured as UTF-8 bytes, not
            ' characters.
            Do While Text.Encoding.UTF8.GetByteCount(received.Substring(received.IndexOf(vbCrLf & vbCrLf) + 4)) < length
                received &= Text.Encoding.UTF8.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length))
            Loop
            Dim ok() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
            stream.Write(ok, 0, ok.Length)
            Return received
        End Using
    End Function

    ''' <summary>Kill stops the worker, the log says so and the process ends.</summary>
    <Fact>
    Public Sub StopEndsTheService()
        Start()
        Assert.True([Stop](), "the service did not end")
        Assert.Contains("Start to stop worker..." & vbCrLf, Log())
        Assert.Contains("stop signal send." & vbCrLf, Log())
    End Sub
End Class
