''' <summary>
''' Computes the complement of a list of reserved IPv4 addresses and stores it as the remote address
''' list of a Windows Firewall rule that blocks outbound TCP to port 80. InitRules calls ModRules.
''' ModRules pads every address to three digits per octet, so plain string comparison orders
''' addresses numerically. It then cuts each address out of a starting set of ranges, using
''' GetBefore and GetAfter to step one address down or up. ModOutBoundBlock strips the padding,
''' joins the ranges with commas and updates the rule named rParentalControl through the
''' HNetCfg.FwPolicy2 COM object, falling back to WriteRule for one HRESULT.
''' </summary>
Module RuleFuncs
    ' windows local firewall
    Public Const NET_FW_IP_PROTOCOL_TCP = 6
    Public Const NET_FW_IP_PROTOCOL_UDP = 17
    Public Const NET_FW_RULE_DIR_IN = 1
    Public Const NET_FW_RULE_DIR_OUT = 2
    Public Const NET_FW_ACTION_BLOCK = 0
    Public Const NET_FW_ACTION_ALLOW = 1

    ''' <summary>
    ''' Returns the built-in reserved addresses in unpadded dotted form, ready to be passed to
    ''' InitRules.
    ''' </summary>
    Friend Function CreateDefaultReservIP() As System.Collections.Generic.List(Of String)
        Dim li As New System.Collections.Generic.List(Of String)
        li.Add("203.0.113.10")
        li.Add("203.0.113.11")
        li.Add("203.0.113.12")
        li.Add("203.0.113.13")
        li.Add("203.0.113.14")
        li.Add("203.0.113.15")
        ' The repeated .11 changes nothing: after sorting it follows its first copy, which has
        ' already been cut out, so in ModRules it reaches case three with the address lying in a
        ' gap.
        li.Add("203.0.113.11")
        Return li
    End Function

    ''' <summary>
    ''' Passes an empty first list and Nothing as the old rule list, so only the addresses in
    ''' revListBOX are cut out of the blocked ranges.
    ''' </summary>
    Friend Function InitRules(ByVal revListBOX As System.Collections.Generic.List(Of String)) As Boolean
        Dim li As New System.Collections.Generic.List(Of String)
        '初始化网段
        Dim oldrules() As String = Nothing


        Try
            ' A non-numeric octet makes CInt throw inside ModRules, which lands in the Catch
            ' below; the Boolean that ModRules returns is not checked.
            ModRules(li, oldrules, revListBOX)

            Return True
        Catch ex As Exception
            Settext(False, "初始化规则时出现错误" + ControlChars.CrLf + ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Both lists are merged into one set of addresses to exclude from the blocked ranges; the
    ''' result is whatever ModOutBoundBlock returns for the final list.
    ''' </summary>
    Friend Function ModRules(ByVal inlboxIP As System.Collections.Generic.List(Of String), _
                            ByRef OldRIPlist() As String, ByVal lboxTmpRevIP As System.Collections.Generic.List(Of String)) As Boolean

        '将一个一个的端换掉。只需要放入两个端，一是连接其中的数，一个作为排序参考的IP地址

        '将IP表以段的首地址为记录排序，转化结果。转化结果作为段的首，新建一个段连接到前一段的末。
        '将从小到大开始查找，如果相覆盖则计入序列，如有交集，则扩大交集，然后转一圈。
        Dim ip As Integer
        Dim ipChar As String
        Dim oldrulescount As Integer
        Dim i, j, k As Integer
        Dim li As New System.Collections.Generic.List(Of String)
        Dim tmpstr As String
        Dim FirstIPlist() As String
        Dim flagIPin As Boolean
        Dim oldRIPstr As String
        Dim oldRIPPlist() As String = Nothing

        Dim Totallist As New System.Collections.Generic.List(Of String)
        For Each tmpstr In inlboxIP
            Totallist.Add(tmpstr)
        Next
        For Each tmpstr In lboxTmpRevIP
            Totallist.Add(tmpstr)
        Next

        ' One slot per input address; with no input the array is empty and the two default ranges
        ' go out unchanged.
        ReDim FirstIPlist(Totallist.Count - 1)
        ip = 0
        For Each tmpstr In Totallist
            tmpstr = tmpstr.Trim((" " & ControlChars.Cr & ControlChars.CrLf & ControlChars.CrLf & ControlChars.Tab).ToCharArray())
            k = InStr(tmpstr, ".")

            '将翻转的结果输出到临时的规则表中
            While k > 0
                ipChar = Mid(tmpstr, 1, k - 1)
                Select Case Len(ipChar)
                    Case 1
                        ipChar = "00" & ipChar
                    Case 2
                        ipChar = "0" & ipChar

                End Select
                tmpstr = Mid(tmpstr, k + 1)
                k = InStr(tmpstr, ".")
                If k > 0 Then
                    ipChar = ipChar & "."
                End If
                FirstIPlist(ip) &= ipChar
            End While
            ' CInt drops leading zeros from the last octet before padding, so "010" and "10" both
            ' give "010"; a non-numeric value throws.
            ipChar = CStr(CInt(tmpstr))
            Select Case Len(ipChar)
                Case 1
                    ipChar = "00" & ipChar
                Case 2
                    ipChar = "0" & ipChar

            End Select
            FirstIPlist(ip) &= "." & ipChar
            ip += 1

        Next

        '以起始IP为标准排序
        Array.Sort(FirstIPlist)


        If IsNothing(OldRIPlist) = False Then
            ReDim oldRIPPlist(OldRIPlist.Count - 1)

            '获取老规则包含的IP地址，并排序
            ip = 0
            For Each oldRIPstr In OldRIPlist
                tmpstr = oldRIPstr.Trim((" " & ControlChars.Cr & ControlChars.CrLf & ControlChars.CrLf & ControlChars.Tab).ToCharArray())
                k = InStr(tmpstr, ".")

                '将翻转的结果输出到临时的规则表中
                While k > 0
                    ipChar = Mid(tmpstr, 1, k - 1)
                    Select Case Len(ipChar)
                        Case 1
                            ipChar = "00" & ipChar
                        Case 2
                            ipChar = "0" & ipChar

                    End Select
                    tmpstr = Mid(tmpstr, k + 1)
                    k = InStr(tmpstr, ".")
                    If k > 0 Then
                        ipChar = ipChar & "."
                    End If
                    oldRIPPlist(ip) &= ipChar
                End While
                ipChar = CStr(CInt(tmpstr))
                Select Case Len(ipChar)
                    Case 1
                        ipChar = "00" & ipChar
                    Case 2
                        ipChar = "0" & ipChar

                End Select
                oldRIPPlist(ip) &= "." & ipChar
                ip += 1
            Next
            Array.Sort(oldRIPPlist)

        End If


        '加入默认段
        li.Add("000.000.000.001-127.000.000.000")
        li.Add("127.000.000.002-254.255.255.255")
        flagIPin = False

        ' Addresses are handled in ascending order, and li is re-sorted each round so the scan
        ' meets ranges from lowest start to highest; each case edits at most two entries and
        ' leaves the scan.
        For i = 0 To FirstIPlist.Count - 1

            '将临时结果按照从小到大排序
            li.Sort()
            oldrulescount = li.Count
            For j = 0 To oldrulescount - 1
                tmpstr = li.Item(j)
                '情况一，检查是否有相等的网段,有那么插入原有的网段
                If InStr(tmpstr, "-") = 0 AndAlso FirstIPlist(i).CompareTo(tmpstr) = 0 Then
                    li.RemoveAt(j)
                    flagIPin = True
                    Exit For
                End If
                ' Any other single address is compared as a range of one.
                If InStr(tmpstr, "-") = 0 Then tmpstr = tmpstr & "-" & tmpstr


                '情况二，查找是否有与新加入IP相连的段
                If FirstIPlist(i).CompareTo(Mid(tmpstr, 1, InStr(tmpstr, "-") - 1)) = 0 Then
                    If GetAfter(FirstIPlist(i)).CompareTo(Mid(tmpstr, InStr(tmpstr, "-") + 1)) = 0 Then
                        li.RemoveAt(j)
                        li.Insert(j, GetAfter(FirstIPlist(i)))
                        flagIPin = True
                        Exit For
                    End If
                    ipChar = GetAfter(FirstIPlist(i)) & "-" & Mid(tmpstr, InStr(tmpstr, "-") + 1)
                    li.RemoveAt(j)
                    li.Insert(j, ipChar)
                    flagIPin = True
                    Exit For
                End If

                ' Mirror of the check above for a range's last address, shortening it from the
                ' back with GetBefore.
                If FirstIPlist(i).CompareTo(Mid(tmpstr, InStr(tmpstr, "-") + 1)) = 0 Then
                    If GetBefore(FirstIPlist(i)).CompareTo(Mid(tmpstr, 1, InStr(tmpstr, "-") - 1)) = 0 Then
                        li.RemoveAt(j)
                        li.Insert(j, GetBefore(FirstIPlist(i)))
                        flagIPin = True
                        Exit For
                    End If
                    ipChar = Mid(tmpstr, 1, InStr(tmpstr, "-") - 1) & "-" & GetBefore(FirstIPlist(i))
                    li.RemoveAt(j)
                    li.Insert(j, ipChar)
                    flagIPin = True
                    Exit For
                End If

                '情况三，查找覆盖的段，查找覆盖IP的插入点
                If Mid(tmpstr, 1, InStr(tmpstr, "-") - 1) > FirstIPlist(i) Then


                    tmpstr = li.Item(j - 1)
                    ' Only when the previous range ends above the address is it split into the
                    ' parts before and after it; otherwise the address is already excluded, which
                    ' is how repeated addresses are absorbed.
                    If Mid(tmpstr, InStr(tmpstr, "-") + 1) > FirstIPlist(i) Then
                        ipChar = Mid(tmpstr, 1, InStr(tmpstr, "-") - 1) & "-" & GetBefore(FirstIPlist(i))
                        li.RemoveAt(j - 1)
                        li.Insert(j - 1, ipChar)
                        ipChar = GetAfter(FirstIPlist(i)) & "-" & Mid(tmpstr, InStr(tmpstr, "-") + 1)
                        li.Insert(j, ipChar)
                    End If
                    flagIPin = True
                    Exit For
                End If
            Next
            If flagIPin = False Then
                tmpstr = li.Item(li.Count - 1)
                ipChar = Mid(tmpstr, 1, InStr(tmpstr, "-") - 1) & "-" & GetBefore(FirstIPlist(i))
                li.RemoveAt(li.Count - 1)
                li.Add(ipChar)
                ipChar = GetAfter(FirstIPlist(i)) & "-" & Mid(tmpstr, InStr(tmpstr, "-") + 1)
                li.Add(ipChar)

            End If

            ' Reset for each address, so a hit for one address does not suppress the fallback
            ' split for the next.
            flagIPin = False
        Next

        ' Copied to an array because ModOutBoundBlock rewrites the elements in place.
        ReDim FirstIPlist(li.Count - 1)
        i = 0
        For Each tmpstr In li
            FirstIPlist(i) = tmpstr
            i += 1
        Next
        If ModOutBoundBlock(FirstIPlist) Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Expects the padded four-octet form; only the last octet is parsed here, and the others are
    ''' kept as text.
    ''' </summary>
    Friend Function GetBefore(ByVal tmpStr As String) As String
        Dim s1 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        Dim s2 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        Dim s3 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        Dim s4 As String = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        ' The borrow is taken from the octets before.
        If CInt(s4) = 0 Then Return Mid(GetBefore("000." & s1 & "." & s2 & "." & s3), 5) & ".255"
        s4 = CInt(s4) - 1
        ' Repadded so the result still compares correctly with the other padded addresses in
        ' ModRules.
        Select Case Len(s4)
            Case 1
                s4 = "00" & s4
            Case 2
                s4 = "0" & s4

        End Select
        Return s1 & "." & s2 & "." & s3 & "." & s4
    End Function

    Friend Function GetAfter(ByVal tmpStr As String) As String
        Dim s1 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        Dim s2 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        Dim s3 As String = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        Dim s4 As String = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        ' The carry goes to the octets before.
        If CInt(s4) = 255 Then Return Mid(GetAfter("000." & s1 & "." & s2 & "." & s3), 5) & ".000"
        s4 = CInt(s4) + 1
        Select Case Len(s4)
            Case 1
                s4 = "00" & s4
            Case 2
                s4 = "0" & s4

        End Select
        Return s1 & "." & s2 & "." & s3 & "." & s4
    End Function

    ''' <summary>
    ''' Takes padded ranges or padded single addresses; returns True when the existing rule is
    ''' updated or WriteRule adds it.
    ''' </summary>
    Friend Function ModOutBoundBlock(ByVal RulesSTR() As String) As Boolean
        Dim i As Integer
        Dim ru1, ru2, strResult, st As String

        '将重叠或相连的规则选出，从小到大排列
        strResult = ""
        ' An empty list or an unset first element returns False without touching the firewall.
        If RulesSTR.Count <= 0 Then Return False
        If IsNothing(RulesSTR(0)) Then Return False

        For i = 0 To RulesSTR.Count - 1
            strResult = RulesSTR(i)
            ' A single address is written as a range of one.
            ru2 = Split(strResult, "-")(0)
            ru1 = Mid(strResult, InStr(strResult, "-") + 1)
            strResult = CInt(Mid(ru2, 1, InStr(ru2, ".") - 1))
            ru2 = Mid(ru2, InStr(ru2, ".") + 1)
            strResult &= "." & CInt(Mid(ru2, 1, InStr(ru2, ".") - 1))
            ru2 = Mid(ru2, InStr(ru2, ".") + 1)
            strResult &= "." & CInt(Mid(ru2, 1, InStr(ru2, ".") - 1))
            ru2 = Mid(ru2, InStr(ru2, ".") + 1)
            strResult &= "." & CInt(ru2)
            strResult &= "-" & CInt(Mid(ru1, 1, InStr(ru1, ".") - 1))
            ru1 = Mid(ru1, InStr(ru1, ".") + 1)
            strResult &= "." & CInt(Mid(ru1, 1, InStr(ru1, ".") - 1))
            ru1 = Mid(ru1, InStr(ru1, ".") + 1)
            strResult &= "." & CInt(Mid(ru1, 1, InStr(ru1, ".") - 1))
            ru1 = Mid(ru1, InStr(ru1, ".") + 1)
            strResult &= "." & CInt(ru1)
            RulesSTR(i) = strResult
        Next

        strResult = ""
        For i = 0 To RulesSTR.Count - 1
            strResult &= "," & RulesSTR(i)
        Next
        ' Removes the comma that the loop puts before the first entry.
        strResult = Mid(strResult, InStr(strResult, ",") + 1)

        '写入防火墙
        Dim firewallPolicy = CreateObject("HNetCfg.FwPolicy2")
        Dim rules = firewallPolicy.Rules
        Dim currentProfiles = firewallPolicy.CurrentProfileTypes

        Try
            ' Looks the rule up by the name that WriteRule gives it; the assignment replaces its
            ' whole remote address list.
            rules.item("rParentalControl").RemoteAddresses = strResult
            Return True
        Catch ex As Exception
            ' Spaces are removed so "HRESULT: 0x..." matches. Takes "HRESULT:0x" plus eight hex
            ' digits (18 characters) so the message can be matched against the cases below.
            st = Replace(ex.Message, " ", "")
            If InStr(st, "HRESULT:0x") > 0 Then
                st = Mid(st, InStr(st, "HRESULT:0x"), 18)
            End If
            Select Case st

                Case "HRESULT:0x80070005"
                    Settext(False, "您必须具有管理员权限。")
                Case "HRESULT:0x80070057"
                    Settext(False, "防火墙规则内容有误。")
                Case "HRESULT:0x80070002"
                    ' For this code the rule is added through WriteRule with the same address
                    ' list, and WriteRule's result becomes this function's result.
                    Return WriteRule(strResult)
                Case Else
                    Settext(False, "出现错误" + ControlChars.CrLf + ex.Message)
            End Select
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name matches the one ModOutBoundBlock looks up, so later updates go to this rule instead
    ''' of adding another.
    ''' </summary>
    Friend Function WriteRule(ByVal ruleSTR As String) As Boolean
        Dim firewallPolicy = CreateObject("HNetCfg.FwPolicy2")
        Dim rules = firewallPolicy.Rules
        Dim currentProfiles = firewallPolicy.CurrentProfileTypes

        ' 0 = block, 1 = allow
        ' 1 = inbound, 2 = outbound
        Dim newRule = CreateObject("HNetCfg.FWRule")
        newRule.Name = "rParentalControl"
        newRule.Grouping = "rParentalControl"
        newRule.Description = "上网浏览控制"
        ' Blocks outbound TCP to remote port 80 for the given addresses, which are the ranges
        ' outside the reserved list.
        newRule.Protocol = NET_FW_IP_PROTOCOL_TCP
        newRule.RemotePorts = 80
        newRule.Direction = NET_FW_RULE_DIR_OUT
        newRule.Enabled = True
        newRule.Action = NET_FW_ACTION_BLOCK
        newRule.RemoteAddresses = ruleSTR


        Try
            rules.Add(newRule)
            Return True
        Catch ex As Exception
            Settext(False, "写入规则时出现错误" + ControlChars.CrLf + ex.Message)

        End Try
        Return False

    End Function

End Module
