Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The service's shared state, data files and the steps of a time-control tick.
''' </summary>
Module glbdefine
    ''' <summary>Set by OnStop; the worker ends when it sees it.</summary>
    Public ServerStop As Boolean = False

    Friend TimeControlFileName As String = "C:\ProgramData\rParentControl\t.dat"
    Friend RuleConfigFileName As String = "C:\ProgramData\rParentControl\RO.dat"
    Friend LogFileName As String = "C:\ProgramData\rParentControl\log.txt"
    Public RuleConfigHeader As String = "RULEENABLE"

    ''' <summary>The tray program, which asks for the rule's state when told "rulestatus".</summary>
    Friend remoteIPaddress As IPAddress = IPAddress.Parse("127.0.0.1")
    Friend remoteIPport As Integer = 10078

    Private ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends a time-stamped line to the log; NewLog starts the log anew with it.
    ''' </summary>
    Friend Sub Settext(ByVal NewLog As Boolean, ByVal text As String)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss ") & text.TrimEnd() & vbCrLf
        SyncLock LogLock
            If NewLog Then
                IO.File.WriteAllText(LogFileName, line)
            Else
                IO.File.AppendAllText(LogFileName, line)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the file with one encrypted line, "RULEENABLE=True" or "RULEENABLE=False", as the manager writes it.
    ''' </summary>
    Friend Sub WriteRuleEnableConfg(ByVal ifEnable As Boolean)
        Dim sw As New IO.StreamWriter(RuleConfigFileName, False)
        sw.WriteLine(EnCrypt(RuleConfigHeader & "=" & ifEnable.ToString))
        sw.Close()
        Settext(False, "RO.dat: " & RuleConfigHeader & "=" & ifEnable.ToString)
    End Sub

    Friend Function ReadRuleEnableConfg() As Boolean
        Dim line As String = DeCrypt(IO.File.ReadAllLines(RuleConfigFileName)(0))
        Return CBool(Mid(line, InStr(line, "=") + 1))
    End Function

    ''' <summary>
    ''' Makes the firewall match RO.dat: a missing rule is created with the default reserved addresses,
    ''' then the rule is enabled or disabled as RO.dat says.
    ''' </summary>
    Friend Sub CheckConfig()
        Dim enable As Boolean = ReadRuleEnableConfg()
        Dim found As Boolean = False
        For Each fwRule In CreateObject("HNetCfg.FwPolicy2").Rules
            If fwRule.Name = "rParentalControl" Then
                fwRule.Enabled = enable
                found = True
            End If
        Next
        If Not found Then
            Settext(False, "rule rParentalControl missing, creating it.")
            InitRules(CreateDefaultReservIP())
            CreateObject("HNetCfg.FwPolicy2").Rules.Item("rParentalControl").Enabled = enable
        End If
        Settext(False, "rule rParentalControl enabled: " & enable.ToString)
    End Sub

    Friend Sub SendToRemote(ByVal remoteIPaddress As IPAddress, ByVal remoteport As Integer, ByVal mess As String)
        Dim rec() As Byte = Text.Encoding.Default.GetBytes(mess)
        Using Client As New UdpClient
            Client.Send(rec, rec.Length, New IPEndPoint(remoteIPaddress, remoteport))
        End Using
        Settext(False, "sent " & mess)
    End Sub

    ''' <summary>
    ''' Posts the rule status line to url; a failure is logged.
    ''' </summary>
    Friend Sub UpLoadStatus(ByVal url As String)
        Try
            Using client As New WebClient
                client.UploadString(url, RuleConfigHeader & "=" & ReadRuleEnableConfg().ToString)
            End Using
            Settext(False, "status uploaded.")
        Catch ex As Exception
            Settext(False, "status upload failed: " & ex.Message)
        End Try
    End Sub
End Module
