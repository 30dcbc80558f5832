<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ManagerTests
    Implements IDisposable

    Private ReadOnly Dialogs As New Dialogs

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogs.Dispose()
    End Sub

    Private Shared Function Rule() As Object
        Return CreateObject("HNetCfg.FwPolicy2").Rules.Item("rParentalControl")
    End Function

    Private Shared Function Items(ByVal list As ListBox) As String()
        Return list.Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToArray()
    End Function

    ' Picks a row as a click does.
    Private Shared Sub Pick(ByVal list As ListBox, ByVal index As Integer)
        list.SelectedIndex = index
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
    End Sub

    Private Sub Add(ByVal manager As frmManager, ByVal site As String, ByVal name As String)
        Dialogs.Answers.Enqueue(name)
        manager.TextBox1.Text = site
        manager.btn_AddUrl.PerformClick()
    End Sub

    Private Function OpenWithTwoSites() As frmManager
        OpenWithTwoSites = Dialogs.Open()
        Add(OpenWithTwoSites, "127.0.0.5", "five")
        Add(OpenWithTwoSites, "127.0.0.9", "nine")
    End Function

    ''' <summary>A fresh folder gets its data files and the block rule; the box shows the rule's state.</summary>
    <Fact>
    Public Sub OpeningCreatesFilesAndRule()
        Dim manager As frmManager = Dialogs.Open()
        Assert.Empty(manager.lbox_URL.Items)
        Assert.Equal({"203.0.113.10", "203.0.113.11", "203.0.113.12", "203.0.113.13", "203.0.113.11"}, Items(manager.lbox_RevIP))
        For Each name As String In {"wu", "wt", "wi", "ri", "co"}
            Assert.True(File.Exists("C:\ProgramData\rParentControl\" & name & ".dat"))
        Next
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-203.0.113.9,203.0.113.14-254.255.255.255", Rule().RemoteAddresses)
        Assert.True(manager.cBox_EnableBox.Checked)
        Assert.False(manager.CheckBox_QQ.Checked)
        Assert.Empty(Dialogs.Messages)
    End Sub

    ''' <summary>Added sites are listed with their names, allowed by the rule and read back on the next start.</summary>
    <Fact>
    Public Sub AddingSitesAllowsTheirAddresses()
        Dim manager As frmManager = Dialogs.Open()
        Add(manager, "127.0.0.9", "nine")
        Add(manager, "127.0.0.5", "")
        Assert.Equal({"127.0.0.9", "127.0.0.5"}, Items(manager.lbox_URL))
        Assert.Equal({"nine", "my web"}, Items(manager.lbox_Tittle))
        Assert.Equal({"127.0.0.5", "127.0.0.9"}, Items(manager.lbox_IP))
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-127.0.0.4,127.0.0.6-127.0.0.8,127.0.0.10-203.0.113.9,203.0.113.14-254.255.255.255", Rule().RemoteAddresses)
        manager.Close()

        manager = Dialogs.Open()
        Assert.Equal({"127.0.0.9", "127.0.0.5"}, Items(manager.lbox_URL))
        Assert.Equal({"nine", "my web"}, Items(manager.lbox_Tittle))
        Assert.Equal({"127.0.0.5", "127.0.0.9"}, Items(manager.lbox_IP))
        Assert.Empty(Dialogs.Messages)

        ' A rule that cannot be written leaves the lists as they were.
        File.Delete("firewall-rules.txt")
        Directory.CreateDirectory("firewall-rules.txt")
        Add(manager, "127.0.0.7", "seven")
        Assert.StartsWith("写入规则时出现错误", Dialogs.Messages.Single())
        Assert.Equal({"127.0.0.9", "127.0.0.5"}, Items(manager.lbox_URL))
        Assert.Equal({"127.0.0.5", "127.0.0.9"}, Items(manager.lbox_IP))
    End Sub

    ''' <summary>The placeholder and a name without a dot are refused with their messages.</summary>
    <Fact>
    Public Sub PlaceholderAndNameWithoutDotAreRefused()
        Dim manager As frmManager = Dialogs.Open()
        manager.btn_AddUrl.PerformClick()
        Add(manager, "localhost", "local")
        Assert.Equal({"请输入网站域名如：www.baidu.com  不要输入域名前面和后面的其他字符。", "输入的网站网址错误，应该类似 www.baidu.com"}, Dialogs.Messages)
        Assert.Empty(manager.lbox_URL.Items)
        Assert.Empty(File.ReadAllLines("C:\ProgramData\rParentControl\wu.dat"))
    End Sub

    ''' <summary>A sixth site needs a GROUPID above 1 in co.dat; without it the purchase message shows.</summary>
    <Fact>
    Public Sub FreeVersionStopsAtFiveSites()
        Dim manager As frmManager = Dialogs.Open()
        For i As Integer = 1 To 5
            manager.lbox_URL.Items.Add("site" & i & ".example")
        Next
        SaveListBoxToFile(WhiteUrlFileName, manager.lbox_URL)

        ' The shop page then goes to Process.Start, which Mono 6.8 cannot hand a URL to.
        Try
            Add(manager, "127.0.0.6", "six")
        Catch ex As ComponentModel.Win32Exception
        End Try
        Assert.Equal({PayMesseage}, Dialogs.Messages)
        Assert.Equal(5, manager.lbox_URL.Items.Count)

        File.WriteAllText(ConfigFileName, EnCrypt("GROUPID=2") & vbCrLf)
        Add(manager, "127.0.0.6", "six")
        Assert.Equal(6, manager.lbox_URL.Items.Count)
        Assert.Single(Dialogs.Messages)
    End Sub

    ''' <summary>Deleting a site removes it, its name and its address from the lists, the files and the rule.</summary>
    <Fact>
    Public Sub DeletingSiteBlocksItsAddressAgain()
        Dim manager As frmManager = OpenWithTwoSites()
        Pick(manager.lbox_URL, 0)
        manager.btn_DeleteUrl.PerformClick()
        Assert.Equal({"127.0.0.9"}, Items(manager.lbox_URL))
        Assert.Equal({"nine"}, Items(manager.lbox_Tittle))
        Assert.Equal({"127.0.0.9"}, Items(manager.lbox_IP))
        Assert.Equal("0.0.0.1-127.0.0.0,127.0.0.2-127.0.0.8,127.0.0.10-203.0.113.9,203.0.113.14-254.255.255.255", Rule().RemoteAddresses)
        FullFillListBox(WhiteUrlFileName, manager.lbox_Temp)
        Assert.Equal({"127.0.0.9"}, Items(manager.lbox_Temp))
    End Sub

    ''' <summary>The box turns the rule on and off; with no rule RO.dat records the choice.</summary>
    <Fact>
    Public Sub EnableBoxSwitchesRule()
        Dim manager As frmManager = Dialogs.Open()
        manager.cBox_EnableBox.Checked = False
        Assert.False(Rule().Enabled)
        manager.cBox_EnableBox.Checked = True
        Assert.True(Rule().Enabled)

        CreateObject("HNetCfg.FwPolicy2").Rules.Remove("rParentalControl")
        manager.cBox_EnableBox.Checked = False
        Assert.Equal("RULEENABLE=False", DeCrypt(File.ReadAllLines(RuleConfigFileName).Single()))
    End Sub

    ''' <summary>With QGuard.exe beside the program the box writes QR.dat; without it, it says so and unticks.</summary>
    <Fact>
    Public Sub QQBoxNeedsQGuard()
        Dim manager As frmManager = Dialogs.Open()
        manager.CheckBox_QQ.Checked = True
        Assert.Equal({"未找到文件QGuard.exe！设置无效。"}, Dialogs.Messages)
        Assert.False(manager.CheckBox_QQ.Checked)
        Assert.False(File.Exists(QRConfigFileName))

        Dim qguard As String = Application.StartupPath + "\QGuard.exe"
        File.WriteAllText(qguard, "")
        Try
            manager.CheckBox_QQ.Checked = True
            Assert.Equal("QRENABLE=True", DeCrypt(File.ReadAllLines(QRConfigFileName).Single()))
            manager.CheckBox_QQ.Checked = False
            Assert.Equal("QRENABLE=False", DeCrypt(File.ReadAllLines(QRConfigFileName).Single()))
        Finally
            File.Delete(qguard)
        End Try
        Assert.Single(Dialogs.Messages)
    End Sub

    ''' <summary>Picking a site picks its name and the reverse; the hidden button swaps names and addresses.</summary>
    <Fact>
    Public Sub PickingSiteOrNamePicksTheOther()
        Dim manager As frmManager = OpenWithTwoSites()
        Pick(manager.lbox_URL, 1)
        Assert.Equal(1, manager.lbox_Tittle.SelectedIndex)
        Assert.True(manager.btn_DeleteUrl.Enabled)
        Pick(manager.lbox_Tittle, 0)
        Assert.Equal(0, manager.lbox_URL.SelectedIndex)

        manager.btn_IPlistboxshow.Visible = True
        manager.btn_IPlistboxshow.PerformClick()
        Assert.True(manager.lbox_IP.Visible)
        Assert.False(manager.lbox_Tittle.Visible)
        manager.btn_IPlistboxshow.PerformClick()
        Assert.False(manager.lbox_IP.Visible)
        Assert.True(manager.lbox_Tittle.Visible)
    End Sub
End Class
