''' <summary>
''' Keeps a Windows Firewall outbound block rule in step with a list of allowed IP addresses, and
''' holds the shared paths, keys and config values the rest of the program reads. ModRules starts
''' from two ranges covering nearly all of IPv4 and cuts a hole for each allowed address using
''' GetBefore and GetAfter. It then hands the remaining ranges to ModOutBoundBlock, which stores
''' them as the blocked remote addresses of the GlobalRulesName rule and falls back to WriteRule
''' when that rule does not exist. Other helpers read and write list boxes as one encrypted or
''' Base64 line per item, create the data files, switch rules through the late-bound
''' HNetCfg.FwPolicy2 COM object, and load key=value settings into the _NOW fields. Most firewall
''' errors are shown with MsgBox and turned into a False result instead of being thrown.
''' </summary>
Module glbdefine


#Region "定义市场通讯configs"
    Friend Const PayMesseage As String = "免费版本最多添加5条网址。如需更多，请购买服务费，每月仅需一元。"
    Friend Const BuyUrl As String = "http://www.bravano.cn/pc/html5/member/buysoft.php"

    ''' <summary>
    ''' Folder that the data file paths below live in; those paths repeat it as literals rather than
    ''' being built from it.
    ''' </summary>
    Friend Const DataPath As String = "C:\ProgramData\rParentControl"
    ''' <summary>
    ''' GetConfigs compares the RIP through BANNER keys with the text before the first '=' of each
    ''' decrypted config line.
    ''' </summary>
    Friend Const ConfigHeaderRIP As String = "RIP"
    Friend Const ConfigHeaderINFO As String = "INFO"
    Friend Const ConfigHeaderMESS As String = "MESS"
    Friend Const ConfigHeaderVER As String = "VER"
    Friend Const ConfigHeaderGroupID As String = "GROUPID"
    Friend Const ConfigHeaderBanner As String = "BANNER"
    Friend Const ConfigHeaderName As String = "NAME"

    ''' <summary>
    ''' Current settings, filled by GetConfigs; a key missing from the config file leaves its field
    ''' as it was, which is Nothing at start.
    ''' </summary>
    Friend RIP_NOW As String
    Friend INFO_NOW As String
    Friend MESS_NOW As String
    Friend VER_NOW As String
    Friend GROUPID_NOW As String
    Friend BANNER_NOW As String

    Friend RIP_UPDATE As String
    Friend INFO_UPDATE As String
    Friend MESS_UPDATE As String
    Friend VER_UPDATE As String
    Friend GROUPID_UPDATE As String
    Friend BANNER_UPDATE As String


    ''' <summary>
    ''' Name and grouping of the outbound block rule that ModOutBoundBlock updates, WriteRule
    ''' creates and EnableRule switches on or off.
    ''' </summary>
    Friend Const GlobalRulesName As String = "rParentalControl"
    ''' <summary>
    ''' EnableQQ and DisableQQ match QQRuleName exactly against a rule name, and QQRules as a
    ''' case-insensitive substring of it.
    ''' </summary>
    Friend Const QQRuleName As String = "bravaNoQQControl"
    Friend Const QQRules As String = "QQ20"

#End Region

    Public globalFirstLoad As Boolean
#Region "防火墙定义"
    ''' <summary>
    ''' IP protocol numbers as the firewall rule Protocol property takes them: 6 is TCP and 17 is
    ''' UDP.
    ''' </summary>
    Public Const NET_FW_IP_PROTOCOL_TCP As Integer = 6
    Public Const NET_FW_IP_PROTOCOL_UDP As Integer = 17
    ' NET_FW_RULE_DIR_e
    Public Const NET_FW_RULE_DIR_IN As Integer = 1
    ''' <summary>
    ''' WriteRule creates its rule with direction 2, outbound; direction 1 would make it inbound.
    ''' </summary>
    Public Const NET_FW_RULE_DIR_OUT As Integer = 2
    ' NET_FW_ACTION_
    Public Const NET_FW_ACTION_BLOCK As Integer = 0
    ''' <summary>
    ''' Action values of the firewall API: 0 blocks, 1 allows.
    ''' </summary>
    Public Const NET_FW_ACTION_ALLOW As Integer = 1

#End Region

#Region "配置文件"

    ''' <summary>
    ''' ConfigFileExist creates the first five of these files when they are missing, and it needs
    ''' the DataPath folder to exist already, because File.Open does not create folders.
    ''' </summary>
    Friend WhiteUrlFileName As String = "C:\ProgramData\rParentControl\wu.dat"
    Friend WhiteUrlTittleFileName As String = "C:\ProgramData\rParentControl\wt.dat"
    Friend WhiteIpFileName As String = "C:\ProgramData\rParentControl\wi.dat"
    Friend RevIPFileName As String = "C:\ProgramData\rParentControl\ri.dat"
    Friend ConfigFileName As String = "C:\ProgramData\rParentControl\co.dat"
    Friend tempFileName As String = "C:\ProgramData\rParentControl\t.dat"
    Friend tempRipFileName As String = "C:\ProgramData\rParentControl\tr.dat"
    Friend RuleConfigFileName As String = "C:\ProgramData\rParentControl\RO.dat"
    Friend QRConfigFileName As String = "C:\ProgramData\rParentControl\QR.dat"
    ''' <summary>
    ''' Keys written before '=' in the single line of RuleConfigFileName and QRConfigFileName.
    ''' </summary>
    Public RuleConfigHeader As String = "RULEENABLE"
    Public QRHeader As String = "QRENABLE"

