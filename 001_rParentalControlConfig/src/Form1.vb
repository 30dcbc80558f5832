Imports System.IO
Imports System.Security.AccessControl
Imports System.Windows.Forms.Application
Imports System.Runtime.InteropServices
''' <summary>
''' Installer helper window: on load it registers a Windows Firewall allow rule for the main program
''' and seeds the shared data folder, and all progress and errors go to RichTextBox1 rather than
''' back to callers.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Root folder for the runtime data files; CopyFiles also spells out this same path as string
    ''' literals, so moving the folder means changing both.
    ''' </summary>
    Friend Const DataPath As String = "C:\ProgramData\rParentControl"
    ''' <summary>
    ''' The file-name fields below are bare names, joined either to SetupDir as the copy source or
    ''' to the data folder as the copy target.
    ''' </summary>
    Friend WhiteUrlFileName As String = "wu.dat"
    Friend WhiteUrlTittleFileName As String = "wt.dat"
    Friend WhiteIpFileName As String = "wi.dat"
    Friend RevIPFileName As String = "ri.dat"
    ''' <summary>
    ''' Empty until CopyFiles sets it to the program's startup folder with a trailing backslash.
    ''' </summary>
    Friend SetupDir As String = ""
    Friend ConfigFileName As String = "co.dat" '配置文件
    Friend tempFileName As String = "t.dat" '时间信息文件
    Friend tempRipFileName As String = "tr.dat" '屏蔽IP文件
    Friend RuleConfigFileName As String = "RO.dat"
    Friend QRConfigFileName As String = "QR.dat"
    Friend tempUrlFileName As String = "tu.dat" '屏蔽Url文件
    ''' <summary>
    ''' The firewall rule is found, deleted and modified by this exact Name, so changing it leaves
    ''' any rule created under the old name in place.
    ''' </summary>
    Private RulesName As String = "bravaNoNetControl4.0"
Private RulesGroupName As String = "bravaNo"
Private RulesDescription As String = "允许bravaNo学生上网家长控制软件的网络检测"
''' <summary>
''' The rule exempts the executable sitting in the same folder as this configurator, so both must be
''' installed side by side.
''' </summary>
Private RulesApplicationname As String = StartupPath & "\bravaNo.exe"

''' <summary>
''' These values follow the Windows Firewall COM enumerations; they are plain integers because the
''' COM objects are used late-bound.
''' </summary>
Const NET_FW_RULE_DIR_IN As Integer = 1
Const NET_FW_RULE_DIR_OUT As Integer = 2
Const NET_FW_RULE_DIR_MAX As Integer = 3
Const NET_FW_IP_PROTOCOL_TCP As Integer = 6
Const NET_FW_IP_PROTOCOL_ANY As Integer = 256
Const NET_FW_ACTION_ALLOW As Integer = 1
Const NET_FW_PROFILE2_DOMAIN As Integer = 1
Const NET_FW_PROFILE2_PRIVATE As Integer = 2
Const NET_FW_PROFILE2_PUBLIC As Integer = 4
''' <summary>
''' ALL is the bitwise OR of the three profiles: 1 or 2 or 4 gives 7.
''' </summary>
Const NET_FW_PROFILE2_ALL As Integer = 7

    ''' <summary>
    ''' Runs the whole configuration once when the window opens; there is no button, so closing the
    ''' window is the user's only action.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        RichTextBox1.AppendText("正在配置文件。配置结束后请关闭本窗口。" & vbNewLine)
        RichTextBox1.AppendText("官方网站www.parental-filter.example" & vbNewLine)
        RichTextBox1.AppendText("--------------------------------------" & vbNewLine)
        ' Firewall setup comes first; its failures are caught and logged inside, so the file copy
        ' runs regardless.
        AddApplicationRule()
        ' CreateDirectory inside CopyFiles sits outside its Try, so a failure to create the data
        ' folder would surface here as an unhandled exception.
        CopyFiles()
        RichTextBox1.AppendText("-----------配置过程结束---------------" & vbNewLine)
        RichTextBox1.AppendText("-----请关闭本窗口完成后续安装过程------" & vbNewLine)
        ' Keeps the log window above the installer that waits for it to be closed.
        Me.TopMost = True
    End Sub
    ''' <summary>
    ''' 添加应用程序防火墙免检
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AddApplicationRule() As Boolean
        ' Deleting and then re-adding means an existing rule ends up with the current settings
        ' rather than whatever an older install left behind.
        Try
            If ExistRules(RulesName) Then
                DeleteRules(RulesName)
            End If
            ' After a successful delete this check is False and a fresh rule is added; ModRules is
            ' reached only if a same-name rule survived the delete, and then that rule is
            ' rewritten in place.
            If ExistRules(RulesName) Then
                ModRules(RulesName)
            Else
                Call AddRules(RulesName)
            End If

        Catch ex As Exception
            RichTextBox1.AppendText("添加规则时出错：" & ex.Message & vbNewLine)
        End Try
        ' The result is False on every path; success or failure is visible only in the log box.
        Return False
    End Function
    ''' <summary>
    ''' 添加防火墙免检项目
    ''' </summary>
    ''' <param name="RulesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AddRules(ByVal RulesName As String) As Boolean
        Dim fwPolicy2 As Object
        Dim RulesObject As Object '规则
        Dim currentProfiles As Object
        Try
            ' Late-bound COM: every property and method below is resolved at run time, so a
            ' misspelt member fails only when executed and lands in the Catch.
            fwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
            RulesObject = fwPolicy2.Rules
            currentProfiles = fwPolicy2.CurrentProfileTypes
            ' The new rule object is fully built before it is added; nothing reaches the firewall
            ' until Rules.Add.
            Dim NewRule As Object = CreateObject("HNetCfg.FWRule")

            ' // 规则名称
            NewRule.Name = RulesName
            ' // 规则描述
            NewRule.Description = RulesDescription
            ' // 应用程序
            NewRule.Applicationname = RulesApplicationname
            ' // 协议
            NewRule.Protocol = NET_FW_IP_PROTOCOL_ANY
            ' // 允许通过访问
            NewRule.Enabled = True
            ' // 规则集合名称
            NewRule.Grouping = RulesGroupName
            ' // 作用于一般环境，局域网、公用网
            NewRule.Profiles = NET_FW_PROFILE2_ALL
            ' // 允许访问
            NewRule.Action = NET_FW_ACTION_ALLOW
            ' // 添加到防火墙规则集
            RulesObject.Add(NewRule)
            RichTextBox1.AppendText("添加规则成功。" & vbNewLine)
            Return True
        Catch ex As Exception
            RichTextBox1.AppendText("添加规则失败。" & vbNewLine)
            ' Any exception, from object creation through Add, ends here with False.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 调整防火墙免检项目
    ''' </summary>
    ''' <param name="RulesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ModRules(ByVal RulesName As String) As Boolean
        Dim fwPolicy2 As Object
        Dim RulesObject As Object '规则
        Dim currentProfiles As Object
        Try
            fwPolicy2 = CreateObject("HNetCfg.FwPolicy2") '创建FwPolicy2的实例
            RulesObject = fwPolicy2.Rules
            currentProfiles = fwPolicy2.CurrentProfileTypes
            ' Only the first rule with the matching name is changed, because the method returns
            ' inside the loop.
            For Each fwrule In RulesObject
                If fwrule.Name = RulesName Then
                    ' // 规则名称
                    fwrule.Name = RulesName
                    ' // 规则描述
                    fwrule.Description = RulesDescription
                    ' // 应用程序
                    fwrule.Applicationname = RulesApplicationname
                    ' // 协议
                    fwrule.Protocol = NET_FW_IP_PROTOCOL_ANY
                    ' // 允许通过访问
                    fwrule.Enabled = True
                    ' // 规则集合名称
                    fwrule.Grouping = RulesGroupName
                    ' // 作用于一般环境，局域网、公用网
                    fwrule.Profiles = NET_FW_PROFILE2_ALL
                    ' // 允许访问
                    fwrule.Action = NET_FW_ACTION_ALLOW
                    ' // 方向
                    fwrule.Direction = NET_FW_RULE_DIR_IN
                    ' // 允许通过访问
                    fwrule.Enabled = True

                    RichTextBox1.AppendText("成功调整规则。" & vbNewLine)
                    Return True
                End If
            Next fwrule
        Catch ex As Exception
            RichTextBox1.AppendText("调整规则失败。" & vbNewLine)
            Return False
        End Try
        ' Reached when no rule carries the name.
        Return False
    End Function
    ''' <summary>
    ''' 激活项目
    ''' </summary>
    ''' <param name="RulesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function RulesEnabled(ByVal RulesName As String) As Boolean
        Dim fwPolicy2 As Object
        Dim RulesObject As Object
        Dim currentProfiles As Object
        ' These COM calls sit outside the Try, so a failure to create the policy object propagates
        ' to the caller instead of being logged.
        fwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
        RulesObject = fwPolicy2.Rules
        currentProfiles = fwPolicy2.CurrentProfileTypes

        RichTextBox1.AppendText("成功激活规则。" & vbNewLine)
        Try
            For Each fwrule In RulesObject
                If fwrule.Name = RulesName Then
                    fwrule.Enabled = True
                    ' Reading the property back confirms the firewall accepted the change; on a
                    ' False read-back the loop keeps looking for another rule with the same name.
                    If fwrule.enabled Then
                        RichTextBox1.AppendText("成功激活规则。" & vbNewLine)
                        Return True
                    Else
                        RichTextBox1.AppendText("激活规则失败。" & vbNewLine)
                    End If
                End If
            Next fwrule
        Catch ex As Exception
            RichTextBox1.AppendText("激活规则时出现错误" & vbNewLine & ex.Message)
        End Try
        ' False when no rule matched, when no matched rule stayed enabled, or when enumeration
        ' threw.
        Return False
    End Function
    ''' <summary>
    ''' 检查项目是否已经存在
    ''' </summary>
    ''' <param name="RulesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ExistRules(ByVal RulesName As String) As Boolean
        Dim fwPolicy2 As Object
        Dim RulesObject As Object
        Dim currentProfiles As Object
        ' Object creation is outside the Try here too, so only errors while scanning are caught.
        fwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
        RulesObject = fwPolicy2.Rules
        currentProfiles = fwPolicy2.CurrentProfileTypes

        Try
            ' Linear scan of every firewall rule comparing names; the first match ends the search.
            For Each fwrule In RulesObject
                If fwrule.name = RulesName Then
                    Return True
                End If
            Next fwrule
        Catch ex As Exception
            ' An error during the scan is logged and treated as absent, so AddApplicationRule
            ' would go on to add a rule.
            RichTextBox1.AppendText("检查是否存在规则时出现错误" & vbNewLine & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 删除旧的规则
    ''' </summary>
    ''' <param name="RulesName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DeleteRules(ByVal RulesName As String) As Boolean
        Dim fwPolicy2 As Object
        Dim RulesObject As Object
        Dim currentProfiles As Object
        Dim RetVal As Boolean = False
        fwPolicy2 = CreateObject("HNetCfg.FwPolicy2")
        RulesObject = fwPolicy2.Rules
        currentProfiles = fwPolicy2.CurrentProfileTypes

        Try
            For Each fwrule In RulesObject
                If fwrule.Name = RulesName Then
                    ' Remove takes a rule name, so the name of the matched rule is passed rather
                    ' than the rule object.
                    RulesObject.Remove(fwrule.name)
                    RichTextBox1.AppendText("删除旧规则。" & vbNewLine)
                    RetVal = True
                End If
            Next fwrule
            ' RetVal lets the scan continue past the first match, so the result is True if at
            ' least one rule with the name was found.
            If RetVal Then
                Return True
            End If
        Catch ex As Exception
            RichTextBox1.AppendText("检查是否存在旧规则时出现错误" & vbNewLine & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Seeds the data folder from the setup folder. Existing files are left untouched so a
    ''' reinstall keeps the user's settings, except the title list, which is replaced on every run,
    ''' and the log, which is deleted. Returns True only if every step succeeded.
    ''' </summary>
    Friend Function CopyFiles() As Boolean
        If My.Computer.FileSystem.DirectoryExists(DataPath) = False Then
            My.Computer.FileSystem.CreateDirectory(DataPath)
        End If
        ' StartupPath has no trailing separator, so one is appended before the bare file names are
        ' joined to it.
        SetupDir = StartupPath & "\"
        Me.RichTextBox1.AppendText("当前安装目录：" & SetupDir & vbNewLine)
        Try

            ' The Then branch is empty: the copy runs only when the target file is missing.
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.WhiteUrlFileName) Then
            Else

                ' A missing source in the setup folder throws, and because one Try wraps all the
                ' copies, the remaining files are skipped while the ones already copied stay.
                My.Computer.FileSystem.CopyFile(SetupDir & Me.WhiteUrlFileName, "C:\ProgramData\rParentControl\" & Me.WhiteUrlFileName)
                ' AddFileSecurity reads the file's ACL, adds an allow entry for the named account
                ' and writes the whole ACL back. Here it grants the local Users group full control
                ' so the program can rewrite the file when not elevated. An error in it also
                ' aborts the remaining copies.
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.WhiteUrlFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.WhiteUrlTittleFileName) Then

                ' Deleting first makes the following existence check always fail, so this file is
                ' refreshed from the setup folder on every run.
                My.Computer.FileSystem.DeleteFile("C:\ProgramData\rParentControl\" & Me.WhiteUrlTittleFileName)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.WhiteUrlTittleFileName) Then
            Else
                My.Computer.FileSystem.CopyFile(SetupDir & Me.WhiteUrlTittleFileName, "C:\ProgramData\rParentControl\" & Me.WhiteUrlTittleFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.WhiteUrlTittleFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.WhiteIpFileName) Then
            Else
                My.Computer.FileSystem.CopyFile(SetupDir & Me.WhiteIpFileName, "C:\ProgramData\rParentControl\" & Me.WhiteIpFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.WhiteIpFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.RevIPFileName) Then
            Else
                My.Computer.FileSystem.CopyFile(SetupDir & Me.RevIPFileName, "C:\ProgramData\rParentControl\" & Me.RevIPFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.RevIPFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.ConfigFileName) Then
            Else


                ' The config file follows the same copy-if-missing rule, so settings a user
                ' changed survive reinstalls.
                My.Computer.FileSystem.CopyFile(SetupDir & Me.ConfigFileName, "C:\ProgramData\rParentControl\" & Me.ConfigFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.ConfigFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.tempFileName) Then
            Else


                My.Computer.FileSystem.CopyFile(SetupDir & Me.tempFileName, "C:\ProgramData\rParentControl\" & Me.tempFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.tempFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.tempRipFileName) Then
            Else


                My.Computer.FileSystem.CopyFile(SetupDir & Me.tempRipFileName, "C:\ProgramData\rParentControl\" & Me.tempRipFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.tempRipFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.tempUrlFileName) Then
            Else


                My.Computer.FileSystem.CopyFile(SetupDir & Me.tempUrlFileName, "C:\ProgramData\rParentControl\" & Me.tempUrlFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.tempUrlFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.RuleConfigFileName) Then
            Else

                My.Computer.FileSystem.CopyFile(SetupDir & Me.RuleConfigFileName, "C:\ProgramData\rParentControl\" & Me.RuleConfigFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.RuleConfigFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            If System.IO.File.Exists("C:\ProgramData\rParentControl\" & Me.QRConfigFileName) Then
            Else

                My.Computer.FileSystem.CopyFile(SetupDir & Me.QRConfigFileName, "C:\ProgramData\rParentControl\" & Me.QRConfigFileName)
                AddFileSecurity("C:\ProgramData\rParentControl\" & Me.QRConfigFileName, "users", FileSystemRights.FullControl, AccessControlType.Allow)
            End If
            ' The log starts empty after each configuration run; it is not recreated here.
            If System.IO.File.Exists("C:\ProgramData\rParentControl\log.txt") Then '日志文件
                My.Computer.FileSystem.DeleteFile("C:\ProgramData\rParentControl\log.txt")
            End If
            Me.RichTextBox1.AppendText("复制文件结束。：" & vbNewLine)
            Return True
        Catch ex As Exception
            ' Errors from any copy, delete or ACL change land here, and CopyFiles then returns
            ' False.
            Me.RichTextBox1.AppendText("复制文件出错：" & vbNewLine & ex.Message)
        End Try
        Return False
    End Function

    ' ======================================================================================================
    ' 添加文件权限
    ' fileName: 文件名
    ' account: 用户 
    ' ======================================================================================================
    Public Sub AddFileSecurity(ByVal fileName As String, ByVal account As String, ByVal rights As System.Security.AccessControl.FileSystemRights, ByVal controlType As System.Security.AccessControl.AccessControlType)
        ' 获取文件权限设置
        Dim fileSecurity As FileSecurity = File.GetAccessControl(fileName)
        ' 设置用户的权限 account用户 rights权限 controlType('Allow'Or'Deny')
        Dim dacl As New FileSystemAccessRule(account, rights, controlType)
        ' 添加权限
        fileSecurity.AddAccessRule(dacl)
        ' 写入文件权限
        File.SetAccessControl(fileName, fileSecurity)
    End Sub

End Class
