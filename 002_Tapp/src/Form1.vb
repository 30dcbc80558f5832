' Runs a hidden form that, shortly after start, sends the text "exit" as one UDP datagram to port
' 10078 on the local machine and then ends the process. Load starts Timer1, and its tick starts
' BackgroundWorker1 for the send along with Timer2, whose ticks request cancellation. When the
' worker completes, the process ends. StreamString frames strings for a named-pipe exchange: a
' two-byte big-endian byte count, then UTF-16LE bytes.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.IO.Pipes

Public Class Form1
    Dim remoteIPaddress As IPAddress = IPAddress.Parse("127.0.0.1")
    Dim remoteIPport As Integer = 10078

    ''' <summary>
    ''' Stopping Timer1 first makes this handler run once, so the worker and Timer2 are started a
    ''' single time.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim Started As Boolean = False
        Timer1.Stop()
        Me.Hide()
        If BackgroundWorker1.IsBusy = True Then : Exit Sub : End If
        Timer2.Start()
        BackgroundWorker1.RunWorkerAsync()

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Hide()
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' Connect on a UdpClient only fixes the default destination, so Send needs no address; send
    ''' errors are swallowed, and the text is encoded with the system's default ANSI code page.
    ''' </summary>
    Public Sub SendToRemote(ByVal remoteIPaddress As IPAddress, ByVal remoteport As Integer, ByVal mess As String)
        Dim Client As New UdpClient

        Client.Connect(remoteIPaddress, remoteport)
        Dim rec As [Byte]()
        'Send or Write the data
        rec = Encoding.Default.GetBytes(mess)
        Try
            Client.Send(rec, rec.Length)
        Catch ex As Exception
        End Try
        Client.Close()
    End Sub

    Public Sub MainFunction()
        ' Blocks until it connects, then reads messages until the greeting matches exactly, sends
        ' a path, reads one reply and discards it. Cancellation is checked only after each read
        ' returns.
        Dim pipeClient As NamedPipeClientStream = New NamedPipeClientStream(".", "igrooveuipipe", PipeDirection.InOut, PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.Impersonation)

        pipeClient.Connect()
        Dim ss As StreamString = New StreamString(pipeClient)

        Dim hoi As String = ss.ReadString
        While hoi.CompareTo("I am the one true server!") <> 0
            hoi = ss.ReadString
            If BackgroundWorker1.CancellationPending = True Then
                Exit Sub
            End If
        End While
        ss.WriteString("d:\tmp\textfile.txt")

        hoi = ss.ReadString
        pipeClient.Close()

        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        SendToRemote(remoteIPaddress, remoteIPport, "exit")

    End Sub

    ''' <summary>
    ''' Timer2 is stopped before End, which terminates the whole process.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Timer2.Stop()
        Me.Dispose()
        End
    End Sub

    ''' <summary>
    ''' Each tick only sets CancellationPending, which MainFunction polls.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        BackgroundWorker1.CancelAsync()
    End Sub

    ' Defines the data protocol used to read and write strings on our stream.
    Public Class StreamString
        Private ioStream As Stream
        Private streamEncoding As UnicodeEncoding

        Public Sub New(ByVal ioStream As Stream)
            Me.ioStream = ioStream
            streamEncoding = New UnicodeEncoding(False, False)
        End Sub

        Public Function ReadString() As String
            Dim len As Integer = 0

            ' A header of 0x01 0x04 gives 1*256+4 = 260 bytes, or 130 UTF-16 characters. At end of
            ' stream ReadByte returns -1, so the length goes negative and "" is returned.
            len = ioStream.ReadByte() * 256
            len += ioStream.ReadByte()
            If len >= 0 Then
                Dim inBuffer As Array = Array.CreateInstance(GetType(Byte), len)
                ' A pipe may deliver the bytes in several reads.
                Dim got As Integer = 0
                Do While got < len
                    Dim n As Integer = ioStream.Read(inBuffer, got, len - got)
                    ' A zero-byte read means the stream ended, so the rest of the buffer stays
                    ' zero.
                    If n = 0 Then Exit Do
                    got += n
                Loop

                Return streamEncoding.GetString(inBuffer)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' "abc" encodes to 6 bytes, giving header 0x00 0x06, and the method returns 8, which
        ''' counts the header.
        ''' </summary>
        Public Function WriteString(ByVal outString As String) As Integer
            Dim outBuffer As Byte() = streamEncoding.GetBytes(outString)
            Dim len As Integer = outBuffer.Length
            If (len > UInt16.MaxValue) Then
                len = UInt16.MaxValue
            End If
            ioStream.WriteByte(CType(len \ 256, Byte))
            ioStream.WriteByte(CType(len And 255, Byte))
            ioStream.Write(outBuffer, 0, outBuffer.Length)
            ioStream.Flush()

            Return outBuffer.Length + 2
        End Function
    End Class
End Class
