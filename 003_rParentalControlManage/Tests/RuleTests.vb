''' <summary>
''' Tests the manager's helpers without its form: getURL keeping only the host, ModRules cutting
''' allowed addresses out of the blocked ranges, and the encrypted list file's round trip. The
''' Dialogs fixture closes and records message boxes and gives each test a fresh working directory.
''' </summary>
Public Class RuleTests
    Implements IDisposable

    Private ReadOnly Dialogs As New Dialogs

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogs.Dispose()
    End Sub

    Private Shared Function Allow(ByVal ParamArray addresses() As String) As String
        Dim allowed As New ListBox
        allowed.Items.AddRange(addresses)
        ' The empty string array and the fresh ListBox fill ModRules' other two parameters; each
        ' call rebuilds from the same blocked ranges, as every expected value shows.
        Assert.True(ModRules(allowed, New String() {}, New ListBox))
        Return CreateObject("HNetCfg.FwPolicy2").Rules.Item(GlobalRulesName).RemoteAddresses
    End Function

    <Fact>
    Public Sub GetUrlKeepsTheHostOnly()
        Dim host As String = ""
        Assert.True(getURL("http://www.example.com/page", host))
        Assert.Equal("www.example.com", host)
        Assert.True(getURL("www.example.org/page", host))
        Assert.Equal("www.example.org", host)
        Assert.True(getURL("www.example.net", host))
        Assert.Equal("www.example.net", host)
        Assert.False(getURL("localhost", host))
        Assert.False(getURL("", host))
        ' Only the two refused inputs show a message, recorded by Dialogs.
        Assert.Equal(2, Dialogs.Messages.Count)
    End Sub

    <Fact>
    Public Sub AllowedAddressesSplitTheBlockedRanges()
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.3-254.255.255.255", Allow("127.0.0.2"))
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-254.255.255.254", Allow("254.255.255.255"))
        Assert.Equal("0.0.0.1-10.1.2.2,10.1.2.4-127.0.0.0,127.0.0.2-254.255.255.255", Allow("10.1.2.3"))
        ' An address already allowed, or in no blocked range, changes nothing.
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-192.168.0.9,192.168.0.11-254.255.255.255", Allow("192.168.0.10", "192.168.0.10", "127.0.0.1"))
        ' A range cut down to one address stays as that address; later addresses pass over it.
        Assert.Equal("0.0.0.1-10.0.0.0,10.0.0.3-10.0.0.3,10.0.0.5-10.0.0.8,10.0.0.10-127.0.0.0,127.0.0.2-254.255.255.255", Allow("10.0.0.1", "10.0.0.4", "10.0.0.2", "10.0.0.9", "10.0.0.1"))
    End Sub

    <Fact>
    Public Sub ListFileIsEncryptedAndReadBack()
        Dim list As New ListBox
        list.Items.AddRange({"www.example.com", "我的网站"})
        SaveListBoxToFile("list.dat", list)
        Dim lines() As String = File.ReadAllLines("list.dat")
        Assert.Equal(2, lines.Length)
        ' One line per item, with the text not visible in it.
        Assert.DoesNotContain("example", lines(0))
        Assert.NotEqual(EnCrypt("www.example.com"), EnCrypt("www.example.com"))
        FullFillListBox("list.dat", list)
        ' Items come back in order, the Chinese name included, through UTF-8.
        Assert.Equal({"www.example.com", "我的网站"}, list.Items.Cast(Of String)().ToArray())
    End Sub
End Class
