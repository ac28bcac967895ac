Partial Class mainFormFirm
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainFormFirm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.Reconfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.Utilities = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_Temp_Folder = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_Tool_Folder = New System.Windows.Forms.ToolStripMenuItem()
        Me.TaskMgr = New System.Windows.Forms.ToolStripMenuItem()
        Me.Remove_Encrypted_Passwords = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowClientIDPasswordEntry = New System.Windows.Forms.ToolStripMenuItem()
        Me.Update_Renamed = New System.Windows.Forms.ToolStripMenuItem()
        Me.Tool_Version = New System.Windows.Forms.ToolStripMenuItem()
        Me.NoComparesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Instructions = New System.Windows.Forms.ToolStripMenuItem()
        Me.username = New System.Windows.Forms.TextBox()
        Me.password = New System.Windows.Forms.TextBox()
        Me.statusBox = New System.Windows.Forms.TextBox()
        Me.lblClientID = New System.Windows.Forms.Label()
        Me.lblClientPwd = New System.Windows.Forms.Label()
        Me.AxRAClient1 = New AxSyncClientLib.AxRAClient()
        Me.cboClients = New System.Windows.Forms.ComboBox()
        Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBoxSideTabs = New System.Windows.Forms.Panel()
        Me.tabGlobalRASControl = New LORVIROClientTool.LORVIROTabControl()
        Me.tabGlobalTransfer = New System.Windows.Forms.TabPage()
        Me.lblTotalProgress = New System.Windows.Forms.Label()
        Me.TotalProgressBar = New System.Windows.Forms.ProgressBar()
        Me.lblFileProgress = New System.Windows.Forms.Label()
        Me.FileProgressBar = New System.Windows.Forms.ProgressBar()
        Me.gbTransferRetrieve = New System.Windows.Forms.Panel()
        Me.txtTransferRetrieve = New System.Windows.Forms.Label()
        Me.btnTransferSendToOffice = New System.Windows.Forms.Button()
        Me.gbTransferMyData = New System.Windows.Forms.Panel()
        Me.cbSends = New System.Windows.Forms.ComboBox()
        Me.btnRefreshcbSends = New System.Windows.Forms.Button()
        Me.txtTransferWorking = New System.Windows.Forms.Label()
        Me.btnTransferSendToClient = New System.Windows.Forms.Button()
        Me.gbTransferWorking = New System.Windows.Forms.Panel()
        Me.txtExploreFolders = New System.Windows.Forms.Label()
        Me.btnTransferExploreFolders = New System.Windows.Forms.Button()
        Me.gbTransferReview = New System.Windows.Forms.Panel()
        Me.cbRetrieves = New System.Windows.Forms.ComboBox()
        Me.btnRefreshcbRetrieves = New System.Windows.Forms.Button()
        Me.txtTransferReview = New System.Windows.Forms.Label()
        Me.btnTransferRetrieveData = New System.Windows.Forms.Button()
        Me.tabGlobalSupport = New System.Windows.Forms.TabPage()
        Me.gbLogin = New System.Windows.Forms.Panel()
        Me.TextBox1 = New System.Windows.Forms.Label()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.gbRASMgmt = New System.Windows.Forms.Panel()
        Me.txtRASMgmt = New System.Windows.Forms.Label()
        Me.btnRASMgmt = New System.Windows.Forms.Button()
        Me.gbSupportSecureSendPort = New System.Windows.Forms.Panel()
        Me.txtSupportSecureSendPort = New System.Windows.Forms.Label()
        Me.btnSupportSecureSendPort = New System.Windows.Forms.Button()
        Me.gbSupportHostingPort = New System.Windows.Forms.Panel()
        Me.txtSupportHostingPort = New System.Windows.Forms.Label()
        Me.btnSupportHostingPort = New System.Windows.Forms.Button()
        Me.gbSupportTransferPort = New System.Windows.Forms.Panel()
        Me.txtSupportTransferPort = New System.Windows.Forms.Label()
        Me.btnSupportTransferPort = New System.Windows.Forms.Button()
        Me.gbSupportDiagsLogs = New System.Windows.Forms.Panel()
        Me.txtSupportDiagsLogs = New System.Windows.Forms.Label()
        Me.btnSupportDiagsLogs = New System.Windows.Forms.Button()
        Me.gbSupportSpeedTest = New System.Windows.Forms.Panel()
        Me.txtSupportSpeedTest = New System.Windows.Forms.Label()
        Me.btnSupportSpeedTest = New System.Windows.Forms.Button()
        Me.gbSupportTicket = New System.Windows.Forms.Panel()
        Me.txtSupportTicket = New System.Windows.Forms.Label()
        Me.btnSupportTicket = New System.Windows.Forms.Button()
        Me.tabGlobalDesktopSharing = New System.Windows.Forms.TabPage()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnNVClient = New System.Windows.Forms.Button()
        Me.TextBox5 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TextBox4 = New System.Windows.Forms.Label()
        Me.btnSplashClient = New System.Windows.Forms.Button()
        Me.gbDesktopNetviewer = New System.Windows.Forms.Panel()
        Me.txtDesktopNetviewer = New System.Windows.Forms.Label()
        Me.btnNV = New System.Windows.Forms.Button()
        Me.gbDesktopSelrono = New System.Windows.Forms.Panel()
        Me.txtDesktopSelrono = New System.Windows.Forms.Label()
        Me.btnSelrono = New System.Windows.Forms.Button()
        Me.tabGlobalSecureSend = New System.Windows.Forms.TabPage()
        Me.txtExploreFolders2 = New System.Windows.Forms.Label()
        Me.btnTransferExploreFolders2 = New System.Windows.Forms.Button()
        Me.TextBox3 = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.Label()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.tabGlobalSSToClient = New System.Windows.Forms.TabPage()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.cbSRClientList = New System.Windows.Forms.ComboBox()
        Me.groupBoxSS2 = New System.Windows.Forms.Panel()
        Me.lvSecureSend = New System.Windows.Forms.ListView()
        Me.chName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chSize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chModified = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chLocation = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.btnSecureSend = New System.Windows.Forms.Button()
        Me.groupBoxSS1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.panFavorites = New System.Windows.Forms.Panel()
        Me.btnFavorites = New System.Windows.Forms.Button()
        Me.tvFavorites = New System.Windows.Forms.TreeView()
        Me.panAll = New System.Windows.Forms.Panel()
        Me.btnAll = New System.Windows.Forms.Button()
        Me.tvAll = New System.Windows.Forms.TreeView()
        Me.RASLogo = New System.Windows.Forms.PictureBox()
        Me.iconList = New System.Windows.Forms.ImageList(Me.components)
        Me.MainMenu1.SuspendLayout()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxSideTabs.SuspendLayout()
        Me.tabGlobalRASControl.SuspendLayout()
        Me.tabGlobalTransfer.SuspendLayout()
        Me.gbTransferRetrieve.SuspendLayout()
        Me.gbTransferMyData.SuspendLayout()
        Me.gbTransferWorking.SuspendLayout()
        Me.gbTransferReview.SuspendLayout()
        Me.tabGlobalSupport.SuspendLayout()
        Me.gbLogin.SuspendLayout()
        Me.gbRASMgmt.SuspendLayout()
        Me.gbSupportSecureSendPort.SuspendLayout()
        Me.gbSupportHostingPort.SuspendLayout()
        Me.gbSupportTransferPort.SuspendLayout()
        Me.gbSupportDiagsLogs.SuspendLayout()
        Me.gbSupportSpeedTest.SuspendLayout()
        Me.gbSupportTicket.SuspendLayout()
        Me.tabGlobalDesktopSharing.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.gbDesktopNetviewer.SuspendLayout()
        Me.gbDesktopSelrono.SuspendLayout()
        Me.tabGlobalSecureSend.SuspendLayout()
        Me.tabGlobalSSToClient.SuspendLayout()
        Me.groupBoxSS2.SuspendLayout()
        Me.groupBoxSS1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.panFavorites.SuspendLayout()
        Me.panAll.SuspendLayout()
        CType(Me.RASLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Reconfigure, Me.Utilities, Me.Instructions})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MainMenu1.Size = New System.Drawing.Size(1386, 28)
        Me.MainMenu1.TabIndex = 27
        '
        'Reconfigure
        '
        Me.Reconfigure.Name = "Reconfigure"
        Me.Reconfigure.Size = New System.Drawing.Size(101, 24)
        Me.Reconfigure.Text = "Reconfigure"
        '
        'Utilities
        '
        Me.Utilities.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Explore_Temp_Folder, Me.Explore_Tool_Folder, Me.TaskMgr, Me.Remove_Encrypted_Passwords, Me.ShowClientIDPasswordEntry, Me.Update_Renamed, Me.Tool_Version, Me.NoComparesToolStripMenuItem})
        Me.Utilities.Name = "Utilities"
        Me.Utilities.Size = New System.Drawing.Size(71, 24)
        Me.Utilities.Text = "Utilities"
        '
        'Explore_Temp_Folder
        '
        Me.Explore_Temp_Folder.Name = "Explore_Temp_Folder"
        Me.Explore_Temp_Folder.Size = New System.Drawing.Size(286, 26)
        Me.Explore_Temp_Folder.Text = "Explore Temp Folder"
        '
        'Explore_Tool_Folder
        '
        Me.Explore_Tool_Folder.Name = "Explore_Tool_Folder"
        Me.Explore_Tool_Folder.Size = New System.Drawing.Size(286, 26)
        Me.Explore_Tool_Folder.Text = "Explore Tool Folder"
        '
        'TaskMgr
        '
        Me.TaskMgr.Name = "TaskMgr"
        Me.TaskMgr.Size = New System.Drawing.Size(286, 26)
        Me.TaskMgr.Text = "Task Manager"
        '
        'Remove_Encrypted_Passwords
        '
        Me.Remove_Encrypted_Passwords.Name = "Remove_Encrypted_Passwords"
        Me.Remove_Encrypted_Passwords.Size = New System.Drawing.Size(286, 26)
        Me.Remove_Encrypted_Passwords.Text = "Remove Encrypted Passwords"
        '
        'ShowClientIDPasswordEntry
        '
        Me.ShowClientIDPasswordEntry.Name = "ShowClientIDPasswordEntry"
        Me.ShowClientIDPasswordEntry.Size = New System.Drawing.Size(286, 26)
        Me.ShowClientIDPasswordEntry.Text = "Show Client ID/Password Entry"
        '
        'Update_Renamed
        '
        Me.Update_Renamed.Name = "Update_Renamed"
        Me.Update_Renamed.Size = New System.Drawing.Size(286, 26)
        Me.Update_Renamed.Text = "Update"
        '
        'Tool_Version
        '
        Me.Tool_Version.Name = "Tool_Version"
        Me.Tool_Version.Size = New System.Drawing.Size(286, 26)
        Me.Tool_Version.Text = "Tool Version"
        '
        'NoComparesToolStripMenuItem
        '
        Me.NoComparesToolStripMenuItem.Name = "NoComparesToolStripMenuItem"
        Me.NoComparesToolStripMenuItem.Size = New System.Drawing.Size(286, 26)
        Me.NoComparesToolStripMenuItem.Text = "Skip Compare"
        '
        'Instructions
        '
        Me.Instructions.Name = "Instructions"
        Me.Instructions.Size = New System.Drawing.Size(96, 24)
        Me.Instructions.Text = "Instructions"
        '
        'username
        '
        Me.username.AcceptsReturn = True
        Me.username.BackColor = System.Drawing.SystemColors.Window
        Me.username.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.username.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.username.ForeColor = System.Drawing.SystemColors.WindowText
        Me.username.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.username.Location = New System.Drawing.Point(349, 551)
        Me.username.Margin = New System.Windows.Forms.Padding(4)
        Me.username.MaxLength = 0
        Me.username.Name = "username"
        Me.username.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.username.Size = New System.Drawing.Size(150, 23)
        Me.username.TabIndex = 0
        Me.username.Visible = False
        '
        'password
        '
        Me.password.AcceptsReturn = True
        Me.password.BackColor = System.Drawing.SystemColors.Window
        Me.password.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.password.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.password.ForeColor = System.Drawing.SystemColors.WindowText
        Me.password.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.password.Location = New System.Drawing.Point(349, 581)
        Me.password.Margin = New System.Windows.Forms.Padding(4)
        Me.password.MaxLength = 0
        Me.password.Name = "password"
        Me.password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.password.Size = New System.Drawing.Size(150, 23)
        Me.password.TabIndex = 1
        Me.password.Visible = False
        '
        'statusBox
        '
        Me.statusBox.AcceptsReturn = True
        Me.statusBox.BackColor = System.Drawing.SystemColors.Window
        Me.statusBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.statusBox.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.statusBox.Location = New System.Drawing.Point(260, 761)
        Me.statusBox.Margin = New System.Windows.Forms.Padding(4)
        Me.statusBox.MaxLength = 0
        Me.statusBox.Multiline = True
        Me.statusBox.Name = "statusBox"
        Me.statusBox.ReadOnly = True
        Me.statusBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.statusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.statusBox.Size = New System.Drawing.Size(1113, 95)
        Me.statusBox.TabIndex = 4
        '
        'lblClientID
        '
        Me.lblClientID.BackColor = System.Drawing.Color.White
        Me.lblClientID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblClientID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClientID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblClientID.Location = New System.Drawing.Point(262, 556)
        Me.lblClientID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblClientID.Size = New System.Drawing.Size(81, 21)
        Me.lblClientID.TabIndex = 6
        Me.lblClientID.Text = "Client ID"
        Me.lblClientID.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblClientID.Visible = False
        '
        'lblClientPwd
        '
        Me.lblClientPwd.BackColor = System.Drawing.Color.White
        Me.lblClientPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblClientPwd.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClientPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblClientPwd.Location = New System.Drawing.Point(266, 581)
        Me.lblClientPwd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClientPwd.Name = "lblClientPwd"
        Me.lblClientPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblClientPwd.Size = New System.Drawing.Size(81, 25)
        Me.lblClientPwd.TabIndex = 5
        Me.lblClientPwd.Text = "Password"
        Me.lblClientPwd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblClientPwd.Visible = False
        '
        'AxRAClient1
        '
        Me.AxRAClient1.Enabled = True
        Me.AxRAClient1.Location = New System.Drawing.Point(14, 755)
        Me.AxRAClient1.Margin = New System.Windows.Forms.Padding(4)
        Me.AxRAClient1.Name = "AxRAClient1"
        Me.AxRAClient1.OcxState = CType(resources.GetObject("AxRAClient1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxRAClient1.Size = New System.Drawing.Size(240, 240)
        Me.AxRAClient1.TabIndex = 58
        '
        'cboClients
        '
        Me.cboClients.DisplayMember = "ras_name"
        Me.cboClients.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboClients.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.cboClients.ItemHeight = 27
        Me.cboClients.Location = New System.Drawing.Point(232, 100)
        Me.cboClients.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cboClients.MaxDropDownItems = 20
        Me.cboClients.Name = "cboClients"
        Me.cboClients.Size = New System.Drawing.Size(586, 35)
        Me.cboClients.TabIndex = 14
        Me.cboClients.ValueMember = "ras_name"
        '
        'imgGlobalList
        '
        Me.imgGlobalList.ImageStream = CType(resources.GetObject("imgGlobalList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgGlobalList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgGlobalList.Images.SetKeyName(0, "collapsearrow.png")
        Me.imgGlobalList.Images.SetKeyName(1, "expandarrow.png")
        Me.imgGlobalList.Images.SetKeyName(2, "selrono.png")
        Me.imgGlobalList.Images.SetKeyName(3, "netviewer.png")
        Me.imgGlobalList.Images.SetKeyName(4, "briefcase2.png")
        Me.imgGlobalList.Images.SetKeyName(5, "checkbox.png")
        Me.imgGlobalList.Images.SetKeyName(6, "handshake.png")
        Me.imgGlobalList.Images.SetKeyName(7, "calc.png")
        Me.imgGlobalList.Images.SetKeyName(8, "DesktopSharing.png")
        Me.imgGlobalList.Images.SetKeyName(9, "Blue_Right.png")
        Me.imgGlobalList.Images.SetKeyName(10, "Blue_Left.png")
        Me.imgGlobalList.Images.SetKeyName(11, "Blue_Up.png")
        Me.imgGlobalList.Images.SetKeyName(12, "Blue_Down.png")
        Me.imgGlobalList.Images.SetKeyName(13, "Blue_Circle_Refresh.png")
        Me.imgGlobalList.Images.SetKeyName(14, "Blue_Box_Refresh.png")
        Me.imgGlobalList.Images.SetKeyName(15, "DesktopSharingColor.png")
        Me.imgGlobalList.Images.SetKeyName(16, "File_Folder.png")
        Me.imgGlobalList.Images.SetKeyName(17, "Blue_Circle_Up.png")
        Me.imgGlobalList.Images.SetKeyName(18, "Blue_Circle_Left.png")
        Me.imgGlobalList.Images.SetKeyName(19, "Blue_Circle_Down.png")
        Me.imgGlobalList.Images.SetKeyName(20, "Blue_Circle_Right.png")
        Me.imgGlobalList.Images.SetKeyName(21, "call_support.png")
        Me.imgGlobalList.Images.SetKeyName(22, "checkbox2.png")
        Me.imgGlobalList.Images.SetKeyName(23, "magglassgear.png")
        Me.imgGlobalList.Images.SetKeyName(24, "speedtest.png")
        Me.imgGlobalList.Images.SetKeyName(25, "ScreenShare.png")
        Me.imgGlobalList.Images.SetKeyName(26, "login.png")
        Me.imgGlobalList.Images.SetKeyName(27, "FolderShield.png")
        Me.imgGlobalList.Images.SetKeyName(28, "ras_icon.ico")
        '
        'GroupBoxSideTabs
        '
        Me.GroupBoxSideTabs.Controls.Add(Me.tabGlobalRASControl)
        Me.GroupBoxSideTabs.Location = New System.Drawing.Point(6, 34)
        Me.GroupBoxSideTabs.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBoxSideTabs.Name = "GroupBoxSideTabs"
        Me.GroupBoxSideTabs.Size = New System.Drawing.Size(1372, 725)
        Me.GroupBoxSideTabs.TabIndex = 81
        '
        'tabGlobalRASControl
        '
        Me.tabGlobalRASControl.Alignment = System.Windows.Forms.TabAlignment.Left
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalTransfer)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSupport)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalDesktopSharing)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSecureSend)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSSToClient)
        Me.tabGlobalRASControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabGlobalRASControl.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabGlobalRASControl.ImageList = Me.imgGlobalList
        Me.tabGlobalRASControl.ItemSize = New System.Drawing.Size(80, 200)
        Me.tabGlobalRASControl.Location = New System.Drawing.Point(0, 0)
        Me.tabGlobalRASControl.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalRASControl.Multiline = True
        Me.tabGlobalRASControl.Name = "tabGlobalRASControl"
        Me.tabGlobalRASControl.SelectedIndex = 0
        Me.tabGlobalRASControl.Size = New System.Drawing.Size(1372, 725)
        Me.tabGlobalRASControl.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.tabGlobalRASControl.TabIndex = 12
        '
        'tabGlobalTransfer
        '
        Me.tabGlobalTransfer.BackColor = System.Drawing.Color.White
        Me.tabGlobalTransfer.Controls.Add(Me.lblTotalProgress)
        Me.tabGlobalTransfer.Controls.Add(Me.TotalProgressBar)
        Me.tabGlobalTransfer.Controls.Add(Me.lblFileProgress)
        Me.tabGlobalTransfer.Controls.Add(Me.FileProgressBar)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferRetrieve)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferMyData)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferWorking)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferReview)
        Me.tabGlobalTransfer.Controls.Add(Me.username)
        Me.tabGlobalTransfer.Controls.Add(Me.password)
        Me.tabGlobalTransfer.Controls.Add(Me.lblClientID)
        Me.tabGlobalTransfer.Controls.Add(Me.lblClientPwd)
        Me.tabGlobalTransfer.ImageKey = "calc.png"
        Me.tabGlobalTransfer.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalTransfer.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalTransfer.Name = "tabGlobalTransfer"
        Me.tabGlobalTransfer.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalTransfer.Size = New System.Drawing.Size(1164, 717)
        Me.tabGlobalTransfer.TabIndex = 0
        Me.tabGlobalTransfer.Text = "Transfer Accounting Data"
        '
        'lblTotalProgress
        '
        Me.lblTotalProgress.BackColor = System.Drawing.Color.White
        Me.lblTotalProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTotalProgress.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTotalProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTotalProgress.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblTotalProgress.Location = New System.Drawing.Point(216, 625)
        Me.lblTotalProgress.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTotalProgress.Name = "lblTotalProgress"
        Me.lblTotalProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTotalProgress.Size = New System.Drawing.Size(125, 21)
        Me.lblTotalProgress.TabIndex = 30
        Me.lblTotalProgress.Text = "Total Progress"
        Me.lblTotalProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TotalProgressBar
        '
        Me.TotalProgressBar.BackColor = System.Drawing.Color.Silver
        Me.TotalProgressBar.ForeColor = System.Drawing.Color.Green
        Me.TotalProgressBar.Location = New System.Drawing.Point(349, 625)
        Me.TotalProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.TotalProgressBar.Name = "TotalProgressBar"
        Me.TotalProgressBar.Size = New System.Drawing.Size(490, 31)
        Me.TotalProgressBar.TabIndex = 31
        '
        'lblFileProgress
        '
        Me.lblFileProgress.BackColor = System.Drawing.Color.White
        Me.lblFileProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFileProgress.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblFileProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFileProgress.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFileProgress.Location = New System.Drawing.Point(216, 664)
        Me.lblFileProgress.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFileProgress.Name = "lblFileProgress"
        Me.lblFileProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFileProgress.Size = New System.Drawing.Size(125, 21)
        Me.lblFileProgress.TabIndex = 28
        Me.lblFileProgress.Text = "File Progress"
        Me.lblFileProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FileProgressBar
        '
        Me.FileProgressBar.BackColor = System.Drawing.Color.Silver
        Me.FileProgressBar.ForeColor = System.Drawing.Color.Green
        Me.FileProgressBar.Location = New System.Drawing.Point(349, 664)
        Me.FileProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.FileProgressBar.Name = "FileProgressBar"
        Me.FileProgressBar.Size = New System.Drawing.Size(490, 31)
        Me.FileProgressBar.TabIndex = 29
        '
        'gbTransferRetrieve
        '
        Me.gbTransferRetrieve.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferRetrieve.Controls.Add(Me.txtTransferRetrieve)
        Me.gbTransferRetrieve.Controls.Add(Me.btnTransferSendToOffice)
        Me.gbTransferRetrieve.Location = New System.Drawing.Point(62, 419)
        Me.gbTransferRetrieve.Margin = New System.Windows.Forms.Padding(4)
        Me.gbTransferRetrieve.Name = "gbTransferRetrieve"
        Me.gbTransferRetrieve.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferRetrieve.TabIndex = 2
        '
        'txtTransferRetrieve
        '
        Me.txtTransferRetrieve.BackColor = System.Drawing.Color.White
        Me.txtTransferRetrieve.Location = New System.Drawing.Point(282, 41)
        Me.txtTransferRetrieve.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferRetrieve.Name = "txtTransferRetrieve"
        Me.txtTransferRetrieve.Size = New System.Drawing.Size(656, 40)
        Me.txtTransferRetrieve.TabIndex = 1
        Me.txtTransferRetrieve.Text = "Use this button to send working data to another office." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Changes are encrypted and the data is moved to the ToOffice backup flo" & _
    "lder."
        '
        'btnTransferSendToOffice
        '
        Me.btnTransferSendToOffice.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferSendToOffice.ForeColor = System.Drawing.Color.White
        Me.btnTransferSendToOffice.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferSendToOffice.ImageKey = "Blue_Circle_Up.png"
        Me.btnTransferSendToOffice.ImageList = Me.imgGlobalList
        Me.btnTransferSendToOffice.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferSendToOffice.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferSendToOffice.Name = "btnTransferSendToOffice"
        Me.btnTransferSendToOffice.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferSendToOffice.TabIndex = 0
        Me.btnTransferSendToOffice.Text = "Send to Office"
        Me.btnTransferSendToOffice.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferSendToOffice.UseVisualStyleBackColor = False
        '
        'gbTransferMyData
        '
        Me.gbTransferMyData.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferMyData.Controls.Add(Me.cbSends)
        Me.gbTransferMyData.Controls.Add(Me.btnRefreshcbSends)
        Me.gbTransferMyData.Controls.Add(Me.txtTransferWorking)
        Me.gbTransferMyData.Controls.Add(Me.btnTransferSendToClient)
        Me.gbTransferMyData.Location = New System.Drawing.Point(62, 288)
        Me.gbTransferMyData.Margin = New System.Windows.Forms.Padding(4)
        Me.gbTransferMyData.Name = "gbTransferMyData"
        Me.gbTransferMyData.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferMyData.TabIndex = 3
        '
        'cbSends
        '
        Me.cbSends.DisplayMember = "ras_name"
        Me.cbSends.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSends.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.cbSends.ItemHeight = 27
        Me.cbSends.Location = New System.Drawing.Point(282, 12)
        Me.cbSends.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbSends.MaxDropDownItems = 20
        Me.cbSends.Name = "cbSends"
        Me.cbSends.Size = New System.Drawing.Size(586, 35)
        Me.cbSends.TabIndex = 18
        Me.cbSends.ValueMember = "ras_name"
        '
        'btnRefreshcbSends
        '
        Me.btnRefreshcbSends.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnRefreshcbSends.Image = CType(resources.GetObject("btnRefreshcbSends.Image"), System.Drawing.Image)
        Me.btnRefreshcbSends.Location = New System.Drawing.Point(878, 11)
        Me.btnRefreshcbSends.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshcbSends.Name = "btnRefreshcbSends"
        Me.btnRefreshcbSends.Size = New System.Drawing.Size(40, 40)
        Me.btnRefreshcbSends.TabIndex = 19
        Me.btnRefreshcbSends.UseVisualStyleBackColor = False
        '
        'txtTransferWorking
        '
        Me.txtTransferWorking.BackColor = System.Drawing.Color.White
        Me.txtTransferWorking.Location = New System.Drawing.Point(282, 58)
        Me.txtTransferWorking.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferWorking.Name = "txtTransferWorking"
        Me.txtTransferWorking.Size = New System.Drawing.Size(656, 40)
        Me.txtTransferWorking.TabIndex = 1
        Me.txtTransferWorking.Text = "Working Data is encrypted and sent back to the client. They are notified by emai" & _
    "l when the transfer is complete. The data is moved to the ToClient backup folder" & _
    "."
        '
        'btnTransferSendToClient
        '
        Me.btnTransferSendToClient.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferSendToClient.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnTransferSendToClient.FlatAppearance.BorderSize = 0
        Me.btnTransferSendToClient.ForeColor = System.Drawing.Color.White
        Me.btnTransferSendToClient.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferSendToClient.ImageKey = "Blue_Circle_Up.png"
        Me.btnTransferSendToClient.ImageList = Me.imgGlobalList
        Me.btnTransferSendToClient.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferSendToClient.Margin = New System.Windows.Forms.Padding(0)
        Me.btnTransferSendToClient.Name = "btnTransferSendToClient"
        Me.btnTransferSendToClient.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferSendToClient.TabIndex = 0
        Me.btnTransferSendToClient.Text = "Send to Client"
        Me.btnTransferSendToClient.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferSendToClient.UseVisualStyleBackColor = False
        '
        'gbTransferWorking
        '
        Me.gbTransferWorking.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferWorking.Controls.Add(Me.txtExploreFolders)
        Me.gbTransferWorking.Controls.Add(Me.btnTransferExploreFolders)
        Me.gbTransferWorking.Location = New System.Drawing.Point(62, 156)
        Me.gbTransferWorking.Margin = New System.Windows.Forms.Padding(4)
        Me.gbTransferWorking.Name = "gbTransferWorking"
        Me.gbTransferWorking.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferWorking.TabIndex = 2
        '
        'txtExploreFolders
        '
        Me.txtExploreFolders.BackColor = System.Drawing.Color.White
        Me.txtExploreFolders.Location = New System.Drawing.Point(282, 38)
        Me.txtExploreFolders.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtExploreFolders.Name = "txtExploreFolders"
        Me.txtExploreFolders.Size = New System.Drawing.Size(656, 40)
        Me.txtExploreFolders.TabIndex = 1
        Me.txtExploreFolders.Text = "Opens the location where the RAS folders are stored in Windows Explorer. Browse t" & _
    "o the folder which corresponds to the unique RAS ID."
        '
        'btnTransferExploreFolders
        '
        Me.btnTransferExploreFolders.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferExploreFolders.ForeColor = System.Drawing.Color.White
        Me.btnTransferExploreFolders.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferExploreFolders.ImageKey = "File_Folder.png"
        Me.btnTransferExploreFolders.ImageList = Me.imgGlobalList
        Me.btnTransferExploreFolders.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferExploreFolders.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferExploreFolders.Name = "btnTransferExploreFolders"
        Me.btnTransferExploreFolders.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferExploreFolders.TabIndex = 0
        Me.btnTransferExploreFolders.Text = "Explore RAS Folders"
        Me.btnTransferExploreFolders.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferExploreFolders.UseVisualStyleBackColor = False
        '
        'gbTransferReview
        '
        Me.gbTransferReview.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferReview.Controls.Add(Me.cbRetrieves)
        Me.gbTransferReview.Controls.Add(Me.btnRefreshcbRetrieves)
        Me.gbTransferReview.Controls.Add(Me.txtTransferReview)
        Me.gbTransferReview.Controls.Add(Me.btnTransferRetrieveData)
        Me.gbTransferReview.Location = New System.Drawing.Point(62, 25)
        Me.gbTransferReview.Margin = New System.Windows.Forms.Padding(4)
        Me.gbTransferReview.Name = "gbTransferReview"
        Me.gbTransferReview.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferReview.TabIndex = 1
        '
        'cbRetrieves
        '
        Me.cbRetrieves.DisplayMember = "ras_name"
        Me.cbRetrieves.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbRetrieves.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbRetrieves.ItemHeight = 31
        Me.cbRetrieves.Location = New System.Drawing.Point(282, 12)
        Me.cbRetrieves.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbRetrieves.MaxDropDownItems = 20
        Me.cbRetrieves.Name = "cbRetrieves"
        Me.cbRetrieves.Size = New System.Drawing.Size(586, 39)
        Me.cbRetrieves.TabIndex = 16
        Me.cbRetrieves.ValueMember = "ras_name"
        '
        'btnRefreshcbRetrieves
        '
        Me.btnRefreshcbRetrieves.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnRefreshcbRetrieves.Image = CType(resources.GetObject("btnRefreshcbRetrieves.Image"), System.Drawing.Image)
        Me.btnRefreshcbRetrieves.Location = New System.Drawing.Point(878, 12)
        Me.btnRefreshcbRetrieves.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefreshcbRetrieves.Name = "btnRefreshcbRetrieves"
        Me.btnRefreshcbRetrieves.Size = New System.Drawing.Size(42, 42)
        Me.btnRefreshcbRetrieves.TabIndex = 17
        Me.btnRefreshcbRetrieves.UseVisualStyleBackColor = False
        '
        'txtTransferReview
        '
        Me.txtTransferReview.BackColor = System.Drawing.Color.White
        Me.txtTransferReview.Location = New System.Drawing.Point(282, 58)
        Me.txtTransferReview.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferReview.Name = "txtTransferReview"
        Me.txtTransferReview.Size = New System.Drawing.Size(656, 40)
        Me.txtTransferReview.TabIndex = 1
        Me.txtTransferReview.Text = "Select a client above to retrieve encrypted data sent to your firm. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Working Data" & _
    " is backed up to the FromClient backup folder." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnTransferRetrieveData
        '
        Me.btnTransferRetrieveData.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferRetrieveData.ForeColor = System.Drawing.Color.White
        Me.btnTransferRetrieveData.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferRetrieveData.ImageKey = "Blue_Circle_Down.png"
        Me.btnTransferRetrieveData.ImageList = Me.imgGlobalList
        Me.btnTransferRetrieveData.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferRetrieveData.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferRetrieveData.Name = "btnTransferRetrieveData"
        Me.btnTransferRetrieveData.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferRetrieveData.TabIndex = 0
        Me.btnTransferRetrieveData.Text = "Retrieve Data"
        Me.btnTransferRetrieveData.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferRetrieveData.UseVisualStyleBackColor = False
        '
        'tabGlobalSupport
        '
        Me.tabGlobalSupport.BackColor = System.Drawing.Color.White
        Me.tabGlobalSupport.Controls.Add(Me.gbLogin)
        Me.tabGlobalSupport.Controls.Add(Me.gbRASMgmt)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportSecureSendPort)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportHostingPort)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportTransferPort)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportDiagsLogs)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportSpeedTest)
        Me.tabGlobalSupport.Controls.Add(Me.gbSupportTicket)
        Me.tabGlobalSupport.ImageKey = "checkbox.png"
        Me.tabGlobalSupport.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalSupport.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSupport.Name = "tabGlobalSupport"
        Me.tabGlobalSupport.Size = New System.Drawing.Size(1164, 717)
        Me.tabGlobalSupport.TabIndex = 2
        Me.tabGlobalSupport.Text = "Support"
        '
        'gbLogin
        '
        Me.gbLogin.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbLogin.Controls.Add(Me.TextBox1)
        Me.gbLogin.Controls.Add(Me.btnLogin)
        Me.gbLogin.Location = New System.Drawing.Point(556, 11)
        Me.gbLogin.Margin = New System.Windows.Forms.Padding(4)
        Me.gbLogin.Name = "gbLogin"
        Me.gbLogin.Size = New System.Drawing.Size(475, 150)
        Me.gbLogin.TabIndex = 25
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.White
        Me.TextBox1.Location = New System.Drawing.Point(230, 50)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(238, 50)
        Me.TextBox1.TabIndex = 2
        Me.TextBox1.Text = "Your username and password is not stored."
        '
        'btnLogin
        '
        Me.btnLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnLogin.ForeColor = System.Drawing.Color.White
        Me.btnLogin.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnLogin.ImageKey = "ras_icon.ico"
        Me.btnLogin.ImageList = Me.imgGlobalList
        Me.btnLogin.Location = New System.Drawing.Point(22, 25)
        Me.btnLogin.Margin = New System.Windows.Forms.Padding(4)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(200, 100)
        Me.btnLogin.TabIndex = 0
        Me.btnLogin.Text = "Login"
        Me.btnLogin.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnLogin.UseVisualStyleBackColor = False
        '
        'gbRASMgmt
        '
        Me.gbRASMgmt.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbRASMgmt.Controls.Add(Me.txtRASMgmt)
        Me.gbRASMgmt.Controls.Add(Me.btnRASMgmt)
        Me.gbRASMgmt.Location = New System.Drawing.Point(61, 11)
        Me.gbRASMgmt.Margin = New System.Windows.Forms.Padding(4)
        Me.gbRASMgmt.Name = "gbRASMgmt"
        Me.gbRASMgmt.Size = New System.Drawing.Size(475, 150)
        Me.gbRASMgmt.TabIndex = 8
        '
        'txtRASMgmt
        '
        Me.txtRASMgmt.BackColor = System.Drawing.Color.White
        Me.txtRASMgmt.Location = New System.Drawing.Point(230, 62)
        Me.txtRASMgmt.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtRASMgmt.Name = "txtRASMgmt"
        Me.txtRASMgmt.Size = New System.Drawing.Size(238, 25)
        Me.txtRASMgmt.TabIndex = 1
        Me.txtRASMgmt.Text = "Manage your clients."
        '
        'btnRASMgmt
        '
        Me.btnRASMgmt.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnRASMgmt.ForeColor = System.Drawing.Color.White
        Me.btnRASMgmt.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnRASMgmt.ImageKey = "ras_icon.ico"
        Me.btnRASMgmt.ImageList = Me.imgGlobalList
        Me.btnRASMgmt.Location = New System.Drawing.Point(22, 25)
        Me.btnRASMgmt.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRASMgmt.Name = "btnRASMgmt"
        Me.btnRASMgmt.Size = New System.Drawing.Size(200, 100)
        Me.btnRASMgmt.TabIndex = 0
        Me.btnRASMgmt.Text = "RAS Management"
        Me.btnRASMgmt.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnRASMgmt.UseVisualStyleBackColor = False
        '
        'gbSupportSecureSendPort
        '
        Me.gbSupportSecureSendPort.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportSecureSendPort.Controls.Add(Me.txtSupportSecureSendPort)
        Me.gbSupportSecureSendPort.Controls.Add(Me.btnSupportSecureSendPort)
        Me.gbSupportSecureSendPort.Location = New System.Drawing.Point(556, 344)
        Me.gbSupportSecureSendPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportSecureSendPort.Name = "gbSupportSecureSendPort"
        Me.gbSupportSecureSendPort.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportSecureSendPort.TabIndex = 7
        '
        'txtSupportSecureSendPort
        '
        Me.txtSupportSecureSendPort.BackColor = System.Drawing.Color.White
        Me.txtSupportSecureSendPort.Enabled = False
        Me.txtSupportSecureSendPort.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportSecureSendPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportSecureSendPort.Name = "txtSupportSecureSendPort"
        Me.txtSupportSecureSendPort.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportSecureSendPort.TabIndex = 1
        Me.txtSupportSecureSendPort.Text = "Connectivity test for Secure Send service."
        '
        'btnSupportSecureSendPort
        '
        Me.btnSupportSecureSendPort.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportSecureSendPort.ForeColor = System.Drawing.Color.White
        Me.btnSupportSecureSendPort.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportSecureSendPort.ImageKey = "checkbox2.png"
        Me.btnSupportSecureSendPort.ImageList = Me.imgGlobalList
        Me.btnSupportSecureSendPort.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportSecureSendPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportSecureSendPort.Name = "btnSupportSecureSendPort"
        Me.btnSupportSecureSendPort.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportSecureSendPort.TabIndex = 0
        Me.btnSupportSecureSendPort.Text = "Test Secure Send Port"
        Me.btnSupportSecureSendPort.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportSecureSendPort.UseVisualStyleBackColor = False
        '
        'gbSupportHostingPort
        '
        Me.gbSupportHostingPort.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportHostingPort.Controls.Add(Me.txtSupportHostingPort)
        Me.gbSupportHostingPort.Controls.Add(Me.btnSupportHostingPort)
        Me.gbSupportHostingPort.Location = New System.Drawing.Point(556, 519)
        Me.gbSupportHostingPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportHostingPort.Name = "gbSupportHostingPort"
        Me.gbSupportHostingPort.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportHostingPort.TabIndex = 6
        '
        'txtSupportHostingPort
        '
        Me.txtSupportHostingPort.BackColor = System.Drawing.Color.White
        Me.txtSupportHostingPort.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportHostingPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportHostingPort.Name = "txtSupportHostingPort"
        Me.txtSupportHostingPort.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportHostingPort.TabIndex = 1
        Me.txtSupportHostingPort.Text = "Connectivity test for Quickbooks Hosting service."
        '
        'btnSupportHostingPort
        '
        Me.btnSupportHostingPort.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportHostingPort.ForeColor = System.Drawing.Color.White
        Me.btnSupportHostingPort.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportHostingPort.ImageKey = "checkbox2.png"
        Me.btnSupportHostingPort.ImageList = Me.imgGlobalList
        Me.btnSupportHostingPort.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportHostingPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportHostingPort.Name = "btnSupportHostingPort"
        Me.btnSupportHostingPort.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportHostingPort.TabIndex = 0
        Me.btnSupportHostingPort.Text = "Test Hosting Port"
        Me.btnSupportHostingPort.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportHostingPort.UseVisualStyleBackColor = False
        '
        'gbSupportTransferPort
        '
        Me.gbSupportTransferPort.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportTransferPort.Controls.Add(Me.txtSupportTransferPort)
        Me.gbSupportTransferPort.Controls.Add(Me.btnSupportTransferPort)
        Me.gbSupportTransferPort.Location = New System.Drawing.Point(556, 169)
        Me.gbSupportTransferPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportTransferPort.Name = "gbSupportTransferPort"
        Me.gbSupportTransferPort.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportTransferPort.TabIndex = 7
        '
        'txtSupportTransferPort
        '
        Me.txtSupportTransferPort.BackColor = System.Drawing.Color.White
        Me.txtSupportTransferPort.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportTransferPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportTransferPort.Name = "txtSupportTransferPort"
        Me.txtSupportTransferPort.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportTransferPort.TabIndex = 1
        Me.txtSupportTransferPort.Text = "Connectivity test for Transfer service."
        '
        'btnSupportTransferPort
        '
        Me.btnSupportTransferPort.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportTransferPort.ForeColor = System.Drawing.Color.White
        Me.btnSupportTransferPort.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportTransferPort.ImageKey = "checkbox2.png"
        Me.btnSupportTransferPort.ImageList = Me.imgGlobalList
        Me.btnSupportTransferPort.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportTransferPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportTransferPort.Name = "btnSupportTransferPort"
        Me.btnSupportTransferPort.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportTransferPort.TabIndex = 0
        Me.btnSupportTransferPort.Text = "Test Transfer Port"
        Me.btnSupportTransferPort.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportTransferPort.UseVisualStyleBackColor = False
        '
        'gbSupportDiagsLogs
        '
        Me.gbSupportDiagsLogs.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportDiagsLogs.Controls.Add(Me.txtSupportDiagsLogs)
        Me.gbSupportDiagsLogs.Controls.Add(Me.btnSupportDiagsLogs)
        Me.gbSupportDiagsLogs.Location = New System.Drawing.Point(61, 519)
        Me.gbSupportDiagsLogs.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportDiagsLogs.Name = "gbSupportDiagsLogs"
        Me.gbSupportDiagsLogs.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportDiagsLogs.TabIndex = 6
        '
        'txtSupportDiagsLogs
        '
        Me.txtSupportDiagsLogs.BackColor = System.Drawing.Color.White
        Me.txtSupportDiagsLogs.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportDiagsLogs.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportDiagsLogs.Name = "txtSupportDiagsLogs"
        Me.txtSupportDiagsLogs.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportDiagsLogs.TabIndex = 1
        Me.txtSupportDiagsLogs.Text = "This will help us assess your situation."
        '
        'btnSupportDiagsLogs
        '
        Me.btnSupportDiagsLogs.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportDiagsLogs.ForeColor = System.Drawing.Color.White
        Me.btnSupportDiagsLogs.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportDiagsLogs.ImageKey = "magglassgear.png"
        Me.btnSupportDiagsLogs.ImageList = Me.imgGlobalList
        Me.btnSupportDiagsLogs.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportDiagsLogs.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportDiagsLogs.Name = "btnSupportDiagsLogs"
        Me.btnSupportDiagsLogs.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportDiagsLogs.TabIndex = 0
        Me.btnSupportDiagsLogs.Text = "Send Diagnostics"
        Me.btnSupportDiagsLogs.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportDiagsLogs.UseVisualStyleBackColor = False
        '
        'gbSupportSpeedTest
        '
        Me.gbSupportSpeedTest.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportSpeedTest.Controls.Add(Me.txtSupportSpeedTest)
        Me.gbSupportSpeedTest.Controls.Add(Me.btnSupportSpeedTest)
        Me.gbSupportSpeedTest.Location = New System.Drawing.Point(61, 344)
        Me.gbSupportSpeedTest.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportSpeedTest.Name = "gbSupportSpeedTest"
        Me.gbSupportSpeedTest.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportSpeedTest.TabIndex = 5
        '
        'txtSupportSpeedTest
        '
        Me.txtSupportSpeedTest.BackColor = System.Drawing.Color.White
        Me.txtSupportSpeedTest.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportSpeedTest.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportSpeedTest.Name = "txtSupportSpeedTest"
        Me.txtSupportSpeedTest.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportSpeedTest.TabIndex = 1
        Me.txtSupportSpeedTest.Text = "This will test your internet connection." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnSupportSpeedTest
        '
        Me.btnSupportSpeedTest.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportSpeedTest.ForeColor = System.Drawing.Color.White
        Me.btnSupportSpeedTest.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportSpeedTest.ImageKey = "speedtest.png"
        Me.btnSupportSpeedTest.ImageList = Me.imgGlobalList
        Me.btnSupportSpeedTest.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportSpeedTest.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportSpeedTest.Name = "btnSupportSpeedTest"
        Me.btnSupportSpeedTest.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportSpeedTest.TabIndex = 0
        Me.btnSupportSpeedTest.Text = "Speed Test"
        Me.btnSupportSpeedTest.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportSpeedTest.UseVisualStyleBackColor = False
        '
        'gbSupportTicket
        '
        Me.gbSupportTicket.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportTicket.Controls.Add(Me.txtSupportTicket)
        Me.gbSupportTicket.Controls.Add(Me.btnSupportTicket)
        Me.gbSupportTicket.Location = New System.Drawing.Point(61, 169)
        Me.gbSupportTicket.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportTicket.Name = "gbSupportTicket"
        Me.gbSupportTicket.Size = New System.Drawing.Size(475, 150)
        Me.gbSupportTicket.TabIndex = 4
        '
        'txtSupportTicket
        '
        Me.txtSupportTicket.BackColor = System.Drawing.Color.White
        Me.txtSupportTicket.Location = New System.Drawing.Point(230, 50)
        Me.txtSupportTicket.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtSupportTicket.Name = "txtSupportTicket"
        Me.txtSupportTicket.Size = New System.Drawing.Size(238, 50)
        Me.txtSupportTicket.TabIndex = 1
        Me.txtSupportTicket.Text = "When you need help click here. We call in minutes."
        '
        'btnSupportTicket
        '
        Me.btnSupportTicket.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSupportTicket.ForeColor = System.Drawing.Color.White
        Me.btnSupportTicket.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSupportTicket.ImageKey = "call_support.png"
        Me.btnSupportTicket.ImageList = Me.imgGlobalList
        Me.btnSupportTicket.Location = New System.Drawing.Point(22, 25)
        Me.btnSupportTicket.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportTicket.Name = "btnSupportTicket"
        Me.btnSupportTicket.Size = New System.Drawing.Size(200, 100)
        Me.btnSupportTicket.TabIndex = 0
        Me.btnSupportTicket.Text = "Open Support Ticket"
        Me.btnSupportTicket.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSupportTicket.UseVisualStyleBackColor = False
        '
        'tabGlobalDesktopSharing
        '
        Me.tabGlobalDesktopSharing.BackColor = System.Drawing.Color.White
        Me.tabGlobalDesktopSharing.Controls.Add(Me.Panel2)
        Me.tabGlobalDesktopSharing.Controls.Add(Me.Panel1)
        Me.tabGlobalDesktopSharing.Controls.Add(Me.gbDesktopNetviewer)
        Me.tabGlobalDesktopSharing.Controls.Add(Me.gbDesktopSelrono)
        Me.tabGlobalDesktopSharing.ImageKey = "DesktopSharingColor.png"
        Me.tabGlobalDesktopSharing.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalDesktopSharing.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalDesktopSharing.Name = "tabGlobalDesktopSharing"
        Me.tabGlobalDesktopSharing.Size = New System.Drawing.Size(1164, 717)
        Me.tabGlobalDesktopSharing.TabIndex = 3
        Me.tabGlobalDesktopSharing.Text = "Desktop Sharing"
        '
        'Panel2
        '
        Me.Panel2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Panel2.Controls.Add(Me.btnNVClient)
        Me.Panel2.Controls.Add(Me.TextBox5)
        Me.Panel2.Location = New System.Drawing.Point(75, 550)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(970, 150)
        Me.Panel2.TabIndex = 7
        '
        'btnNVClient
        '
        Me.btnNVClient.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnNVClient.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnNVClient.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnNVClient.ForeColor = System.Drawing.Color.White
        Me.btnNVClient.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnNVClient.ImageKey = "ScreenShare.png"
        Me.btnNVClient.ImageList = Me.imgGlobalList
        Me.btnNVClient.Location = New System.Drawing.Point(22, 25)
        Me.btnNVClient.Margin = New System.Windows.Forms.Padding(4)
        Me.btnNVClient.Name = "btnNVClient"
        Me.btnNVClient.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnNVClient.Size = New System.Drawing.Size(200, 100)
        Me.btnNVClient.TabIndex = 34
        Me.btnNVClient.Text = "Launch NV Client Side"
        Me.btnNVClient.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnNVClient.UseVisualStyleBackColor = False
        '
        'TextBox5
        '
        Me.TextBox5.BackColor = System.Drawing.Color.White
        Me.TextBox5.Location = New System.Drawing.Point(262, 65)
        Me.TextBox5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(625, 30)
        Me.TextBox5.TabIndex = 1
        Me.TextBox5.Text = "If you need someone else in your firm to see your screen."
        '
        'Panel1
        '
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Panel1.Controls.Add(Me.TextBox4)
        Me.Panel1.Controls.Add(Me.btnSplashClient)
        Me.Panel1.Location = New System.Drawing.Point(75, 375)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(970, 150)
        Me.Panel1.TabIndex = 6
        '
        'TextBox4
        '
        Me.TextBox4.BackColor = System.Drawing.Color.White
        Me.TextBox4.Location = New System.Drawing.Point(262, 65)
        Me.TextBox4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(625, 30)
        Me.TextBox4.TabIndex = 1
        Me.TextBox4.Text = "If you need someone else in your firm to see your screen."
        '
        'btnSplashClient
        '
        Me.btnSplashClient.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSplashClient.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSplashClient.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSplashClient.ForeColor = System.Drawing.Color.White
        Me.btnSplashClient.Image = CType(resources.GetObject("btnSplashClient.Image"), System.Drawing.Image)
        Me.btnSplashClient.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSplashClient.Location = New System.Drawing.Point(22, 25)
        Me.btnSplashClient.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSplashClient.Name = "btnSplashClient"
        Me.btnSplashClient.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSplashClient.Size = New System.Drawing.Size(200, 100)
        Me.btnSplashClient.TabIndex = 33
        Me.btnSplashClient.Text = "Launch Client Side"
        Me.btnSplashClient.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSplashClient.UseVisualStyleBackColor = False
        '
        'gbDesktopNetviewer
        '
        Me.gbDesktopNetviewer.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbDesktopNetviewer.Controls.Add(Me.txtDesktopNetviewer)
        Me.gbDesktopNetviewer.Controls.Add(Me.btnNV)
        Me.gbDesktopNetviewer.Location = New System.Drawing.Point(75, 200)
        Me.gbDesktopNetviewer.Margin = New System.Windows.Forms.Padding(4)
        Me.gbDesktopNetviewer.Name = "gbDesktopNetviewer"
        Me.gbDesktopNetviewer.Size = New System.Drawing.Size(970, 150)
        Me.gbDesktopNetviewer.TabIndex = 5
        '
        'txtDesktopNetviewer
        '
        Me.txtDesktopNetviewer.BackColor = System.Drawing.Color.White
        Me.txtDesktopNetviewer.Location = New System.Drawing.Point(262, 65)
        Me.txtDesktopNetviewer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDesktopNetviewer.Name = "txtDesktopNetviewer"
        Me.txtDesktopNetviewer.Size = New System.Drawing.Size(625, 30)
        Me.txtDesktopNetviewer.TabIndex = 1
        Me.txtDesktopNetviewer.Text = "RAS Netviewer is our legacy screen share utility. An alternate to Selrono."
        '
        'btnNV
        '
        Me.btnNV.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnNV.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnNV.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnNV.ForeColor = System.Drawing.Color.White
        Me.btnNV.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnNV.ImageKey = "ScreenShare.png"
        Me.btnNV.ImageList = Me.imgGlobalList
        Me.btnNV.Location = New System.Drawing.Point(22, 25)
        Me.btnNV.Margin = New System.Windows.Forms.Padding(4)
        Me.btnNV.Name = "btnNV"
        Me.btnNV.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnNV.Size = New System.Drawing.Size(200, 100)
        Me.btnNV.TabIndex = 26
        Me.btnNV.Text = "Netviewer"
        Me.btnNV.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnNV.UseVisualStyleBackColor = False
        '
        'gbDesktopSelrono
        '
        Me.gbDesktopSelrono.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbDesktopSelrono.Controls.Add(Me.txtDesktopSelrono)
        Me.gbDesktopSelrono.Controls.Add(Me.btnSelrono)
        Me.gbDesktopSelrono.Location = New System.Drawing.Point(75, 25)
        Me.gbDesktopSelrono.Margin = New System.Windows.Forms.Padding(4)
        Me.gbDesktopSelrono.Name = "gbDesktopSelrono"
        Me.gbDesktopSelrono.Size = New System.Drawing.Size(970, 150)
        Me.gbDesktopSelrono.TabIndex = 4
        '
        'txtDesktopSelrono
        '
        Me.txtDesktopSelrono.BackColor = System.Drawing.Color.White
        Me.txtDesktopSelrono.Location = New System.Drawing.Point(262, 44)
        Me.txtDesktopSelrono.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDesktopSelrono.Name = "txtDesktopSelrono"
        Me.txtDesktopSelrono.Size = New System.Drawing.Size(625, 62)
        Me.txtDesktopSelrono.TabIndex = 1
        Me.txtDesktopSelrono.Text = "Selrono allows you to share your client's screen." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Your client will give you a 9 digit number to connect. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Selrono will allow you to do remote " & _
    "printing from your client's applications."
        '
        'btnSelrono
        '
        Me.btnSelrono.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSelrono.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSelrono.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSelrono.ForeColor = System.Drawing.Color.White
        Me.btnSelrono.Image = CType(resources.GetObject("btnSelrono.Image"), System.Drawing.Image)
        Me.btnSelrono.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSelrono.Location = New System.Drawing.Point(22, 25)
        Me.btnSelrono.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSelrono.Name = "btnSelrono"
        Me.btnSelrono.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSelrono.Size = New System.Drawing.Size(200, 100)
        Me.btnSelrono.TabIndex = 8
        Me.btnSelrono.Text = "Connect to Client"
        Me.btnSelrono.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSelrono.UseVisualStyleBackColor = False
        '
        'tabGlobalSecureSend
        '
        Me.tabGlobalSecureSend.BackColor = System.Drawing.Color.White
        Me.tabGlobalSecureSend.Controls.Add(Me.txtExploreFolders2)
        Me.tabGlobalSecureSend.Controls.Add(Me.btnTransferExploreFolders2)
        Me.tabGlobalSecureSend.Controls.Add(Me.TextBox3)
        Me.tabGlobalSecureSend.Controls.Add(Me.TextBox2)
        Me.tabGlobalSecureSend.Controls.Add(Me.cboClients)
        Me.tabGlobalSecureSend.Controls.Add(Me.btnDownload)
        Me.tabGlobalSecureSend.Controls.Add(Me.btnRefresh)
        Me.tabGlobalSecureSend.ImageKey = "briefcase2.png"
        Me.tabGlobalSecureSend.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalSecureSend.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureSend.Name = "tabGlobalSecureSend"
        Me.tabGlobalSecureSend.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureSend.Size = New System.Drawing.Size(1164, 717)
        Me.tabGlobalSecureSend.TabIndex = 1
        Me.tabGlobalSecureSend.Text = "Secure Retrieve Documents"
        '
        'txtExploreFolders2
        '
        Me.txtExploreFolders2.BackColor = System.Drawing.Color.White
        Me.txtExploreFolders2.Location = New System.Drawing.Point(440, 304)
        Me.txtExploreFolders2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtExploreFolders2.Name = "txtExploreFolders2"
        Me.txtExploreFolders2.Size = New System.Drawing.Size(656, 40)
        Me.txtExploreFolders2.TabIndex = 30
        Me.txtExploreFolders2.Text = "Brings up Windows Explorer to the location where the transferred data is stored." & _
    Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Go to the folder indicated by their RAS ID. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnTransferExploreFolders2
        '
        Me.btnTransferExploreFolders2.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferExploreFolders2.ForeColor = System.Drawing.Color.White
        Me.btnTransferExploreFolders2.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferExploreFolders2.ImageKey = "File_Folder.png"
        Me.btnTransferExploreFolders2.ImageList = Me.imgGlobalList
        Me.btnTransferExploreFolders2.Location = New System.Drawing.Point(232, 274)
        Me.btnTransferExploreFolders2.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferExploreFolders2.Name = "btnTransferExploreFolders2"
        Me.btnTransferExploreFolders2.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferExploreFolders2.TabIndex = 29
        Me.btnTransferExploreFolders2.Text = "Explore RAS Folders"
        Me.btnTransferExploreFolders2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferExploreFolders2.UseVisualStyleBackColor = False
        '
        'TextBox3
        '
        Me.TextBox3.BackColor = System.Drawing.Color.White
        Me.TextBox3.Location = New System.Drawing.Point(232, 51)
        Me.TextBox3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(635, 25)
        Me.TextBox3.TabIndex = 28
        Me.TextBox3.Text = "You can choose a client to retrieve secure documents from the drop down."
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.White
        Me.TextBox2.Location = New System.Drawing.Point(441, 180)
        Me.TextBox2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(441, 40)
        Me.TextBox2.TabIndex = 27
        Me.TextBox2.Text = "Securely receive encrypted PDFs, Excel files, Word docs, IIF files, and text file" & _
    "s from your clients."
        '
        'btnDownload
        '
        Me.btnDownload.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnDownload.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnDownload.ForeColor = System.Drawing.Color.White
        Me.btnDownload.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnDownload.ImageKey = "Blue_Circle_Down.png"
        Me.btnDownload.ImageList = Me.imgGlobalList
        Me.btnDownload.Location = New System.Drawing.Point(232, 150)
        Me.btnDownload.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(200, 100)
        Me.btnDownload.TabIndex = 13
        Me.btnDownload.Text = "Download Documents"
        Me.btnDownload.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDownload.UseVisualStyleBackColor = False
        '
        'btnRefresh
        '
        Me.btnRefresh.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnRefresh.Image = CType(resources.GetObject("btnRefresh.Image"), System.Drawing.Image)
        Me.btnRefresh.Location = New System.Drawing.Point(828, 99)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(40, 40)
        Me.btnRefresh.TabIndex = 15
        Me.btnRefresh.UseVisualStyleBackColor = False
        '
        'tabGlobalSSToClient
        '
        Me.tabGlobalSSToClient.BackColor = System.Drawing.Color.White
        Me.tabGlobalSSToClient.Controls.Add(Me.btnSelect)
        Me.tabGlobalSSToClient.Controls.Add(Me.cbSRClientList)
        Me.tabGlobalSSToClient.Controls.Add(Me.groupBoxSS2)
        Me.tabGlobalSSToClient.Controls.Add(Me.groupBoxSS1)
        Me.tabGlobalSSToClient.ImageKey = "briefcase2.png"
        Me.tabGlobalSSToClient.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalSSToClient.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSSToClient.Name = "tabGlobalSSToClient"
        Me.tabGlobalSSToClient.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSSToClient.Size = New System.Drawing.Size(1164, 717)
        Me.tabGlobalSSToClient.TabIndex = 4
        Me.tabGlobalSSToClient.Text = "Secure Send Documents"
        '
        'btnSelect
        '
        Me.btnSelect.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSelect.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelect.ForeColor = System.Drawing.Color.White
        Me.btnSelect.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSelect.ImageKey = "Blue_Circle_Right.png"
        Me.btnSelect.ImageList = Me.imgGlobalList
        Me.btnSelect.Location = New System.Drawing.Point(528, 225)
        Me.btnSelect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(100, 112)
        Me.btnSelect.TabIndex = 90
        Me.btnSelect.Text = "Select"
        Me.btnSelect.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSelect.UseVisualStyleBackColor = False
        '
        'cbSRClientList
        '
        Me.cbSRClientList.DisplayMember = "ras_name"
        Me.cbSRClientList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSRClientList.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSRClientList.ItemHeight = 31
        Me.cbSRClientList.Location = New System.Drawing.Point(246, 9)
        Me.cbSRClientList.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cbSRClientList.MaxDropDownItems = 20
        Me.cbSRClientList.Name = "cbSRClientList"
        Me.cbSRClientList.Size = New System.Drawing.Size(586, 39)
        Me.cbSRClientList.TabIndex = 89
        Me.cbSRClientList.ValueMember = "ras_name"
        '
        'groupBoxSS2
        '
        Me.groupBoxSS2.Controls.Add(Me.lvSecureSend)
        Me.groupBoxSS2.Controls.Add(Me.btnDelete)
        Me.groupBoxSS2.Controls.Add(Me.btnClear)
        Me.groupBoxSS2.Controls.Add(Me.btnSecureSend)
        Me.groupBoxSS2.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.groupBoxSS2.Location = New System.Drawing.Point(631, 62)
        Me.groupBoxSS2.Margin = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS2.Name = "groupBoxSS2"
        Me.groupBoxSS2.Padding = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS2.Size = New System.Drawing.Size(469, 644)
        Me.groupBoxSS2.TabIndex = 84
        Me.groupBoxSS2.Text = "To my Accountant"
        '
        'lvSecureSend
        '
        Me.lvSecureSend.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chName, Me.chSize, Me.chModified, Me.chType, Me.chLocation})
        Me.lvSecureSend.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvSecureSend.FullRowSelect = True
        Me.lvSecureSend.HideSelection = False
        Me.lvSecureSend.Location = New System.Drawing.Point(6, 38)
        Me.lvSecureSend.Margin = New System.Windows.Forms.Padding(4)
        Me.lvSecureSend.Name = "lvSecureSend"
        Me.lvSecureSend.ShowItemToolTips = True
        Me.lvSecureSend.Size = New System.Drawing.Size(456, 504)
        Me.lvSecureSend.TabIndex = 10
        Me.lvSecureSend.UseCompatibleStateImageBehavior = False
        Me.lvSecureSend.View = System.Windows.Forms.View.Details
        '
        'chName
        '
        Me.chName.Text = "File Name"
        '
        'chSize
        '
        Me.chSize.Text = "Size"
        '
        'chModified
        '
        Me.chModified.Text = "Date"
        '
        'chType
        '
        Me.chType.Text = "Type"
        '
        'chLocation
        '
        Me.chLocation.Text = "Location"
        '
        'btnDelete
        '
        Me.btnDelete.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnDelete.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDelete.ForeColor = System.Drawing.Color.White
        Me.btnDelete.Location = New System.Drawing.Point(114, 550)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(100, 88)
        Me.btnDelete.TabIndex = 9
        Me.btnDelete.Text = "Clear File"
        Me.btnDelete.UseVisualStyleBackColor = False
        '
        'btnClear
        '
        Me.btnClear.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnClear.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.ForeColor = System.Drawing.Color.White
        Me.btnClear.Location = New System.Drawing.Point(6, 550)
        Me.btnClear.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(100, 88)
        Me.btnClear.TabIndex = 8
        Me.btnClear.Text = "Clear List"
        Me.btnClear.UseVisualStyleBackColor = False
        '
        'btnSecureSend
        '
        Me.btnSecureSend.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSecureSend.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSecureSend.ForeColor = System.Drawing.Color.White
        Me.btnSecureSend.ImageKey = "Blue_Circle_Up.png"
        Me.btnSecureSend.ImageList = Me.imgGlobalList
        Me.btnSecureSend.Location = New System.Drawing.Point(221, 550)
        Me.btnSecureSend.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSecureSend.Name = "btnSecureSend"
        Me.btnSecureSend.Padding = New System.Windows.Forms.Padding(38, 0, 0, 0)
        Me.btnSecureSend.Size = New System.Drawing.Size(244, 88)
        Me.btnSecureSend.TabIndex = 7
        Me.btnSecureSend.Text = "Send"
        Me.btnSecureSend.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSecureSend.UseVisualStyleBackColor = False
        '
        'groupBoxSS1
        '
        Me.groupBoxSS1.Controls.Add(Me.TableLayoutPanel1)
        Me.groupBoxSS1.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.groupBoxSS1.Location = New System.Drawing.Point(12, 62)
        Me.groupBoxSS1.Margin = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS1.Name = "groupBoxSS1"
        Me.groupBoxSS1.Padding = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS1.Size = New System.Drawing.Size(512, 644)
        Me.groupBoxSS1.TabIndex = 83
        Me.groupBoxSS1.Text = "From my computer"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.panFavorites, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.panAll, 0, 1)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 38)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(500, 600)
        Me.TableLayoutPanel1.TabIndex = 9
        '
        'panFavorites
        '
        Me.panFavorites.Controls.Add(Me.btnFavorites)
        Me.panFavorites.Controls.Add(Me.tvFavorites)
        Me.panFavorites.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panFavorites.Location = New System.Drawing.Point(2, 2)
        Me.panFavorites.Margin = New System.Windows.Forms.Padding(0)
        Me.panFavorites.MinimumSize = New System.Drawing.Size(428, 0)
        Me.panFavorites.Name = "panFavorites"
        Me.panFavorites.Size = New System.Drawing.Size(496, 312)
        Me.panFavorites.TabIndex = 0
        '
        'btnFavorites
        '
        Me.btnFavorites.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFavorites.Location = New System.Drawing.Point(-4, -2)
        Me.btnFavorites.Margin = New System.Windows.Forms.Padding(4)
        Me.btnFavorites.Name = "btnFavorites"
        Me.btnFavorites.Size = New System.Drawing.Size(502, 38)
        Me.btnFavorites.TabIndex = 22
        Me.btnFavorites.Text = "Favorite Folders"
        Me.btnFavorites.UseVisualStyleBackColor = True
        '
        'tvFavorites
        '
        Me.tvFavorites.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvFavorites.Location = New System.Drawing.Point(-2, 34)
        Me.tvFavorites.Margin = New System.Windows.Forms.Padding(4)
        Me.tvFavorites.Name = "tvFavorites"
        Me.tvFavorites.Size = New System.Drawing.Size(499, 528)
        Me.tvFavorites.TabIndex = 1
        '
        'panAll
        '
        Me.panAll.BackColor = System.Drawing.Color.White
        Me.panAll.Controls.Add(Me.btnAll)
        Me.panAll.Controls.Add(Me.tvAll)
        Me.panAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panAll.Location = New System.Drawing.Point(2, 316)
        Me.panAll.Margin = New System.Windows.Forms.Padding(0)
        Me.panAll.MinimumSize = New System.Drawing.Size(188, 0)
        Me.panAll.Name = "panAll"
        Me.panAll.Size = New System.Drawing.Size(496, 312)
        Me.panAll.TabIndex = 1
        '
        'btnAll
        '
        Me.btnAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnAll.Location = New System.Drawing.Point(-4, -2)
        Me.btnAll.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAll.Name = "btnAll"
        Me.btnAll.Size = New System.Drawing.Size(502, 38)
        Me.btnAll.TabIndex = 23
        Me.btnAll.Text = "All Folders"
        Me.btnAll.UseVisualStyleBackColor = True
        '
        'tvAll
        '
        Me.tvAll.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvAll.FullRowSelect = True
        Me.tvAll.Location = New System.Drawing.Point(-2, 34)
        Me.tvAll.Margin = New System.Windows.Forms.Padding(4)
        Me.tvAll.Name = "tvAll"
        Me.tvAll.ShowRootLines = False
        Me.tvAll.Size = New System.Drawing.Size(499, 529)
        Me.tvAll.TabIndex = 2
        '
        'RASLogo
        '
        Me.RASLogo.Image = CType(resources.GetObject("RASLogo.Image"), System.Drawing.Image)
        Me.RASLogo.Location = New System.Drawing.Point(0, 761)
        Me.RASLogo.Margin = New System.Windows.Forms.Padding(4)
        Me.RASLogo.Name = "RASLogo"
        Me.RASLogo.Size = New System.Drawing.Size(258, 88)
        Me.RASLogo.TabIndex = 82
        Me.RASLogo.TabStop = False
        '
        'iconList
        '
        Me.iconList.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.iconList.ImageSize = New System.Drawing.Size(16, 16)
        Me.iconList.TransparentColor = System.Drawing.Color.Transparent
        '
        'mainFormFirm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1386, 864)
        Me.Controls.Add(Me.RASLogo)
        Me.Controls.Add(Me.GroupBoxSideTabs)
        Me.Controls.Add(Me.statusBox)
        Me.Controls.Add(Me.AxRAClient1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(10, 29)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "mainFormFirm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Firm Tool"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSideTabs.ResumeLayout(False)
        Me.tabGlobalRASControl.ResumeLayout(False)
        Me.tabGlobalTransfer.ResumeLayout(False)
        Me.tabGlobalTransfer.PerformLayout()
        Me.gbTransferRetrieve.ResumeLayout(False)
        Me.gbTransferMyData.ResumeLayout(False)
        Me.gbTransferWorking.ResumeLayout(False)
        Me.gbTransferReview.ResumeLayout(False)
        Me.tabGlobalSupport.ResumeLayout(False)
        Me.gbLogin.ResumeLayout(False)
        Me.gbRASMgmt.ResumeLayout(False)
        Me.gbSupportSecureSendPort.ResumeLayout(False)
        Me.gbSupportHostingPort.ResumeLayout(False)
        Me.gbSupportTransferPort.ResumeLayout(False)
        Me.gbSupportDiagsLogs.ResumeLayout(False)
        Me.gbSupportSpeedTest.ResumeLayout(False)
        Me.gbSupportTicket.ResumeLayout(False)
        Me.tabGlobalDesktopSharing.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.gbDesktopNetviewer.ResumeLayout(False)
        Me.gbDesktopSelrono.ResumeLayout(False)
        Me.tabGlobalSecureSend.ResumeLayout(False)
        Me.tabGlobalSSToClient.ResumeLayout(False)
        Me.groupBoxSS2.ResumeLayout(False)
        Me.groupBoxSS1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.panFavorites.ResumeLayout(False)
        Me.panAll.ResumeLayout(False)
        CType(Me.RASLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
