<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmManager
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmManager))
        Me.cBox_EnableBox = New System.Windows.Forms.CheckBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.btn_AddUrl = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lbox_RevIP = New System.Windows.Forms.ListBox()
        Me.lbox_Temp = New System.Windows.Forms.ListBox()
        Me.lbox_URL = New System.Windows.Forms.ListBox()
        Me.btn_IPlistboxshow = New System.Windows.Forms.Button()
        Me.lbox_IP = New System.Windows.Forms.ListBox()
        Me.lbox_Tittle = New System.Windows.Forms.ListBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btn_DeleteUrl = New System.Windows.Forms.Button()
        Me.CheckBox_QQ = New System.Windows.Forms.CheckBox()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cBox_EnableBox
        '
        Me.cBox_EnableBox.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.cBox_EnableBox.Location = New System.Drawing.Point(118, 12)
        Me.cBox_EnableBox.Name = "cBox_EnableBox"
        Me.cBox_EnableBox.Size = New System.Drawing.Size(158, 33)
        Me.cBox_EnableBox.TabIndex = 1
        Me.cBox_EnableBox.Text = "启用上网控制"
        Me.cBox_EnableBox.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(259, 12)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(274, 29)
        Me.TextBox1.TabIndex = 2
        Me.TextBox1.Text = "请输入网站域名如：www.baidu.com"
        '
        'btn_AddUrl
        '
        Me.btn_AddUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_AddUrl.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btn_AddUrl.Location = New System.Drawing.Point(539, 7)
        Me.btn_AddUrl.Name = "btn_AddUrl"
        Me.btn_AddUrl.Size = New System.Drawing.Size(102, 36)
        Me.btn_AddUrl.TabIndex = 3
        Me.btn_AddUrl.Text = "添加网址"
        Me.btn_AddUrl.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 50)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbox_RevIP)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbox_Temp)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbox_URL)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.btn_IPlistboxshow)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lbox_IP)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lbox_Tittle)
        Me.SplitContainer1.Size = New System.Drawing.Size(792, 356)
        Me.SplitContainer1.SplitterDistance = 415
        Me.SplitContainer1.TabIndex = 4
        '
        'lbox_RevIP
        '
        Me.lbox_RevIP.FormattingEnabled = True
        Me.lbox_RevIP.ItemHeight = 12
        Me.lbox_RevIP.Location = New System.Drawing.Point(176, 22)
        Me.lbox_RevIP.Name = "lbox_RevIP"
        Me.lbox_RevIP.Size = New System.Drawing.Size(147, 40)
        Me.lbox_RevIP.TabIndex = 3
        Me.lbox_RevIP.Visible = False
        '
        'lbox_Temp
        '
        Me.lbox_Temp.FormattingEnabled = True
        Me.lbox_Temp.ItemHeight = 12
        Me.lbox_Temp.Location = New System.Drawing.Point(12, 95)
        Me.lbox_Temp.Name = "lbox_Temp"
        Me.lbox_Temp.Size = New System.Drawing.Size(323, 196)
        Me.lbox_Temp.Sorted = True
        Me.lbox_Temp.TabIndex = 2
        Me.lbox_Temp.Visible = False
        '
        'lbox_URL
        '
        Me.lbox_URL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbox_URL.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lbox_URL.FormattingEnabled = True
        Me.lbox_URL.ItemHeight = 25
        Me.lbox_URL.Location = New System.Drawing.Point(0, 0)
        Me.lbox_URL.Name = "lbox_URL"
        Me.lbox_URL.Size = New System.Drawing.Size(415, 354)
        Me.lbox_URL.TabIndex = 0
        '
        'btn_IPlistboxshow
        '
        Me.btn_IPlistboxshow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_IPlistboxshow.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btn_IPlistboxshow.Location = New System.Drawing.Point(215, 240)
        Me.btn_IPlistboxshow.Name = "btn_IPlistboxshow"
        Me.btn_IPlistboxshow.Size = New System.Drawing.Size(145, 35)
        Me.btn_IPlistboxshow.TabIndex = 6
        Me.btn_IPlistboxshow.Text = "显示IP地址"
        Me.btn_IPlistboxshow.UseVisualStyleBackColor = True
        Me.btn_IPlistboxshow.Visible = False
        '
        'lbox_IP
        '
        Me.lbox_IP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbox_IP.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lbox_IP.FormattingEnabled = True
        Me.lbox_IP.ItemHeight = 25
        Me.lbox_IP.Location = New System.Drawing.Point(0, 0)
        Me.lbox_IP.Name = "lbox_IP"
        Me.lbox_IP.Size = New System.Drawing.Size(373, 354)
        Me.lbox_IP.TabIndex = 1
        Me.lbox_IP.Visible = False
        '
        'lbox_Tittle
        '
        Me.lbox_Tittle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbox_Tittle.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lbox_Tittle.FormattingEnabled = True
        Me.lbox_Tittle.ItemHeight = 25
        Me.lbox_Tittle.Location = New System.Drawing.Point(0, 0)
        Me.lbox_Tittle.Name = "lbox_Tittle"
        Me.lbox_Tittle.Size = New System.Drawing.Size(373, 354)
        Me.lbox_Tittle.TabIndex = 0
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Font = New System.Drawing.Font("微软雅黑", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 396)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(792, 27)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(34, 22)
        Me.ToolStripStatusLabel1.Text = "OK"
        '
        'btn_DeleteUrl
        '
        Me.btn_DeleteUrl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_DeleteUrl.Enabled = False
        Me.btn_DeleteUrl.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btn_DeleteUrl.Location = New System.Drawing.Point(647, 8)
        Me.btn_DeleteUrl.Name = "btn_DeleteUrl"
        Me.btn_DeleteUrl.Size = New System.Drawing.Size(135, 36)
        Me.btn_DeleteUrl.TabIndex = 6
        Me.btn_DeleteUrl.Text = "删除选定网址"
        Me.btn_DeleteUrl.UseVisualStyleBackColor = True
        '
        'CheckBox_QQ
        '
        Me.CheckBox_QQ.AutoSize = True
        Me.CheckBox_QQ.Font = New System.Drawing.Font("微软雅黑", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.CheckBox_QQ.Location = New System.Drawing.Point(11, 12)
        Me.CheckBox_QQ.Name = "CheckBox_QQ"
        Me.CheckBox_QQ.Size = New System.Drawing.Size(101, 30)
        Me.CheckBox_QQ.TabIndex = 8
        Me.CheckBox_QQ.Text = "禁止QQ"
        Me.CheckBox_QQ.UseVisualStyleBackColor = True
        '
        'frmManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 423)
        Me.Controls.Add(Me.CheckBox_QQ)
        Me.Controls.Add(Me.btn_DeleteUrl)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.btn_AddUrl)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.cBox_EnableBox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmManager"
        Me.Text = "设置"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cBox_EnableBox As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents btn_AddUrl As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents lbox_URL As System.Windows.Forms.ListBox
    Friend WithEvents lbox_IP As System.Windows.Forms.ListBox
    Friend WithEvents lbox_Tittle As System.Windows.Forms.ListBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btn_IPlistboxshow As System.Windows.Forms.Button
    Friend WithEvents lbox_Temp As System.Windows.Forms.ListBox
    Friend WithEvents lbox_RevIP As System.Windows.Forms.ListBox
    Friend WithEvents btn_DeleteUrl As System.Windows.Forms.Button
    Friend WithEvents CheckBox_QQ As System.Windows.Forms.CheckBox

End Class
