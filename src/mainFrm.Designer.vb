<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainFrm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainFrm))
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("已删除联系人")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("已删除聊天记录")
        Me.dataFolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.bwRecovery = New System.ComponentModel.BackgroundWorker()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lnklblManualHlp = New System.Windows.Forms.LinkLabel()
        Me.btnBack2Home = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.btnAnalysis = New System.Windows.Forms.Button()
        Me.lstWCAccount = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnBack2Phone = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.existTab = New System.Windows.Forms.TabControl()
        Me.existPg = New System.Windows.Forms.TabPage()
        Me.tvFriends = New ctrsNF.TreeViewFF()
        Me.ImageFriends = New System.Windows.Forms.ImageList(Me.components)
        Me.delPage = New System.Windows.Forms.TabPage()
        Me.tvRecycle = New System.Windows.Forms.TreeView()
        Me.imgDels = New System.Windows.Forms.ImageList(Me.components)
        Me.btnReg = New System.Windows.Forms.Button()
        Me.processProgressBar = New System.Windows.Forms.ProgressBar()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.statusBar = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel0 = New System.Windows.Forms.Panel()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.progressLoadDocuments = New System.Windows.Forms.ProgressBar()
        Me.btnOnlineMode = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnManualMode = New System.Windows.Forms.Button()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.lblConnStatus = New System.Windows.Forms.Label()
        Me.pixiPhoneLogo = New System.Windows.Forms.PictureBox()
        Me.bwGetFilesFromPhone = New System.ComponentModel.BackgroundWorker()
        Me.bwShowDel = New System.ComponentModel.BackgroundWorker()
        Me.bwShowExistedInfo = New System.ComponentModel.BackgroundWorker()
        Me.bwLoginWC = New System.ComponentModel.BackgroundWorker()
        Me.wbAccessXD = New System.Windows.Forms.WebBrowser()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.existTab.SuspendLayout()
        Me.existPg.SuspendLayout()
        Me.delPage.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel0.SuspendLayout()
        CType(Me.pixiPhoneLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'bwRecovery
        '
        Me.bwRecovery.WorkerReportsProgress = True
        Me.bwRecovery.WorkerSupportsCancellation = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lnklblManualHlp)
        Me.Panel1.Controls.Add(Me.btnBack2Home)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Controls.Add(Me.btnAnalysis)
        Me.Panel1.Controls.Add(Me.lstWCAccount)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Controls.Add(Me.txtFolder)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Location = New System.Drawing.Point(0, -1)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(860, 639)
        Me.Panel1.TabIndex = 0
        Me.Panel1.Visible = False
        '
        'lnklblManualHlp
        '
        Me.lnklblManualHlp.AutoSize = True
        Me.lnklblManualHlp.Location = New System.Drawing.Point(633, 106)
        Me.lnklblManualHlp.Name = "lnklblManualHlp"
        Me.lnklblManualHlp.Size = New System.Drawing.Size(177, 17)
        Me.lnklblManualHlp.TabIndex = 11
        Me.lnklblManualHlp.TabStop = True
        Me.lnklblManualHlp.Text = "如何获取 Documents 文件夹？"
        '
        'btnBack2Home
        '
        Me.btnBack2Home.Location = New System.Drawing.Point(12, 579)
        Me.btnBack2Home.Name = "btnBack2Home"
        Me.btnBack2Home.Size = New System.Drawing.Size(87, 33)
        Me.btnBack2Home.TabIndex = 10
        Me.btnBack2Home.Text = "返回"
        Me.btnBack2Home.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label4.Location = New System.Drawing.Point(91, 65)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(401, 17)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "导入微信数据文件，请确保所选的文件夹路径的最后一部分为 Documents"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("微软雅黑", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label3.Location = New System.Drawing.Point(85, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(205, 28)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "1. 导入微信数据文件"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(14, 4)
        Me.PictureBox2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(63, 93)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 7
        Me.PictureBox2.TabStop = False
        '
        'btnAnalysis
        '
        Me.btnAnalysis.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnAnalysis.Location = New System.Drawing.Point(761, 579)
        Me.btnAnalysis.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnAnalysis.Name = "btnAnalysis"
        Me.btnAnalysis.Size = New System.Drawing.Size(87, 33)
        Me.btnAnalysis.TabIndex = 6
        Me.btnAnalysis.Text = "分析"
        Me.btnAnalysis.UseVisualStyleBackColor = True
        '
        'lstWCAccount
        '
        Me.lstWCAccount.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.lstWCAccount.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lstWCAccount.FullRowSelect = True
        Me.lstWCAccount.HideSelection = False
        Me.lstWCAccount.Location = New System.Drawing.Point(398, 229)
        Me.lstWCAccount.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lstWCAccount.Name = "lstWCAccount"
        Me.lstWCAccount.Size = New System.Drawing.Size(448, 338)
        Me.lstWCAccount.TabIndex = 5
        Me.lstWCAccount.UseCompatibleStateImageBehavior = False
        Me.lstWCAccount.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "编号"
        Me.ColumnHeader1.Width = 40
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "微信号"
        Me.ColumnHeader2.Width = 150
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "微信机器码"
        Me.ColumnHeader3.Width = 281
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label2.Location = New System.Drawing.Point(394, 200)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 17)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "微信帐号"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(761, 136)
        Me.Button1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(87, 23)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "浏览..."
        Me.Button1.UseVisualStyleBackColor = True
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(394, 136)
        Me.txtFolder.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(359, 23)
        Me.txtFolder.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.Location = New System.Drawing.Point(391, 106)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(225, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "微信数据文件所在的 Documents 文件夹"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(3, 106)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(360, 514)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.wbAccessXD)
        Me.Panel2.Controls.Add(Me.btnBack2Phone)
        Me.Panel2.Controls.Add(Me.Label11)
        Me.Panel2.Controls.Add(Me.Label10)
        Me.Panel2.Controls.Add(Me.LinkLabel2)
        Me.Panel2.Controls.Add(Me.existTab)
        Me.Panel2.Controls.Add(Me.btnReg)
        Me.Panel2.Controls.Add(Me.processProgressBar)
        Me.Panel2.Controls.Add(Me.btnBack)
        Me.Panel2.Controls.Add(Me.btnExit)
        Me.Panel2.Controls.Add(Me.Label5)
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.PictureBox3)
        Me.Panel2.Location = New System.Drawing.Point(0, -1)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(860, 652)
        Me.Panel2.TabIndex = 1
        '
        'btnBack2Phone
        '
        Me.btnBack2Phone.Location = New System.Drawing.Point(530, 595)
        Me.btnBack2Phone.Name = "btnBack2Phone"
        Me.btnBack2Phone.Size = New System.Drawing.Size(132, 33)
        Me.btnBack2Phone.TabIndex = 22
        Me.btnBack2Phone.Text = "恢复到手机"
        Me.btnBack2Phone.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Red
        Me.Label11.Location = New System.Drawing.Point(360, 104)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(500, 17)
        Me.Label11.TabIndex = 21
        Me.Label11.Text = "删除的聊天记录对应的联系人信息是基于人工智能技术推测而得，不保证准确性，仅供参考。"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(410, 65)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(438, 17)
        Me.Label10.TabIndex = 20
        Me.Label10.Text = "电子邮件：support@vendor.example      QQ:12345678      Skype: vendor.support"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(726, 28)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(122, 17)
        Me.LinkLabel2.TabIndex = 19
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "http://www.vendor.example"
        '
        'existTab
        '
        Me.existTab.Controls.Add(Me.existPg)
        Me.existTab.Controls.Add(Me.delPage)
        Me.existTab.Location = New System.Drawing.Point(10, 104)
        Me.existTab.Name = "existTab"
        Me.existTab.SelectedIndex = 0
        Me.existTab.Size = New System.Drawing.Size(839, 441)
        Me.existTab.TabIndex = 18
        '
        'existPg
        '
        Me.existPg.BackColor = System.Drawing.SystemColors.Control
        Me.existPg.Controls.Add(Me.tvFriends)
        Me.existPg.Location = New System.Drawing.Point(4, 26)
        Me.existPg.Name = "existPg"
        Me.existPg.Padding = New System.Windows.Forms.Padding(3)
        Me.existPg.Size = New System.Drawing.Size(831, 411)
        Me.existPg.TabIndex = 0
        Me.existPg.Text = "未删除记录"
        '
        'tvFriends
        '
        Me.tvFriends.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvFriends.FullRowSelect = True
        Me.tvFriends.HideSelection = False
        Me.tvFriends.ImageIndex = 0
        Me.tvFriends.ImageList = Me.ImageFriends
        Me.tvFriends.ItemHeight = 40
        Me.tvFriends.Location = New System.Drawing.Point(0, 0)
        Me.tvFriends.Name = "tvFriends"
        Me.tvFriends.SelectedImageIndex = 0
        Me.tvFriends.ShowLines = False
        Me.tvFriends.Size = New System.Drawing.Size(278, 411)
        Me.tvFriends.TabIndex = 0
        '
        'ImageFriends
        '
        Me.ImageFriends.ImageStream = CType(resources.GetObject("ImageFriends.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageFriends.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageFriends.Images.SetKeyName(0, "noImg")
        '
        'delPage
        '
        Me.delPage.BackColor = System.Drawing.SystemColors.Control
        Me.delPage.Controls.Add(Me.tvRecycle)
        Me.delPage.Location = New System.Drawing.Point(4, 26)
        Me.delPage.Name = "delPage"
        Me.delPage.Padding = New System.Windows.Forms.Padding(3)
        Me.delPage.Size = New System.Drawing.Size(831, 411)
        Me.delPage.TabIndex = 2
        Me.delPage.Text = "已删除信息"
        '
        'tvRecycle
        '
        Me.tvRecycle.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvRecycle.Font = New System.Drawing.Font("微软雅黑", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.tvRecycle.FullRowSelect = True
        Me.tvRecycle.HideSelection = False
        Me.tvRecycle.ImageIndex = 0
        Me.tvRecycle.ImageList = Me.imgDels
        Me.tvRecycle.Indent = 25
        Me.tvRecycle.ItemHeight = 32
        Me.tvRecycle.Location = New System.Drawing.Point(0, 0)
        Me.tvRecycle.Name = "tvRecycle"
        TreeNode1.ImageKey = "iconContacts"
        TreeNode1.Name = "ndContacts"
        TreeNode1.SelectedImageKey = "iconContacts"
        TreeNode1.Text = "已删除联系人"
        TreeNode2.ImageKey = "iconMessage"
        TreeNode2.Name = "ndMessage"
        TreeNode2.SelectedImageKey = "iconMessage"
        TreeNode2.Text = "已删除聊天记录"
        Me.tvRecycle.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2})
        Me.tvRecycle.SelectedImageIndex = 0
        Me.tvRecycle.Size = New System.Drawing.Size(278, 411)
        Me.tvRecycle.TabIndex = 0
        '
        'imgDels
        '
        Me.imgDels.ImageStream = CType(resources.GetObject("imgDels.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgDels.TransparentColor = System.Drawing.Color.Transparent
        Me.imgDels.Images.SetKeyName(0, "iconContacts")
        Me.imgDels.Images.SetKeyName(1, "iconMessage")
        '
        'btnReg
        '
        Me.btnReg.Location = New System.Drawing.Point(668, 594)
        Me.btnReg.Name = "btnReg"
        Me.btnReg.Size = New System.Drawing.Size(87, 33)
        Me.btnReg.TabIndex = 17
        Me.btnReg.Text = "注册"
        Me.btnReg.UseVisualStyleBackColor = True
        '
        'processProgressBar
        '
        Me.processProgressBar.Location = New System.Drawing.Point(10, 552)
        Me.processProgressBar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.processProgressBar.Name = "processProgressBar"
        Me.processProgressBar.Size = New System.Drawing.Size(836, 33)
        Me.processProgressBar.TabIndex = 16
        '
        'btnBack
        '
        Me.btnBack.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnBack.Location = New System.Drawing.Point(10, 594)
        Me.btnBack.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(87, 33)
        Me.btnBack.TabIndex = 15
        Me.btnBack.Text = "返回"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnExit.Location = New System.Drawing.Point(761, 594)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(87, 33)
        Me.btnExit.TabIndex = 14
        Me.btnExit.Text = "退出"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label5.Location = New System.Drawing.Point(87, 74)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(176, 17)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "分析、恢复并显示微信聊天记录"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("微软雅黑", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label6.Location = New System.Drawing.Point(82, 28)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(247, 28)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "2. 分析恢复微信聊天记录"
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(10, 13)
        Me.PictureBox3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(63, 93)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox3.TabIndex = 10
        Me.PictureBox3.TabStop = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusBar})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 642)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(857, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'statusBar
        '
        Me.statusBar.Name = "statusBar"
        Me.statusBar.Size = New System.Drawing.Size(0, 17)
        '
        'Panel0
        '
        Me.Panel0.Controls.Add(Me.Label9)
        Me.Panel0.Controls.Add(Me.LinkLabel1)
        Me.Panel0.Controls.Add(Me.Label8)
        Me.Panel0.Controls.Add(Me.progressLoadDocuments)
        Me.Panel0.Controls.Add(Me.btnOnlineMode)
        Me.Panel0.Controls.Add(Me.Label7)
        Me.Panel0.Controls.Add(Me.btnManualMode)
        Me.Panel0.Controls.Add(Me.lblMode)
        Me.Panel0.Controls.Add(Me.lblConnStatus)
        Me.Panel0.Controls.Add(Me.pixiPhoneLogo)
        Me.Panel0.Location = New System.Drawing.Point(0, 0)
        Me.Panel0.Name = "Panel0"
        Me.Panel0.Size = New System.Drawing.Size(860, 639)
        Me.Panel0.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(302, 609)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(406, 17)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "邮箱：support@vendor.example    QQ: 12345678     Skype: vendor.support"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(222, 610)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(68, 17)
        Me.LinkLabel1.TabIndex = 8
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "示例公司官网"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(159, 610)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(68, 17)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "客户支持："
        '
        'progressLoadDocuments
        '
        Me.progressLoadDocuments.Location = New System.Drawing.Point(162, 579)
        Me.progressLoadDocuments.Name = "progressLoadDocuments"
        Me.progressLoadDocuments.Size = New System.Drawing.Size(546, 23)
        Me.progressLoadDocuments.TabIndex = 6
        Me.progressLoadDocuments.Visible = False
        '
        'btnOnlineMode
        '
        Me.btnOnlineMode.Enabled = False
        Me.btnOnlineMode.Location = New System.Drawing.Point(633, 552)
        Me.btnOnlineMode.Name = "btnOnlineMode"
        Me.btnOnlineMode.Size = New System.Drawing.Size(75, 23)
        Me.btnOnlineMode.TabIndex = 5
        Me.btnOnlineMode.Text = "联机模式"
        Me.btnOnlineMode.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(159, 555)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(436, 17)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "如果安装微信的 iOS 设备成功连接，您可以直接操作 iOS 设备上的微信，请使用"
        '
        'btnManualMode
        '
        Me.btnManualMode.Location = New System.Drawing.Point(633, 522)
        Me.btnManualMode.Name = "btnManualMode"
        Me.btnManualMode.Size = New System.Drawing.Size(75, 23)
        Me.btnManualMode.TabIndex = 3
        Me.btnManualMode.Text = "手工模式"
        Me.btnManualMode.UseVisualStyleBackColor = True
        '
        'lblMode
        '
        Me.lblMode.AutoSize = True
        Me.lblMode.Location = New System.Drawing.Point(159, 525)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(456, 17)
        Me.lblMode.TabIndex = 2
        Me.lblMode.Text = "如果始终无法连接 iOS 设备或者微信，或者您已经有了微信数据文件，您也可以使用"
        '
        'lblConnStatus
        '
        Me.lblConnStatus.AutoSize = True
        Me.lblConnStatus.ForeColor = System.Drawing.Color.Red
        Me.lblConnStatus.Location = New System.Drawing.Point(159, 499)
        Me.lblConnStatus.Name = "lblConnStatus"
        Me.lblConnStatus.Size = New System.Drawing.Size(567, 17)
        Me.lblConnStatus.TabIndex = 1
        Me.lblConnStatus.Text = "iWe 未能检测到您的 iOS 设备，请确保您的电脑安装了 iTunes 并且您的 iOS 设备已经连接到电脑上了。"
        Me.lblConnStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pixiPhoneLogo
        '
        Me.pixiPhoneLogo.Image = CType(resources.GetObject("pixiPhoneLogo.Image"), System.Drawing.Image)
        Me.pixiPhoneLogo.Location = New System.Drawing.Point(254, 62)
        Me.pixiPhoneLogo.Name = "pixiPhoneLogo"
        Me.pixiPhoneLogo.Size = New System.Drawing.Size(364, 417)
        Me.pixiPhoneLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pixiPhoneLogo.TabIndex = 0
        Me.pixiPhoneLogo.TabStop = False
        '
        'bwGetFilesFromPhone
        '
        Me.bwGetFilesFromPhone.WorkerReportsProgress = True
        '
        'bwShowDel
        '
        '
        'bwShowExistedInfo
        '
        '
        'bwLoginWC
        '
        Me.bwLoginWC.WorkerReportsProgress = True
        '
        'wbAccessXD
        '
        Me.wbAccessXD.Location = New System.Drawing.Point(345, 13)
        Me.wbAccessXD.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbAccessXD.Name = "wbAccessXD"
        Me.wbAccessXD.Size = New System.Drawing.Size(104, 32)
        Me.wbAccessXD.TabIndex = 23
        Me.wbAccessXD.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1
        '
        'mainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(857, 664)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel0)
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.Name = "mainFrm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.existTab.ResumeLayout(False)
        Me.existPg.ResumeLayout(False)
        Me.delPage.ResumeLayout(False)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel0.ResumeLayout(False)
        Me.Panel0.PerformLayout()
        CType(Me.pixiPhoneLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dataFolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents bwRecovery As System.ComponentModel.BackgroundWorker
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lstWCAccount As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnAnalysis As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents processProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents statusBar As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnReg As System.Windows.Forms.Button
    Friend WithEvents existTab As System.Windows.Forms.TabControl
    Friend WithEvents existPg As System.Windows.Forms.TabPage
    Friend WithEvents ImageFriends As System.Windows.Forms.ImageList
    Friend WithEvents Panel0 As System.Windows.Forms.Panel
    Friend WithEvents btnManualMode As System.Windows.Forms.Button
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents lblConnStatus As System.Windows.Forms.Label
    Friend WithEvents pixiPhoneLogo As System.Windows.Forms.PictureBox
    Friend WithEvents btnOnlineMode As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents progressLoadDocuments As System.Windows.Forms.ProgressBar
    Friend WithEvents btnBack2Home As System.Windows.Forms.Button
    Friend WithEvents lnklblManualHlp As System.Windows.Forms.LinkLabel
    Friend WithEvents bwGetFilesFromPhone As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents delPage As System.Windows.Forms.TabPage
    Friend WithEvents tvRecycle As System.Windows.Forms.TreeView
    Friend WithEvents imgDels As System.Windows.Forms.ImageList
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents bwShowDel As System.ComponentModel.BackgroundWorker
    Friend WithEvents btnBack2Phone As System.Windows.Forms.Button
    Friend WithEvents tvFriends As ctrsNF.TreeViewFF
    Friend WithEvents bwShowExistedInfo As System.ComponentModel.BackgroundWorker
    Friend WithEvents bwLoginWC As System.ComponentModel.BackgroundWorker
    Friend WithEvents wbAccessXD As System.Windows.Forms.WebBrowser
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
