Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the built program under mono and checks that it sends the datagram "exit" to loopback
''' port 10078 and then ends without help.
''' </summary>
Public Class ExitCommandTests
    ''' <summary>The program started as the README says hides, sends "exit" to 127.0.0.1:10078 and ends.</summary>
    <Fact>
    Public Sub StartSendsExitAndQuits()
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 10078))
            ' Receive throws after 15 seconds with nothing sent, which fails the test instead of
            ' hanging it.
            listener.Client.ReceiveTimeout = 15000
            Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(Tapp.Form1).Assembly.Location & """") With {.UseShellExecute = False})
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Assert.Equal("exit", Text.Encoding.Default.GetString(listener.Receive(from)))
            Assert.True(program.WaitForExit(10000), "the program did not end by itself")
        End Using
    End Sub
End Class
