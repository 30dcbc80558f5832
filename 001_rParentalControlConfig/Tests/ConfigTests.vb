Public Class ConfigTests
    Implements IDisposable
    Private Shared ReadOnly Names() As String = {"wu", "wt", "wi", "ri", "co", "t", "tr", "tu", "RO", "QR"}
    Private Const Data As String = "C:\ProgramData\rParentControl\"

    Public Sub New()
        ' Each test starts in an empty data folder; the data path names files in the working directory.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        For Each name As String In Names
            File.WriteAllText(Application.StartupPath & "\" & name & ".dat", "installed " & name)
        Next
    End Sub

    ' The install folder's files lie beside the test host, so they are removed again.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name As String In Names
            File.Delete(Application.StartupPath & "\" & name & ".dat")
        Next
    End Sub

    Private Shared Function Mode(ByVal file As String) As String
        Dim stat As Process = Process.Start(New ProcessStartInfo("stat", "-c %a """ & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Mode = stat.StandardOutput.ReadToEnd().Trim()
        stat.WaitForExit()
    End Function

    ''' <summary>The exemption is added for the install folder's bravaNo.exe, and replaced on a second run.</summary>
    <Fact>
    Public Sub FirewallExemptionIsAddedThenReplaced()
        Using form As New rParentalControlConfig.Form1
            form.AddApplicationRule()
            Assert.Contains("添加规则成功。", form.RichTextBox1.Text)
            Assert.DoesNotContain("删除旧规则。", form.RichTextBox1.Text)
        End Using
        Using form As New rParentalControlConfig.Form1
            form.AddApplicationRule()
            Assert.Matches("删除旧规则。\r\n添加规则成功。", form.RichTextBox1.Text)
        End Using
        Dim rules() As String = File.ReadAllLines("firewall-rules.txt")
        Assert.Single(rules)
        Assert.Contains("Name=bravaNoNetControl4.0" & vbTab, rules(0))
        Assert.Contains("ApplicationName=" & Application.StartupPath & "\bravaNo.exe" & vbTab, rules(0))
    End Sub

    ''' <summary>The ten files are copied into the data folder, open to all users, and the old log goes.</summary>
    <Fact>
    Public Sub DataFilesAreCopiedAndOpenedToUsers()
        File.WriteAllText(Data & "log.txt", "old log")
        Using form As New rParentalControlConfig.Form1
            Assert.True(form.CopyFiles())
            Assert.EndsWith("复制文件结束。：" & vbCrLf, form.RichTextBox1.Text)
        End Using
        For Each name As String In Names
            Assert.Equal("installed " & name, File.ReadAllText(Data & name & ".dat"))
            Assert.Equal("666", Mode(Data & name & ".dat"))
        Next
        Assert.False(File.Exists(Data & "log.txt"))
    End Sub

    ''' <summary>A data file already present is kept, except wt.dat, which the installer always replaces.</summary>
    <Fact>
    Public Sub PresentDataFilesAreKeptButTitlesReplaced()
        File.WriteAllText(Data & "wu.dat", "kept")
        File.WriteAllText(Data & "wt.dat", "old titles")
        Using form As New rParentalControlConfig.Form1
            Assert.True(form.CopyFiles())
        End Using
        Assert.Equal("kept", File.ReadAllText(Data & "wu.dat"))
        Assert.Equal("installed wt", File.ReadAllText(Data & "wt.dat"))
    End Sub
End Class
