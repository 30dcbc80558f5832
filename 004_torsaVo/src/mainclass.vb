''' <summary>
''' The service's worker, run on Service1's ListenThread: until ServerStop, each minute it reads the
''' schedule and applies the time control.
''' </summary>
Public Class mainclass

    Public Sub MainProcess()
        Settext(False, "worker started.")
        Try
            TimeControlInitFile()
        Catch ex As Exception
            Settext(False, ex.Message)
        End Try
        Do Until ServerStop
            Try
                ReadTimeControlFile()
                TimeControlNow()
            Catch ex As Exception
                Settext(False, ex.Message)
            End Try
            ' A minute, in short steps so that a stop is quick.
            For i As Integer = 1 To 600
                If ServerStop Then Exit Do
                Threading.Thread.Sleep(100)
            Next
        Loop
        Settext(False, "worker ended.")
    End Sub

    ''' <summary>
    ''' Reads the "index=slots" lines that TimeControlInitFile and TimeControlSetFile write into TimeControlStr.
    ''' </summary>
    Private Sub ReadTimeControlFile()
        For Each line As String In IO.File.ReadAllLines(TimeControlFileName)
            line = DeCrypt(line)
            Dim i As Integer = InStr(line, "=")
            If i > 0 Then TimeControlStr(CInt(Left(line, i - 1))) = Mid(line, i + 1)
        Next
    End Sub
End Class
