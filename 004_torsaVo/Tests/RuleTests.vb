''' <summary>
''' Checks how the service reads the current half-hour slot, rewrites one day of t.dat and cuts
''' allowed addresses out of the rule's blocked ranges, each test in a fresh working directory where
''' the data files and firewall-rules.txt land.
''' </summary>
Public Class RuleTests
    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
    End Sub

    <Fact>
    Public Sub NowStatusReadsTodaysHalfHourSlot()
        For attempt As Integer = 1 To 2
            Dim before As DateTime = Now
            ' DayOfWeek counts from Sunday as 0; adding 6 mod 7 makes Monday 0 and Sunday 6, the
            ' row order TimeControlStr is expected to use.
            Dim day As Integer = (CInt(before.DayOfWeek) + 6) Mod 7
            ' Two slots per hour: 14:40 gives 14 × 2 + 1 = 29.
            Dim slot As Integer = before.Hour * 2 + If(before.Minute < 30, 0, 1)
            For row As Integer = 0 To 6
                TimeControlStr(row) = New String("0"c, 48)
            Next
            TimeControlStr(day) = New String("0"c, slot) & "1" & New String("0"c, 47 - slot)
            Dim onNow As Boolean = TimeControlNowStatus()
            ' The inverse: every slot 1 but the current one, which must read as off.
            TimeControlStr(day) = New String("1"c, slot) & "0" & New String("1"c, 47 - slot)
            For row As Integer = 0 To 6
                If row <> day Then TimeControlStr(row) = New String("1"c, 48)
            Next
            Dim offNow As Boolean = TimeControlNowStatus()
            ' A half hour that turned meanwhile is tried again.
            If Now.Minute \ 30 <> before.Minute \ 30 Then Continue For
            Assert.True(onNow)
            Assert.False(offNow)
            Exit Sub
        Next
    End Sub

    <Fact>
    Public Sub SetFileChangesOneDayOfAnExistingSchedule()
        TimeControlInitFile()
        Dim slots As String = String.Concat(Enumerable.Repeat("01", 24))
        TimeControlSetFile(2, slots)
        ' The third line of t.dat holds day 2 as "2=" and its 48 slots; "01" repeated alternates
        ' each half hour.
        Assert.Equal("2=" & slots, DeCrypt(File.ReadAllLines(TimeControlFileName)(2)))
    End Sub

    Private Shared Function Allow(ByVal ParamArray addresses() As String) As String
        ' Each call starts again from the full blocked ranges, as the expected values show, so
        ' earlier allowed addresses are blocked again.
        Assert.True(ModRules(addresses.ToList(), Nothing, New List(Of String)))
        Return CreateObject("HNetCfg.FwPolicy2").Rules.Item("rParentalControl").RemoteAddresses
    End Function

    <Fact>
    Public Sub AllowedAddressesSplitTheBlockedRanges()
        ' The first call finds no rule and writes it.
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.3-254.255.255.255", Allow("127.0.0.2"))
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-254.255.255.254", Allow("254.255.255.255"))
        Assert.Equal("0.0.0.1-10.1.2.2,10.1.2.4-127.0.0.0,127.0.0.2-254.255.255.255", Allow("10.1.2.3"))
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-192.168.0.9,192.168.0.11-254.255.255.255", Allow("192.168.0.10", "192.168.0.10", "127.0.0.1"))
        ' A range cut down to one address stays as that address, until that address is allowed too.
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-254.255.255.252,254.255.255.255-254.255.255.255", Allow("254.255.255.253", "254.255.255.254"))
        ' Allowing all three top addresses drops the single-address range; the upper range then
        ' ends at .252.
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-254.255.255.252", Allow("254.255.255.253", "254.255.255.254", "254.255.255.255"))
        Assert.Single(File.ReadAllLines("firewall-rules.txt"))
    End Sub
End Class
