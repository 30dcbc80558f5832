''' <summary>
''' Manages a website whitelist shown in three list boxes. URLs and their titles are kept
''' index-aligned, while the IP list holds the resolved addresses of all URLs pooled together.
''' Adding or deleting a URL resolves it through DNS and updates the IP list. It then passes that
''' list, a snapshot of the old addresses and lbox_RevIP to ModRules, and either rolls the lists
''' back on failure or writes all three lists to their files. The load handler fills the lists from
''' files, makes sure a rule named "rParentalControl" exists, and sets both checkboxes while
''' globalFirstLoad is True so their change handlers do nothing. A second checkbox records a setting
''' through WriteQREnableConfg and ends the QGuard processes when it is cleared.
''' </summary>
Public Class frmManager

    ''' <summary>
    ''' Set only while CheckBox_QQ_CheckedChanged resets its own checkbox, so that the nested change
    ''' event returns at once instead of running the handler again.
    ''' </summary>
    Dim selfcheck As Boolean = False

    Private Sub cBox_EnableBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cBox_EnableBox.CheckedChanged
        ' The load handler assigns Checked from RuleEnabled, and this guard keeps that assignment
        ' from calling EnableRule.
        If globalFirstLoad = True Then
            Exit Sub
        End If
        EnableRule(cBox_EnableBox.Checked)
        Exit Sub
    End Sub

    Private Sub btn_AddUrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_AddUrl.Click
        ' The box still holds its prompt text, so nothing was typed.
        If TextBox1.Text = "请输入网站域名如：www.baidu.com" Then
            MsgBox(TextBox1.Text & "  不要输入域名前面和后面的其他字符。")
            Exit Sub
        End If

        Dim tempstr, url As String
        Dim i As Integer
        Dim UrlStrings(), IpStrings(), TittleStrings() As String
        Dim sin As System.Net.IPAddress
        Dim IpAddress() As System.Net.IPAddress
        Dim valueNew As Object
        Dim blRevdUrl As Boolean
        Dim IpModed As Boolean


        url = ""
        ' With an empty list the bound is -1, which gives an empty array; these snapshots are
        ' filled below and used to restore the IP list if ModRules fails.
        ReDim UrlStrings(lbox_URL.Items.Count - 1)
        ReDim TittleStrings(lbox_URL.Items.Count - 1)
        ReDim IpStrings(lbox_IP.Items.Count - 1)

        GetConfigs()

        ' Free-tier cap: with GROUPID_NOW at 1 and five URLs already listed, the sixth add is
        ' refused and a purchase page is opened instead.
        If GROUPID_NOW <= 1 AndAlso lbox_URL.Items.Count >= 5 Then
            MsgBox("免费版本最多添加5条网址。如需更多，请购买服务费，每月仅需一元。")
            Process.Start("http://www.shop.example/pc/html5/member/buysoft.php")
            Exit Sub
        End If

        ' getURL fills url by reference from the typed text; the add only proceeds when it returns
        ' True.
        If getURL(TextBox1.Text, url) Then
            blRevdUrl = False
            If (lbox_URL.Items.Count > 0) Then
                i = 0
                For Each valueNew In lbox_URL.Items
                    If (StrComp(url, valueNew.ToString, CompareMethod.Text) = 0) Then
                        blRevdUrl = True
                    End If
                    UrlStrings(i) = valueNew.ToString
                    i = i + 1
                Next

                i = 0
                For Each valueNew In lbox_IP.Items
                    IpStrings(i) = valueNew.ToString
                    i = i + 1
                Next

                i = 0
                For Each valueNew In lbox_Tittle.Items
                    TittleStrings(i) = valueNew.ToString
                    i = i + 1
                Next
            End If

            If (blRevdUrl) Then
                Exit Sub
            End If

            IpModed = False
            Try
                ' Resolving before adding means an unknown host throws here and nothing is added
                ' to any list.
                IpAddress = Net.Dns.GetHostAddresses(url)

                lbox_URL.Items.Add(url)

                ' Every address the host resolves to is appended, so one URL can add several IP
                ' entries.
                For Each sin In IpAddress
                    lbox_IP.Items.Add(sin.ToString)
                Next

                SortStr(lbox_IP, lbox_Temp)
                IpModed = True
            Catch ex As Exception
                MsgBox("错误：" & ex.Message & "网址输入错误了？", , "错误提示")
            End Try

            If IpModed Then
                ' If the rule update fails, the URL and its addresses are removed again and none of
                ' the three files are saved.
                If ModRules(lbox_IP, IpStrings, lbox_RevIP) = False Then
                    lbox_URL.Items.Remove(url)
                    lbox_IP.Items.Clear()
                    lbox_IP.Items.AddRange(IpStrings)
                    Exit Sub
                End If

                ' The name is asked for only after ModRules succeeds; cancelling returns an empty
                ' string, which falls back to the default.
                tempstr = InputBox("请输入网址的名称备注（请用拼音或者英文）", "网站名称", "my web")

                If (tempstr = "") Then
                    tempstr = "my web"
                End If

                ' Appended last, just like the URL, so both lists keep the same index for this
                ' site.
                lbox_Tittle.Items.Add(tempstr)

                ' All three files are written together only after every list has been updated.
                SaveListBoxToFile(WhiteUrlFileName, lbox_URL)
                SaveListBoxToFile(WhiteUrlTittleFileName, lbox_Tittle)
                SaveListBoxToFile(WhiteIpFileName, lbox_IP)
            End If
        End If
        Exit Sub
    End Sub

    Private Sub btn_IPlistboxshow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_IPlistboxshow.Click
        ' The title and IP lists share one spot on the form; the button text names what the next
        ' click will show.
        If (lbox_Tittle.Visible) Then
            lbox_Tittle.Visible = False
            lbox_IP.Visible = True
            btn_IPlistboxshow.Text = "显示网站名称"
        Else
            lbox_Tittle.Visible = True
            lbox_IP.Visible = False
            btn_IPlistboxshow.Text = "显示网站IP"
        End If
    End Sub

    Private Sub frmManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stays True until the end of loading so that setting the checkboxes below does not run
        ' their change handlers.
        globalFirstLoad = True
        Dim blru As Boolean
        Dim ps() As Process
        Dim p As Process

        blru = True

        ConfigFileExist()

        FullFillListBox(WhiteUrlFileName, lbox_URL)

        FullFillListBox(WhiteUrlTittleFileName, lbox_Tittle)

        FullFillListBox(WhiteIpFileName, lbox_IP)

        FullFillListBox(RevIPFileName, lbox_RevIP)

        ' The rule is created from lbox_RevIP only when it is missing, so it has to come after
        ' that list is loaded from its file.
        If ExistRules("rParentalControl") = False Then
            InitRules(lbox_RevIP)
        End If

        BackUpRules("rParentalControl", BackRulesStr)

        cBox_EnableBox.Checked = RuleEnabled("rParentalControl")

        ps = Process.GetProcesses
        For Each p In ps
            ' Process names are compared without case; a running QGuard process marks the checkbox
            ' as on.
            If StrComp(p.ProcessName, "QGuard", CompareMethod.Text) = 0 Then
                CheckBox_QQ.Checked = True
                Exit For
            End If
        Next p

        ToolStripStatusLabel1.Text = "以上显示允许访问的网站白名单。"
        globalFirstLoad = False
        Exit Sub
    End Sub

    Private Sub lbox_URL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbox_URL.Click
        btn_DeleteUrl.Enabled = True
        ' Selecting a URL selects the title at the same index, which relies on the two lists
        ' staying aligned.
        lbox_Tittle.SelectedIndex = lbox_URL.SelectedIndex
    End Sub

    Private Sub lbox_URL_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbox_URL.SelectedIndexChanged

    End Sub

    Private Sub lbox_Tittle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbox_Tittle.Click
        lbox_URL.SelectedIndex = lbox_Tittle.SelectedIndex
        btn_DeleteUrl.Enabled = True
    End Sub

    Private Sub lbox_Tittle_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbox_Tittle.SelectedIndexChanged

    End Sub

    Private Sub btn_DeleteUrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_DeleteUrl.Click
        Dim url As String
        Dim ip As System.Net.IPAddress
        Dim ipax() As System.Net.IPAddress
        Dim i, cxx As Integer
        Dim tempstr, urlstr As String
        Dim successed As Boolean
        Dim valueNew, valueURL, valueIP, valuetittle As Object
        Dim UrlStrings(), IpStrings(), TittleStrings() As String

        ' Deleting needs a selected URL; otherwise nothing happens.
        If lbox_URL.SelectedItem Is Nothing Then
            Exit Sub
        End If

        url = lbox_URL.SelectedItem.ToString

        ReDim UrlStrings(lbox_URL.Items.Count - 1)
        ReDim IpStrings(lbox_IP.Items.Count - 1)
        ReDim TittleStrings(lbox_Tittle.Items.Count - 1)

        successed = False

        ' backup old data
        i = 0
        For Each valueURL In lbox_URL.Items
            UrlStrings(i) = valueURL.ToString
            i = i + 1
        Next

        i = 0
        For Each valueIP In lbox_IP.Items
            IpStrings(i) = valueIP.ToString
            i = i + 1
        Next

        i = 0
        For Each valuetittle In lbox_Tittle.Items
            TittleStrings(i) = valuetittle.ToString
            i = i + 1
        Next

        Try
            ' The host is resolved again, so only the addresses it returns now are removed; any
            ' other addresses stored when it was added stay in the IP list.
            ipax = Net.Dns.GetHostAddresses(url)

            For Each ip In ipax
                tempstr = ip.ToString()

                For Each valueNew In lbox_IP.Items
                    ' One matching entry is removed per address. The jump leaves the inner loop at
                    ' once, because enumerating the Items collection after changing it would
                    ' throw.
                    If StrComp(valueNew, tempstr, CompareMethod.Text) = 0 Then
                        lbox_IP.Items.Remove(tempstr)
                        GoTo tag1
                    End If
                Next

