''' <summary>
''' Keeps a weekly on/off schedule of half-hour slots, saves it to a file one encrypted "index=row"
''' line per day, and works out whether the current slot is on. TimeControlInitFile writes the file
''' only when it is missing, and TimeControlSetFile rewrites it with one day replaced.
''' TimeControlNow reads the current slot through TimeControlNowStatus, then passes the result on
''' and reports it.
''' </summary>
Module timecontrol

    ''' <summary>
    ''' Seven rows, Monday at 0 through Sunday at 6, each with 48 characters, one per half-hour from
    ''' midnight.
    ''' </summary>
    Public TimeControlStr() As String = {"000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000", _
                                        "000000000000000000000000000000000000000000000000"}

    Public Sub TimeControlInitFile()
        Dim writer As System.IO.StreamWriter
        Dim i As Integer

        ' An existing file is left untouched, so a saved schedule is not reset to all zeros.
        If System.IO.File.Exists(TimeControlFileName) = False Then
            writer = New System.IO.StreamWriter(TimeControlFileName, False)

            For i = 0 To TimeControlStr.Length - 1
                writer.WriteLine(EnCrypt(CStr(i) & "=" & TimeControlStr(i)))
            Next i
            writer.Close()
        End If

    End Sub
    Public Sub TimeControlSetFile(ByVal d As Integer, ByVal s As String)
        Dim writer As System.IO.StreamWriter
        Dim i As Integer

        ' Rewrites the whole file: day d gets s, the other days keep TimeControlStr.
        writer = New System.IO.StreamWriter(TimeControlFileName, False)

        ' Lines come out in the same order and "index=row" form as TimeControlInitFile, and the
        ' in-memory array is not changed here.
        For i = 0 To TimeControlStr.Length - 1
            If i = d Then
                writer.WriteLine(EnCrypt(CStr(i) & "=" & s))
            Else
                writer.WriteLine(EnCrypt(CStr(i) & "=" & TimeControlStr(i)))
            End If

        Next i
        writer.Close()

    End Sub

    Public Function TimeControlNowStatus() As Boolean
        Dim dayindex As Integer
        Dim hourindex As Integer
        Dim timeindex As Integer

        ' DayOfWeek counts Sunday as 0, so it is remapped to a Monday-first index.
        Select Case Today.DayOfWeek
            Case DayOfWeek.Monday
                dayindex = 0
            Case DayOfWeek.Tuesday
                dayindex = 1
            Case DayOfWeek.Wednesday
                dayindex = 2
            Case DayOfWeek.Thursday
                dayindex = 3
            Case DayOfWeek.Friday
                dayindex = 4
            Case DayOfWeek.Saturday
                dayindex = 5
            Case DayOfWeek.Sunday
                dayindex = 6
        End Select
        hourindex = Now.Hour

        ' For example, at 14:45 the index is 14 * 2 + 1 = 29.
        If Now.Minute < 30 Then
            timeindex = hourindex * 2
        Else
            timeindex = hourindex * 2 + 1
        End If
        ' Mid counts from 1, so index 29 reads character 30; CBool turns "1" into True and "0"
        ' into False.
        Return CBool(Mid((TimeControlStr(dayindex)), timeindex + 1, 1))

    End Function

    Public Sub TimeControlNow()
        ' The status is worked out first, then the config is checked and the rule status is
        ' reported.
        WriteRuleEnableConfg(TimeControlNowStatus)
        CheckConfig()
        SendToRemote(remoteIPaddress, remoteIPport, "rulestatus")
        UpLoadStatus("http://www.vendor.example/pc/html5/sys/us.php")
    End Sub

End Module