#End Region
#Region "IP检测规则"
    Public BackRulesStr As String = ""

#End Region

#Region "严格拼写网址"
    ''' <summary>
    ''' Reduces a typed web address to its host name in tpstr and returns True, or shows a message
    ''' and returns False for empty input or a bare word with no '.'.
    ''' </summary>
    Friend Function getURL(ByVal tmpstr As String, ByRef tpstr As String) As Boolean
        Dim i As Integer
        If Not tmpstr = "" Then
            ' Everything up to and including the first '//' is dropped, which removes a scheme
            ' such as 'http:'; tmpstr takes the remainder so the following searches run on it.
            i = InStr(tmpstr, "//")
            If i > 0 Then
                tpstr = Mid(tmpstr, i + 2)
                tmpstr = tpstr

            End If

            i = InStr(tmpstr, "/")
            If i > 0 Then
                tpstr = Mid(tmpstr, 1, i - 1)

            Else
                ' Without a path, the whole remainder is the host, and it is accepted only if it
                ' contains a '.'. tpstr is set here because it is still untouched when no '//' was
                ' found.
                i = InStr(tmpstr, ".")
                If i > 0 Then
                    tpstr = tmpstr
                    Return True
                Else
                    MsgBox("输入的网站网址错误，应该类似 www.baidu.com")
                    Return False
                End If
            End If
            Return True
        Else
            MsgBox("输入的网站网址错误，应该类似 www.baidu.com")
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Puts the IPv4 addresses in lbox_in into numeric order, using lbox_t as scratch space;
    ''' lbox_in is refilled with the same address text, and lbox_t is cleared at the end.
    ''' </summary>
    Friend Function SortStr(ByRef lbox_in As ListBox, ByRef lbox_t As ListBox) As Boolean
        Dim tylbox As Object
        Dim sortitem() As String
        ReDim sortitem(lbox_in.Items.Count - 1)
        Dim j As Integer
        j = 0
        Dim t1, t2, t3, t4, a As String
        For Each tylbox In lbox_in.Items

            ''''强制将小于100的IP地址转化为以0开头的三位字符串
            a = tylbox.ToString
            t4 = a
            ' The text is cut at each '.', so an item with fewer than three dots makes Left
            ' receive a negative length and throw.
            t1 = Left(a, InStr(a, ".") - 1)
            a = Mid(a, InStr(a, ".") + 1)

            t2 = Left(a, InStr(a, ".") - 1)
            a = Mid(a, InStr(a, ".") + 1)

            t3 = Left(a, InStr(a, ".") - 1)
            a = Mid(a, InStr(a, ".") + 1)

            sortitem(j) = Format(t1 * 256 * 256 * 256 + t2 * 256 * 256 + t3 * 256 + a, "0000000000") & ":" & t4
            j = j + 1
        Next

        ' Zero padding makes text order match numeric order, so the final order is whatever order
        ' lbox_t keeps its items in; the text after the first ':' restores the original address.
        lbox_t.Items.Clear()
        lbox_t.Items.AddRange(sortitem)

        lbox_in.Items.Clear()
        For Each tylbox In lbox_t.Items
            t4 = tylbox.ToString
            lbox_in.Items.Add(Mid(t4, InStr(t4, ":") + 1))
        Next
        lbox_t.Items.Clear()
    End Function

#Region "规则处理"
    Friend Function ModRules(ByVal inlboxIP As ListBox, ByRef OldRIPlist() As String, ByVal lboxTmpRevIP As ListBox) As Boolean
        Dim i As Integer
        Dim m As Integer
        ' Characters trimmed from both ends of each address: a space, CR, and the CR LF of
        ' vbNewLine.
        Dim s As String = " " & vbCr & vbNewLine
        Dim sortitem() As String
        Dim list2 As String() = Nothing
        Dim lboxRevip As New ListBox
        Dim lboxsort As New ListBox
        Dim tylbox As Object
        ' Allowed addresses from both list boxes are pooled into one list and treated the same
        ' way.
        For Each tylbox In inlboxIP.Items
            lboxsort.Items.Add(tylbox)

        Next
        For Each tylbox In lboxTmpRevIP.Items
            lboxsort.Items.Add(tylbox)
        Next

        ReDim sortitem(lboxsort.Items.Count - 1)
        Dim [short] As String
        Dim short2 As String
        i = 0

        For Each tylbox In lboxsort.Items
            [short] = tylbox.ToString.Trim(s.ToCharArray)
            m = InStr([short], ".")
            Do While m > 0
                short2 = Mid([short], 1, m - 1)
                Select Case Len(short2)
                    Case 1
                        short2 = "00" & short2
                    Case 2
                        short2 = "0" & short2
                End Select
                [short] = Mid([short], m + 1)
                m = InStr([short], ".")
                If m > 0 Then
                    short2 = short2 + "."
                End If
                sortitem(i) = sortitem(i) & short2

            Loop
            short2 = CInt([short])
            Select Case Len(short2)
                Case 1
                    short2 = "00" & short2
                Case 2
                    short2 = "0" & short2
            End Select
            sortitem(i) = sortitem(i) & "." & short2
            i = i + 1

        Next
        ' OldRIPlist is given the same padding, with the results stored in list2.
        If Not OldRIPlist Is Nothing Then
            ReDim list2(OldRIPlist.Count - 1)
            i = 0
            For Each tylbox In OldRIPlist
                [short] = tylbox.ToString.Trim(s.ToCharArray)
                m = InStr([short], ".")
                Do While m > 0
                    short2 = Mid([short], 1, m - 1)
                    Select Case Len(short2)
                        Case 1
                            short2 = "00" & short2
                        Case 2
                            short2 = "0" & short2
                    End Select
                    [short] = Mid([short], m + 1)
                    m = InStr([short], ".")
                    If m > 0 Then
                        short2 = short2 + "."
                    End If
                    list2(i) = list2(i) & short2

                Loop
                short2 = CInt([short])
                Select Case Len(short2)
                    Case 1
                        short2 = "00" & short2
                    Case 2
                        short2 = "0" & short2
                End Select
                list2(i) = list2(i) & "." & short2
                i = i + 1
            Next
        End If

        ' Starting block list, with each range written as 'start-end' in padded octets; a single
        ' address is written with no '-'.
        lboxRevip.Items.Add("000.000.000.001-127.000.000.000")
        lboxRevip.Items.Add("127.000.000.002-254.255.255.255")
        Dim mark As Boolean = False
        Dim j As Integer
        For i = 0 To sortitem.Count - 1
            ' Turning Sorted on sorts the current items once. Turning it off again lets the Insert
            ' calls below put items at exact indexes without the list re-sorting them.
            lboxRevip.Sorted = True
            lboxRevip.Sorted = False
            j = lboxRevip.Items.Count
            ' The first case that matches edits the list and leaves the loop, and mark records
            ' that the address has been handled.
            For m = 0 To j - 1
                [short] = lboxRevip.Items(m).ToString
                ' Any other single address is compared as a range of one.
                If InStr([short], "-") = 0 AndAlso sortitem(i).CompareTo([short]) <> 0 Then [short] = [short] & "-" & [short]
                If InStr([short], "-") = 0 Then
                    If sortitem(i).CompareTo([short]) = 0 Then
                        lboxRevip.Items.RemoveAt(m)
                        mark = True
                        ' A single address equal to the allowed one is removed. An address equal to
                        ' a range start moves the start up by one. If the range held only two
                        ' addresses, just the upper one is kept, as a single address.
                        Exit For
                    End If
                Else
                    If sortitem(i).CompareTo(Mid([short], 1, InStr([short], "-") - 1)) = 0 Then
                        If GetAfter(sortitem(i)).CompareTo(Mid([short], InStr([short], "-") + 1)) = 0 Then
                            lboxRevip.Items.RemoveAt(m)
                            lboxRevip.Items.Insert(m, GetAfter(sortitem(i)))
                            mark = True
                            Exit For
                        Else
                            short2 = GetAfter(sortitem(i)) & "-" & Mid([short], InStr([short], "-") + 1)
                            lboxRevip.Items.RemoveAt(m)
                            lboxRevip.Items.Insert(m, short2)
                            mark = True
                            Exit For
                        End If

                    ElseIf sortitem(i).CompareTo(Mid([short], InStr([short], "-") + 1)) = 0 Then
                        ' This is the mirror case for an address equal to a range end: the end
                        ' moves down by one through GetBefore, or a two-address range shrinks to
                        ' its lower address.
                        If GetBefore(sortitem(i)).CompareTo(Mid([short], 1, InStr([short], "-") - 1)) = 0 Then
                            lboxRevip.Items.RemoveAt(m)
                            lboxRevip.Items.Insert(m, GetBefore(sortitem(i)))
                            mark = True
                            Exit For
                        Else
                            short2 = Mid([short], 1, InStr([short], "-") - 1) & "-" & GetBefore(sortitem(i))
                            lboxRevip.Items.RemoveAt(m)
                            lboxRevip.Items.Insert(m, short2)
                            mark = True
                            Exit For

                        End If
                    ElseIf Mid([short], 1, InStr([short], "-") - 1) > sortitem(i) Then
                        [short] = lboxRevip.Items(m - 1).ToString
                        If Mid([short], InStr([short], "-") + 1) > sortitem(i) Then
                            short2 = Mid([short], 1, InStr([short], "-") - 1) & "-" & GetBefore(sortitem(i))
                            lboxRevip.Items.RemoveAt(m - 1)
                            lboxRevip.Items.Insert(m - 1, short2)
                            short2 = GetAfter(sortitem(i)) & "-" & Mid([short], InStr([short], "-") + 1)
                            lboxRevip.Items.Insert(m, short2)
                        End If

                        mark = True
                        Exit For
                    End If
                End If
            Next
            ' No range starts above the address, so it is taken to lie inside the last range,
            ' which is split around it in the same way.
            If mark = False Then
                [short] = lboxRevip.Items(lboxRevip.Items.Count - 1).ToString
                short2 = Mid([short], 1, InStr([short], "-") - 1) & "-" & GetBefore(sortitem(i))
                lboxRevip.Items.RemoveAt(lboxRevip.Items.Count - 1)
                lboxRevip.Items.Add(short2)
                short2 = GetAfter(sortitem(i)) & "-" & Mid([short], InStr([short], "-") + 1)
                lboxRevip.Items.Add(short2)
            End If
            mark = False
        Next
        ' The ranges are copied into an array for ModOutBoundBlock. Its True is passed on; any
        ' other outcome returns Nothing, which reads as False.
        ReDim sortitem(lboxRevip.Items.Count - 1)
        i = 0
        For Each tylbox In lboxRevip.Items
            sortitem(i) = tylbox.ToString
            i = i + 1
        Next
        If ModOutBoundBlock(sortitem) Then
            Return True
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the address one below a padded dotted address. The last octet is padded back to
    ''' three digits, and the other octets are kept as given.
    ''' </summary>
    Friend Function GetBefore(ByVal tmpStr As String) As String
        Dim str1, str2, str3, str4 As String
        str1 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        str2 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        str3 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        str4 = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        ' The borrow is taken from the octets before.
        If CInt(str4) = 0 Then Return Mid(GetBefore("000." & str1 & "." & str2 & "." & str3), 5) & ".255"
        str4 = CInt(str4) - 1
        Select Case Len(str4)
            Case 1
                str4 = "00" & str4
            Case 2
                str4 = "0" & str4
        End Select
        Return str1 & "." & str2 & "." & str3 & "." & str4
    End Function

    ''' <summary>
    ''' Returns the address one above a padded dotted address; it works as the mirror of GetBefore.
    ''' </summary>
    Friend Function GetAfter(ByVal tmpStr As String) As String
        Dim str1, str2, str3, str4 As String
        str1 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        str2 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        tmpStr = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        str3 = Mid(tmpStr, 1, InStr(tmpStr, ".") - 1)
        str4 = Mid(tmpStr, InStr(tmpStr, ".") + 1)
        ' The carry goes to the octets before.
        If CInt(str4) = 255 Then Return Mid(GetAfter("000." & str1 & "." & str2 & "." & str3), 5) & ".000"
        str4 = CInt(str4) + 1
        Select Case Len(str4)
            Case 1
                str4 = "00" & str4
            Case 2
                str4 = "0" & str4
        End Select
        Return str1 & "." & str2 & "." & str3 & "." & str4
    End Function

    ''' <summary>
    ''' Turns padded ranges into a comma-separated list of unpadded ranges and stores it as
    ''' RemoteAddresses of the GlobalRulesName rule. Returns True on success, WriteRule's result
    ''' when the rule is missing, False on other errors, and Nothing (False) for an empty array or a
    ''' first item that is Nothing.
    ''' </summary>
    Friend Function ModOutBoundBlock(ByVal RulesSTR() As String) As Boolean
        Dim ip1, ip2 As String
        Dim iptmpstr, list As String
        Dim i As Integer
        ip1 = ""

        list = ""
        If RulesSTR.Count > 0 Then
            If RulesSTR(0) Is Nothing Then
                Return Nothing
            End If
            For i = 0 To RulesSTR.Count - 1
                ip1 = RulesSTR(i)
                ' A single address is written as a range of one.
                iptmpstr = Split(ip1, "-")(0)
                ip2 = Mid(ip1, InStr(ip1, "-") + 1)
                ip1 = CInt(Mid(iptmpstr, 1, InStr(iptmpstr, ".") - 1))
                iptmpstr = Mid(iptmpstr, InStr(iptmpstr, ".") + 1)
                ip1 = ip1 & "." & CInt(Mid(iptmpstr, 1, InStr(iptmpstr, ".") - 1))
                iptmpstr = Mid(iptmpstr, InStr(iptmpstr, ".") + 1)
                ip1 = ip1 & "." & CInt(Mid(iptmpstr, 1, InStr(iptmpstr, ".") - 1))
                iptmpstr = Mid(iptmpstr, InStr(iptmpstr, ".") + 1)
                ip1 = ip1 & "." & CInt(iptmpstr)
                ip1 = ip1 & "-" & CInt(Mid(ip2, 1, InStr(ip2, ".") - 1))
                ip2 = Mid(ip2, InStr(ip2, ".") + 1)
                ip1 = ip1 & "." & CInt(Mid(ip2, 1, InStr(ip2, ".") - 1))
                ip2 = Mid(ip2, InStr(ip2, ".") + 1)
                ip1 = ip1 & "." & CInt(Mid(ip2, 1, InStr(ip2, ".") - 1))
                ip2 = Mid(ip2, InStr(ip2, ".") + 1)
                ip1 = ip1 & "." & CInt(ip2)
                RulesSTR(i) = ip1
            Next
            list = ""
            For i = 0 To RulesSTR.Count - 1
                list = list & "," & RulesSTR(i)
            Next
            ' Every item was written with a ',' in front, so dropping the text up to the first ','
            ' removes only the leading one.
            list = Mid(list, InStr(list, ",") + 1)
            Dim Servers As Object, Rules As Object
            Dim CurrentProfileTypes As Object
            Servers = CreateObject("HNetCfg.FwPolicy2")
            Rules = Servers.Rules
            CurrentProfileTypes = Servers.CurrentProfileTypes

            Try
                ' Looking the rule up by name throws when no rule has that name, and the Catch
                ' below turns that case into a call to WriteRule.
                Rules.item(GlobalRulesName).RemoteAddresses = list
                Return True
            Catch ex As Exception
                ' Spaces are removed so the match works however the message spaces it out. The 18
                ' characters kept are 'HRESULT:0x' plus eight hex digits, and a message without
                ' that text falls through to Case Else.
                iptmpstr = Replace(ex.Message, " ", "")
                If InStr(iptmpstr, "HRESULT:0x") > 0 Then
                    iptmpstr = Mid(iptmpstr, InStr(iptmpstr, "HRESULT:0x"), 18)
                End If
                Select Case iptmpstr
                    Case "HRESULT:0x80070005"
                        MsgBox("您必须具有管理员权限。")

                    Case "HRESULT:0x80070057"
                        MsgBox("防火墙规则内容有误。")
                    ' This code is what a missing rule produces, so a new rule is created with the
                    ' same list.
                    Case "HRESULT:0x80070002"
                        Return WriteRule(list)
                    Case Else
                        MsgBox("出现错误" & vbCrLf & ex.Message)
                End Select
                Return False
            End Try
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "文件文件写出处理"

    ''' <summary>
    ''' Replaces the list box contents with the decrypted lines of a file, read with the system
    ''' default ANSI code page; it is the reading counterpart of SaveListBoxToFile.
    ''' </summary>
    Friend Sub FullFillListBox(ByVal myfile As String, ByRef lstBoxOut As ListBox)
        Dim i As Integer
        Dim sr As New System.IO.StreamReader(myfile, System.Text.Encoding.Default)

        i = 0
        lstBoxOut.Items.Clear()
        Do While Not sr.EndOfStream
            Dim tmpStr As String = DeCrypt(sr.ReadLine)
            ' A line that does not decrypt (DeCrypt has said so) is left out.
            If tmpStr IsNot Nothing Then lstBoxOut.Items.Add(tmpStr)
        Loop

        sr.Close()
    End Sub
    ''' <summary>
    ''' Same as FullFillListBox but for Base64 lines, each decoded to bytes and then to text with
    ''' the default code page. A line that is not valid Base64 throws out of this Sub, and Using
    ''' still closes the reader.
    ''' </summary>
    Friend Sub FullFillListBoxFromBASE64(ByVal myfile As String, ByRef lstBoxOut As ListBox)
        Dim i As Integer
        Using sr As New System.IO.StreamReader(myfile, System.Text.Encoding.Default)

            i = 0
            lstBoxOut.Items.Clear()
            Do While Not sr.EndOfStream
                Dim tmpStr As String = sr.ReadLine
                lstBoxOut.Items.Add(System.Text.Encoding.Default.GetString(Convert.FromBase64String(tmpStr)))
            Loop

        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the file, since append is False, with one encrypted line per item in list order.
    ''' </summary>
    Friend Sub SaveListBoxToFile(ByVal myfile As String, ByRef lstBoxIn As ListBox)
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(myfile, False)
        For Each tylbox In lstBoxIn.Items
            sw.WriteLine(EnCrypt(tylbox))
        Next
        sw.Close()

    End Sub
    ''' <summary>
    ''' Base64 counterpart of SaveListBoxToFile, matching FullFillListBoxFromBASE64 through the same
    ''' default code page.
    ''' </summary>
    Friend Sub SaveListBoxToFileToBASE64(ByVal myfile As String, ByRef lstBoxIn As ListBox)
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(myfile, False)
        For Each tylbox In lstBoxIn.Items
            sw.WriteLine(Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(tylbox)))
        Next
        sw.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Makes sure each data file exists, creating empty ones where missing and leaving existing
    ''' files untouched. It returns True whenever it finishes; I/O failures throw instead.
    ''' </summary>
    Friend Function ConfigFileExist() As Boolean
        Dim fs As IO.FileStream
        If Not IO.File.Exists(WhiteUrlFileName) Then
            fs = IO.File.Open(WhiteUrlFileName, IO.FileMode.OpenOrCreate,
                      IO.FileAccess.ReadWrite)
            fs.Close()

        End If

        If Not IO.File.Exists(WhiteUrlTittleFileName) Then
            fs = IO.File.Open(WhiteUrlTittleFileName, IO.FileMode.OpenOrCreate,
                      IO.FileAccess.ReadWrite)
            fs.Close()

        End If

        If Not IO.File.Exists(WhiteIpFileName) Then
            fs = IO.File.Open(WhiteIpFileName, IO.FileMode.OpenOrCreate,
                      IO.FileAccess.ReadWrite)
            fs.Close()

        End If

        ' RevIPFileName is the one file that gets content when created: five encrypted addresses,
        ' one per line, in the format FullFillListBox reads.
        If Not IO.File.Exists(RevIPFileName) Then
            Dim sw As New System.IO.StreamWriter(RevIPFileName, False)
            sw.WriteLine(EnCrypt("203.0.113.10"))
            sw.WriteLine(EnCrypt("203.0.113.11"))
            sw.WriteLine(EnCrypt("203.0.113.12"))
            sw.WriteLine(EnCrypt("203.0.113.13"))
            sw.WriteLine(EnCrypt("203.0.113.11"))
            sw.Close()

        End If

        If Not IO.File.Exists(ConfigFileName) Then
            fs = IO.File.Open(ConfigFileName, IO.FileMode.OpenOrCreate,
                      IO.FileAccess.ReadWrite)
            fs.Close()

        End If
        Return True
    End Function

    ''' <summary>
    ''' Walks every firewall rule looking for an exact name match. A fresh policy object is made on
    ''' each call, so the live rule set is read; an enumeration error is shown and gives False.
    ''' </summary>
    Friend Function ExistRules(ByVal RulesName As String) As Boolean
        Dim Servers, Rules, CurrentProfileTypes As Object

        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes
        Try

            For Each fwRule In Rules
                If fwRule.Name = RulesName Then
                    Return True
                End If
            Next
        Catch ex As Exception
            MsgBox("检查是否存在规则时出现错误" & vbCrLf & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs two passes, each in its own Try so a failure in the first does not stop the second.
    ''' First every rule whose name contains QQRules, in any case, is set to allow; then the rule
    ''' named QQRuleName is enabled. Returns True if either pass touched a rule, even if a later
    ''' step failed.
    ''' </summary>
    Friend Function EnableQQ() As Boolean
        EnableQQ = False
        Dim Servers, Rules, CurrentProfileTypes As Object


        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes
        Try
            For Each fwRule In Rules
                If InStr(fwRule.Name, QQRules, CompareMethod.Text) > 0 Then
                    fwRule.Action = NET_FW_ACTION_ALLOW
                    EnableQQ = True

                End If
            Next

        Catch ex As Exception
            MsgBox("允许QQ规则时出现错误" & vbCrLf & ex.Message)
        End Try
        Try
            For Each fwRule In Rules
                If fwRule.Name = QQRuleName Then
                    fwRule.enabled = True
                    EnableQQ = True
                End If
            Next

        Catch ex As Exception
            MsgBox("允许QQ规则时出现错误" & vbCrLf & ex.Message)
        End Try
        Return EnableQQ
    End Function

    ''' <summary>
    ''' Mirror of EnableQQ: matching rules are set to block and the QQRuleName rule is disabled,
    ''' with the same True-if-anything-matched result.
    ''' </summary>
    Friend Function DisableQQ() As Boolean
        DisableQQ = False
        Dim Servers, Rules, CurrentProfileTypes As Object
        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes

        Try

            For Each fwRule In Rules
                If InStr(fwRule.Name, QQRules, CompareMethod.Text) > 0 Then
                    fwRule.Action = NET_FW_ACTION_BLOCK
                    DisableQQ = True
                End If
            Next
        Catch ex As Exception
            MsgBox("禁止QQ规则时出现错误" & vbCrLf & ex.Message)
        End Try

        Try

            For Each fwRule In Rules
                If fwRule.Name = QQRuleName Then
                    fwRule.enabled = False
                    DisableQQ = True
                End If
            Next
        Catch ex As Exception
            MsgBox("禁止QQ规则时出现错误" & vbCrLf & ex.Message)
        End Try
        Return DisableQQ
    End Function

    ''' <summary>
    ''' Rebuilds the block rule from revListBOX alone. ModRules gets an empty allowed list and no
    ''' old list, so each address in revListBOX is cut out of the starting ranges. Only an exception
    ''' gives False, because ModRules' own result is ignored.
    ''' </summary>
    Friend Function InitRules(ByVal revListBOX As ListBox) As Boolean
        Dim lb As New ListBox
        Dim t() As String = Nothing
        Try
            ModRules(lb, t, revListBOX)
        Catch ex As Exception
            MsgBox("初始化规则时出现错误" & vbCrLf & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies the RemoteAddresses text of the first rule with that name into OutBackRulesStr and
    ''' returns True; when no rule matches, OutBackRulesStr keeps its old value.
    ''' </summary>
    Friend Function BackUpRules(ByVal RulesName As String, ByRef OutBackRulesStr As String) As Boolean


        Dim Servers, Rules, CurrentProfileTypes As Object
        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes


        Try
            For Each fwRule In Rules
                If fwRule.Name = RulesName Then
                    OutBackRulesStr = fwRule.RemoteAddresses
                    Return True
                End If
            Next
        Catch ex As Exception
            MsgBox("备份规则时出现错误" & vbCrLf & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the enabled state of the first rule with that name. No match or an error returns
    ''' Nothing, which reads as False, so a missing rule looks the same as a disabled one.
    ''' </summary>
    Friend Function RuleEnabled(ByVal ruleName As String) As Boolean
        Dim Servers, Rules, CurrentProfileTypes As Object

        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes

        Try
            For Each fwRule In Rules
                If fwRule.Name = ruleName Then
                    Return fwRule.enabled
                End If
            Next
        Catch ex As Exception
            MsgBox("设置checkbox 时出现错误" & vbCrLf & ex.Message)

        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Sets the enabled flag of the GlobalRulesName rule and returns True at once.
    ''' WriteRuleEnableConfg is reached only when no rule matched or the enumeration failed, and the
    ''' result is then Nothing (False).
    ''' </summary>
    Friend Function EnableRule(ByVal IfEnable As Boolean) As Boolean
        Dim Servers, Rules, CurrentProfileTypes As Object

        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes

        Try
            For Each fwRule In Rules
                If fwRule.Name = GlobalRulesName Then
                    fwRule.enabled = IfEnable
                    Return True
                End If
            Next
        Catch ex As Exception
            MsgBox("设置规则是否有效时出现错误" & vbCrLf & ex.Message)
        End Try
        WriteRuleEnableConfg(IfEnable)
        Return Nothing

    End Function
    ''' <summary>
    ''' Overwrites RuleConfigFileName with one encrypted line, either 'RULEENABLE=True' or
    ''' 'RULEENABLE=False'.
    ''' </summary>
    Friend Sub WriteRuleEnableConfg(ByVal ifEnable As Boolean)
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(RuleConfigFileName, False)
        sw.WriteLine(EnCrypt(RuleConfigHeader & "=" & ifEnable.ToString))
        sw.Close()
    End Sub
    ''' <summary>
    ''' Overwrites QRConfigFileName with one encrypted line, for example 'QRENABLE=False'.
    ''' </summary>
    Friend Sub WriteQREnableConfg(ByVal ifEnable As Boolean)
        Dim sw As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(QRConfigFileName, False)
        sw.WriteLine(EnCrypt(QRHeader & "=" & ifEnable.ToString))
        sw.Close()
    End Sub

    ''' <summary>
    ''' Creates and adds the GlobalRulesName rule as enabled, outbound and blocking. ruleSTR is the
    ''' comma-separated range list built by ModOutBoundBlock, and a failure in Add is shown and
    ''' gives False.
    ''' </summary>
    Friend Function WriteRule(ByVal ruleSTR As String) As Boolean
        Dim Servers, Rules, CurrentProfileTypes, objNewRule As Object

        Servers = CreateObject("HNetCfg.FwPolicy2")
        Rules = Servers.Rules
        CurrentProfileTypes = Servers.CurrentProfileTypes
        objNewRule = CreateObject("HNetCfg.FWRule")

        objNewRule.Name = GlobalRulesName
        objNewRule.Grouping = GlobalRulesName
        objNewRule.Description = "上网浏览控制"
        objNewRule.Protocol = NET_FW_IP_PROTOCOL_TCP
        ' Only TCP traffic to remote port 80 at these addresses is blocked; other ports and
        ' protocols are not covered by this rule.
        objNewRule.RemotePorts = 80
        objNewRule.Direction = NET_FW_RULE_DIR_OUT
        objNewRule.Enabled = True
        objNewRule.Action = NET_FW_ACTION_BLOCK
        objNewRule.RemoteAddresses = ruleSTR

        Try
            Rules.Add(objNewRule)
            Return True
        Catch ex As Exception
            MsgBox("写入规则时出现错误" & vbCrLf & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Decrypts each non-empty line of ConfigFileName and splits it at the first '=' into key and
    ''' value, so 'VER=2=b' sets VER_NOW to '2=b'. Unknown keys are skipped, a repeated key keeps
    ''' its last value, and a missing file throws when the reader opens.
    ''' </summary>
    Friend Function GetConfigs() As Boolean
        Dim i As Integer
        Dim tmp2 As String
        i = 0
        Dim sr As New System.IO.StreamReader(ConfigFileName, System.Text.Encoding.Default)
        Do While Not sr.EndOfStream
            Dim tmpStr As String = sr.ReadLine
            If Not tmpStr = "" Then
                tmpStr = Trim(tmpStr)
                tmpStr = DeCrypt(tmpStr)

                ' A line that DeCrypt cannot read comes back as Nothing; InStr on Nothing gives 0,
                ' so that line is skipped like any line without '='.
                i = InStr(tmpStr, "=")
                If i > 0 Then
                    tmp2 = Mid(tmpStr, 1, i - 1)
                    Select Case tmp2
                        Case ConfigHeaderRIP
                            RIP_NOW = Mid(tmpStr, i + 1)

                        Case ConfigHeaderINFO
                            INFO_NOW = Mid(tmpStr, i + 1)

                        Case ConfigHeaderMESS
                            MESS_NOW = Mid(tmpStr, i + 1)
                        Case ConfigHeaderVER
                            VER_NOW = Mid(tmpStr, i + 1)
                        Case ConfigHeaderGroupID
                            GROUPID_NOW = Mid(tmpStr, i + 1)
                        Case ConfigHeaderBanner
                            BANNER_NOW = Mid(tmpStr, i + 1)

                    End Select
                End If
            End If
        Loop

        sr.Close()
        Return True
    End Function

End Module