tag1:
            Next

            successed = True
        Catch ex As Exception
            MsgBox("错误：" & ex.Message & "根据网址获得IP地址失败，请重试或寻求帮助", , "错误提示")
        End Try

        If successed Then
            ' On success the URL and its title are removed at the same index so the lists stay
            ' aligned; otherwise all three lists are rebuilt from the snapshots.
            If ModRules(lbox_IP, IpStrings, lbox_RevIP) Then
                cxx = lbox_URL.SelectedIndex

                lbox_URL.Items.RemoveAt(cxx)
                lbox_Tittle.Items.RemoveAt(cxx)
            Else

                i = 0
                lbox_URL.Items.Clear()
                For Each urlstr In UrlStrings
                    lbox_URL.Items.Add(UrlStrings(i))
                    i = i + 1
                Next

                i = 0
                lbox_IP.Items.Clear()
                For Each valuetittle In IpStrings
                    lbox_IP.Items.Add(IpStrings(i))
                    i = i + 1
                Next

                i = 0
                lbox_Tittle.Items.Clear()
                For Each valuetittle In TittleStrings
                    lbox_Tittle.Items.Add(TittleStrings(i))
                    i = i + 1
                Next
            End If

            ' Files are written in both branches, so after a rollback they get the restored
            ' contents.
            SaveListBoxToFile(WhiteUrlFileName, lbox_URL)
            SaveListBoxToFile(WhiteUrlTittleFileName, lbox_Tittle)
            SaveListBoxToFile(WhiteIpFileName, lbox_IP)
        End If
    End Sub

    Private Sub CheckBox_QQ_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_QQ.CheckedChanged
        Dim extfilename As String
        Dim ps() As Process
        Dim p As Process

        If (globalFirstLoad) Then
            Exit Sub
        End If

        If (selfcheck) Then
            Exit Sub
        End If

        ' The helper is expected in the application's startup folder; without it the setting is
        ' refused.
        extfilename = Application.StartupPath + "\QGuard.exe"

        If System.IO.File.Exists(extfilename) Then
            WriteQREnableConfg(CheckBox_QQ.Checked)

            ' Clearing the box ends every running process with that name, compared without case.
            If (CheckBox_QQ.Checked = False) Then
                ps = Process.GetProcesses
                For Each p In ps
                    If StrComp(p.ProcessName, "QGuard", CompareMethod.Text) = 0 Then
                        p.Kill()
                    End If
                Next p
            End If
            Exit Sub
        End If

        MsgBox("未找到文件QGuard.exe！设置无效。")

        ' The flag stops the nested change event from running this handler again while the box is
        ' reset to unchecked.
        selfcheck = True
        CheckBox_QQ.Checked = False
        selfcheck = False
    End Sub

End Class
