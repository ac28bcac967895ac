Partial Class mainFormClient
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainFormClient))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.Files = New System.Windows.Forms.ToolStripMenuItem()
        Me.Select_Renamed = New System.Windows.Forms.ToolStripMenuItem()
        Me.Archive = New System.Windows.Forms.ToolStripMenuItem()
        Me.Storage_to_Archive = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreFromBackup = New System.Windows.Forms.ToolStripMenuItem()
        Me.NoComparesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Utilities = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReconfigureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_Transfer_Folder = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_Temp_Folder = New System.Windows.Forms.ToolStripMenuItem()
        Me.TaskMgr = New System.Windows.Forms.ToolStripMenuItem()
        Me.Fix_File_Permissions = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteTLGsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Update = New System.Windows.Forms.ToolStripMenuItem()
        Me.Tool_Version = New System.Windows.Forms.ToolStripMenuItem()
        Me.Login = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnFavFolders = New System.Windows.Forms.Button()
        Me.btnInstallSplashPrinter = New System.Windows.Forms.Button()
        Me.password = New System.Windows.Forms.TextBox()
        Me.statusBox = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblPwd = New System.Windows.Forms.Label()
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
        Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBoxSideTabs = New System.Windows.Forms.Panel()
        Me.tabGlobalRASControl = New LORVIROClientTool.LORVIROTabControl()
        Me.tabGlobalTransfer = New System.Windows.Forms.TabPage()
        Me.lblFileProgress = New System.Windows.Forms.Label()
        Me.FileProgressBar = New System.Windows.Forms.ProgressBar()
        Me.lblTotalProgress = New System.Windows.Forms.Label()
        Me.TotalProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbTransferRetrieve = New System.Windows.Forms.Panel()
        Me.txtTransferRetrieve = New System.Windows.Forms.Label()
        Me.btnTransferRetrieve = New System.Windows.Forms.Button()
        Me.gbTransferMyData = New System.Windows.Forms.Panel()
        Me.txtTransferMyData = New System.Windows.Forms.Label()
        Me.btnTransferMyData = New System.Windows.Forms.Button()
        Me.gbTransferWorking = New System.Windows.Forms.Panel()
        Me.txtTransferWorking = New System.Windows.Forms.Label()
        Me.btnTransferWorking = New System.Windows.Forms.Button()
        Me.gbTransferReview = New System.Windows.Forms.Panel()
        Me.txtTransferReview = New System.Windows.Forms.Label()
        Me.btnTransferReview = New System.Windows.Forms.Button()
        Me.tabGlobalSupport = New System.Windows.Forms.TabPage()
        Me.gbReconfigure = New System.Windows.Forms.Panel()
        Me.txtReconfigure = New System.Windows.Forms.Label()
        Me.btnReconfigure = New System.Windows.Forms.Button()
        Me.imgList32x32 = New System.Windows.Forms.ImageList(Me.components)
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
        Me.gbDesktopNetviewer = New System.Windows.Forms.Panel()
        Me.txtDesktopNetviewer = New System.Windows.Forms.Label()
        Me.btnDesktopNetviewer = New System.Windows.Forms.Button()
        Me.gbDesktopSelrono = New System.Windows.Forms.Panel()
        Me.txtDesktopSelrono = New System.Windows.Forms.Label()
        Me.btnDesktopSelrono = New System.Windows.Forms.Button()
        Me.tabGlobalSecureSend = New System.Windows.Forms.TabPage()
        Me.SSProgressBar = New System.Windows.Forms.PictureBox()
        Me.groupBoxSS1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.panFavorites = New System.Windows.Forms.Panel()
        Me.btnFavorites = New System.Windows.Forms.Button()
        Me.tvFavorites = New System.Windows.Forms.TreeView()
        Me.panAll = New System.Windows.Forms.Panel()
        Me.btnAll = New System.Windows.Forms.Button()
        Me.tvAll = New System.Windows.Forms.TreeView()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.tabGlobalSecureRetrieve = New System.Windows.Forms.TabPage()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnMyDocuments = New System.Windows.Forms.Button()
        Me.tvMyDocuments = New System.Windows.Forms.TreeView()
        Me.btnOpenLeftSide = New System.Windows.Forms.Button()
        Me.btnSecureRetrieve = New System.Windows.Forms.Button()
        Me.RASLogo = New System.Windows.Forms.PictureBox()
        Me.iconList = New System.Windows.Forms.ImageList(Me.components)
        Me.AxRAClient1 = New AxSyncClientLib.AxRAClient()
        Me.MainMenu1.SuspendLayout()
        Me.groupBoxSS2.SuspendLayout()
        Me.GroupBoxSideTabs.SuspendLayout()
        Me.tabGlobalRASControl.SuspendLayout()
        Me.tabGlobalTransfer.SuspendLayout()
        Me.gbTransferRetrieve.SuspendLayout()
        Me.gbTransferMyData.SuspendLayout()
        Me.gbTransferWorking.SuspendLayout()
        Me.gbTransferReview.SuspendLayout()
        Me.tabGlobalSupport.SuspendLayout()
        Me.gbReconfigure.SuspendLayout()
        Me.gbSupportSecureSendPort.SuspendLayout()
        Me.gbSupportHostingPort.SuspendLayout()
        Me.gbSupportTransferPort.SuspendLayout()
        Me.gbSupportDiagsLogs.SuspendLayout()
        Me.gbSupportSpeedTest.SuspendLayout()
        Me.gbSupportTicket.SuspendLayout()
        Me.tabGlobalDesktopSharing.SuspendLayout()
        Me.gbDesktopNetviewer.SuspendLayout()
        Me.gbDesktopSelrono.SuspendLayout()
        Me.tabGlobalSecureSend.SuspendLayout()
        CType(Me.SSProgressBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupBoxSS1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.panFavorites.SuspendLayout()
        Me.panAll.SuspendLayout()
        Me.tabGlobalSecureRetrieve.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.RASLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Files, Me.Utilities, Me.Login})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MainMenu1.Size = New System.Drawing.Size(1511, 28)
        Me.MainMenu1.TabIndex = 29
        '
        'Files
        '
        Me.Files.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Select_Renamed, Me.Archive, Me.Storage_to_Archive, Me.RestoreFromBackup, Me.NoComparesToolStripMenuItem})
        Me.Files.Name = "Files"
        Me.Files.Size = New System.Drawing.Size(50, 24)
        Me.Files.Text = "Files"
        '
        'Select_Renamed
        '
        Me.Select_Renamed.Name = "Select_Renamed"
        Me.Select_Renamed.Size = New System.Drawing.Size(216, 26)
        Me.Select_Renamed.Text = "Select"
        '
        'Archive
        '
        Me.Archive.Name = "Archive"
        Me.Archive.Size = New System.Drawing.Size(216, 26)
        Me.Archive.Text = "Archive"
        '
        'Storage_to_Archive
        '
        Me.Storage_to_Archive.Name = "Storage_to_Archive"
        Me.Storage_to_Archive.Size = New System.Drawing.Size(216, 26)
        Me.Storage_to_Archive.Text = "Storage to Archive"
        '
        'RestoreFromBackup
        '
        Me.RestoreFromBackup.Name = "RestoreFromBackup"
        Me.RestoreFromBackup.Size = New System.Drawing.Size(216, 26)
        Me.RestoreFromBackup.Text = "Backup"
        '
        'NoComparesToolStripMenuItem
        '
        Me.NoComparesToolStripMenuItem.Name = "NoComparesToolStripMenuItem"
        Me.NoComparesToolStripMenuItem.Size = New System.Drawing.Size(216, 26)
        Me.NoComparesToolStripMenuItem.Text = "Skip Compare"
        '
        'Utilities
        '
        Me.Utilities.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReconfigureToolStripMenuItem, Me.Explore_Transfer_Folder, Me.Explore_Temp_Folder, Me.TaskMgr, Me.Fix_File_Permissions, Me.DeleteTLGsToolStripMenuItem, Me.Update, Me.Tool_Version})
        Me.Utilities.Name = "Utilities"
        Me.Utilities.Size = New System.Drawing.Size(71, 24)
        Me.Utilities.Text = "Utilities"
        '
        'ReconfigureToolStripMenuItem
        '
        Me.ReconfigureToolStripMenuItem.Name = "ReconfigureToolStripMenuItem"
        Me.ReconfigureToolStripMenuItem.Size = New System.Drawing.Size(237, 26)
        Me.ReconfigureToolStripMenuItem.Text = "Reconfigure"
        '
        'Explore_Transfer_Folder
        '
        Me.Explore_Transfer_Folder.Name = "Explore_Transfer_Folder"
        Me.Explore_Transfer_Folder.Size = New System.Drawing.Size(237, 26)
        Me.Explore_Transfer_Folder.Text = "Explore Transfer Folder"
        '
        'Explore_Temp_Folder
        '
        Me.Explore_Temp_Folder.Name = "Explore_Temp_Folder"
        Me.Explore_Temp_Folder.Size = New System.Drawing.Size(237, 26)
        Me.Explore_Temp_Folder.Text = "Explore Temp Folder"
        '
        'TaskMgr
        '
        Me.TaskMgr.Name = "TaskMgr"
        Me.TaskMgr.Size = New System.Drawing.Size(237, 26)
        Me.TaskMgr.Text = "Task Manager"
        '
        'Fix_File_Permissions
        '
        Me.Fix_File_Permissions.Name = "Fix_File_Permissions"
        Me.Fix_File_Permissions.Size = New System.Drawing.Size(237, 26)
        Me.Fix_File_Permissions.Text = "Fix File Permissions"
        '
        'DeleteTLGsToolStripMenuItem
        '
        Me.DeleteTLGsToolStripMenuItem.Name = "DeleteTLGsToolStripMenuItem"
        Me.DeleteTLGsToolStripMenuItem.Size = New System.Drawing.Size(237, 26)
        Me.DeleteTLGsToolStripMenuItem.Text = "Delete TLGs"
        '
        'Update
        '
        Me.Update.Name = "Update"
        Me.Update.Size = New System.Drawing.Size(237, 26)
        Me.Update.Text = "Update"
        '
        'Tool_Version
        '
        Me.Tool_Version.Name = "Tool_Version"
        Me.Tool_Version.Size = New System.Drawing.Size(237, 26)
        Me.Tool_Version.Text = "Tool Version"
        '
        'Login
        '
        Me.Login.Name = "Login"
        Me.Login.Size = New System.Drawing.Size(58, 24)
        Me.Login.Text = "Login"
        '
        'btnFavFolders
        '
        Me.btnFavFolders.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnFavFolders.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnFavFolders.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFavFolders.ForeColor = System.Drawing.Color.White
        Me.btnFavFolders.Location = New System.Drawing.Point(532, 102)
        Me.btnFavFolders.Margin = New System.Windows.Forms.Padding(4)
        Me.btnFavFolders.Name = "btnFavFolders"
        Me.btnFavFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnFavFolders.Size = New System.Drawing.Size(148, 88)
        Me.btnFavFolders.TabIndex = 27
        Me.btnFavFolders.Text = "Choose Secure Send Favorite Folders"
        Me.btnFavFolders.UseVisualStyleBackColor = False
        '
        'btnInstallSplashPrinter
        '
        Me.btnInstallSplashPrinter.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnInstallSplashPrinter.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnInstallSplashPrinter.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnInstallSplashPrinter.ForeColor = System.Drawing.Color.White
        Me.btnInstallSplashPrinter.Location = New System.Drawing.Point(739, 26)
        Me.btnInstallSplashPrinter.Margin = New System.Windows.Forms.Padding(4)
        Me.btnInstallSplashPrinter.Name = "btnInstallSplashPrinter"
        Me.btnInstallSplashPrinter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnInstallSplashPrinter.Size = New System.Drawing.Size(200, 100)
        Me.btnInstallSplashPrinter.TabIndex = 24
        Me.btnInstallSplashPrinter.Text = "Install Selrono Printer"
        Me.btnInstallSplashPrinter.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnInstallSplashPrinter.UseVisualStyleBackColor = False
        '
        'password
        '
        Me.password.AcceptsReturn = True
        Me.password.BackColor = System.Drawing.SystemColors.Window
        Me.password.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.password.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.password.ForeColor = System.Drawing.SystemColors.WindowText
        Me.password.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.password.Location = New System.Drawing.Point(700, 34)
        Me.password.Margin = New System.Windows.Forms.Padding(4)
        Me.password.MaxLength = 0
        Me.password.Name = "password"
        Me.password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.password.Size = New System.Drawing.Size(174, 23)
        Me.password.TabIndex = 1
        '
        'statusBox
        '
        Me.statusBox.AcceptsReturn = True
        Me.statusBox.BackColor = System.Drawing.SystemColors.Window
        Me.statusBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.statusBox.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.statusBox.Location = New System.Drawing.Point(261, 782)
        Me.statusBox.Margin = New System.Windows.Forms.Padding(4)
        Me.statusBox.MaxLength = 0
        Me.statusBox.Multiline = True
        Me.statusBox.Name = "statusBox"
        Me.statusBox.ReadOnly = True
        Me.statusBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.statusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.statusBox.Size = New System.Drawing.Size(1242, 95)
        Me.statusBox.TabIndex = 0
        Me.statusBox.TabStop = False
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.White
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(152, 4)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(855, 25)
        Me.Label10.TabIndex = 25
        Me.Label10.Text = "Securely send and encrypt any PDFs, Excel files, Word docs, IIF files, and text fi" &
    "les to your Firm."
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblPwd
        '
        Me.lblPwd.BackColor = System.Drawing.SystemColors.Control
        Me.lblPwd.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPwd.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPwd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPwd.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblPwd.Location = New System.Drawing.Point(614, 34)
        Me.lblPwd.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPwd.Name = "lblPwd"
        Me.lblPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPwd.Size = New System.Drawing.Size(79, 21)
        Me.lblPwd.TabIndex = 4
        Me.lblPwd.Text = "Password"
        '
        'groupBoxSS2
        '
        Me.groupBoxSS2.Controls.Add(Me.lvSecureSend)
        Me.groupBoxSS2.Controls.Add(Me.btnDelete)
        Me.groupBoxSS2.Controls.Add(Me.btnClear)
        Me.groupBoxSS2.Controls.Add(Me.btnSecureSend)
        Me.groupBoxSS2.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.groupBoxSS2.Location = New System.Drawing.Point(688, 62)
        Me.groupBoxSS2.Margin = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS2.Name = "groupBoxSS2"
        Me.groupBoxSS2.Padding = New System.Windows.Forms.Padding(1)
        Me.groupBoxSS2.Size = New System.Drawing.Size(512, 644)
        Me.groupBoxSS2.TabIndex = 80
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
        Me.lvSecureSend.Size = New System.Drawing.Size(499, 504)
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
        Me.btnDelete.Location = New System.Drawing.Point(124, 550)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(112, 88)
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
        Me.btnClear.Size = New System.Drawing.Size(112, 88)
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
        Me.btnSecureSend.Location = New System.Drawing.Point(244, 550)
        Me.btnSecureSend.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSecureSend.Name = "btnSecureSend"
        Me.btnSecureSend.Padding = New System.Windows.Forms.Padding(38, 0, 0, 0)
        Me.btnSecureSend.Size = New System.Drawing.Size(262, 88)
        Me.btnSecureSend.TabIndex = 7
        Me.btnSecureSend.Text = "Send"
        Me.btnSecureSend.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSecureSend.UseVisualStyleBackColor = False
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
        Me.imgGlobalList.Images.SetKeyName(5, "calc.png")
        Me.imgGlobalList.Images.SetKeyName(6, "checkbox.png")
        Me.imgGlobalList.Images.SetKeyName(7, "handshake.png")
        Me.imgGlobalList.Images.SetKeyName(8, "DesktopSharing.png")
        Me.imgGlobalList.Images.SetKeyName(9, "DesktopSharingColor.png")
        Me.imgGlobalList.Images.SetKeyName(10, "Blue_Up.png")
        Me.imgGlobalList.Images.SetKeyName(11, "Blue_Right.png")
        Me.imgGlobalList.Images.SetKeyName(12, "Blue_Left.png")
        Me.imgGlobalList.Images.SetKeyName(13, "Blue_Down.png")
        Me.imgGlobalList.Images.SetKeyName(14, "call_support.png")
        Me.imgGlobalList.Images.SetKeyName(15, "Blue_Circle_Right.png")
        Me.imgGlobalList.Images.SetKeyName(16, "Blue_Circle_Up.png")
        Me.imgGlobalList.Images.SetKeyName(17, "Blue_Circle_Left.png")
        Me.imgGlobalList.Images.SetKeyName(18, "Blue_Circle_Down.png")
        Me.imgGlobalList.Images.SetKeyName(19, "File_Folder.png")
        Me.imgGlobalList.Images.SetKeyName(20, "fix_gear.png")
        Me.imgGlobalList.Images.SetKeyName(21, "ScreenShare.png")
        '
        'GroupBoxSideTabs
        '
        Me.GroupBoxSideTabs.Controls.Add(Me.tabGlobalRASControl)
        Me.GroupBoxSideTabs.Location = New System.Drawing.Point(6, 62)
        Me.GroupBoxSideTabs.Margin = New System.Windows.Forms.Padding(4)
        Me.GroupBoxSideTabs.Name = "GroupBoxSideTabs"
        Me.GroupBoxSideTabs.Size = New System.Drawing.Size(1498, 719)
        Me.GroupBoxSideTabs.TabIndex = 79
        '
        'tabGlobalRASControl
        '
        Me.tabGlobalRASControl.Alignment = System.Windows.Forms.TabAlignment.Left
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalTransfer)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSupport)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalDesktopSharing)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSecureSend)
        Me.tabGlobalRASControl.Controls.Add(Me.tabGlobalSecureRetrieve)
        Me.tabGlobalRASControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabGlobalRASControl.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabGlobalRASControl.ImageList = Me.imgGlobalList
        Me.tabGlobalRASControl.ItemSize = New System.Drawing.Size(80, 200)
        Me.tabGlobalRASControl.Location = New System.Drawing.Point(0, 0)
        Me.tabGlobalRASControl.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalRASControl.Multiline = True
        Me.tabGlobalRASControl.Name = "tabGlobalRASControl"
        Me.tabGlobalRASControl.SelectedIndex = 0
        Me.tabGlobalRASControl.Size = New System.Drawing.Size(1498, 719)
        Me.tabGlobalRASControl.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.tabGlobalRASControl.TabIndex = 12
        '
        'tabGlobalTransfer
        '
        Me.tabGlobalTransfer.BackColor = System.Drawing.Color.White
        Me.tabGlobalTransfer.Controls.Add(Me.lblFileProgress)
        Me.tabGlobalTransfer.Controls.Add(Me.FileProgressBar)
        Me.tabGlobalTransfer.Controls.Add(Me.lblTotalProgress)
        Me.tabGlobalTransfer.Controls.Add(Me.TotalProgressBar)
        Me.tabGlobalTransfer.Controls.Add(Me.Label1)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferRetrieve)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferMyData)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferWorking)
        Me.tabGlobalTransfer.Controls.Add(Me.gbTransferReview)
        Me.tabGlobalTransfer.ImageKey = "calc.png"
        Me.tabGlobalTransfer.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalTransfer.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalTransfer.Name = "tabGlobalTransfer"
        Me.tabGlobalTransfer.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalTransfer.Size = New System.Drawing.Size(1290, 711)
        Me.tabGlobalTransfer.TabIndex = 0
        Me.tabGlobalTransfer.Text = "Transfer Accounting Data"
        '
        'lblFileProgress
        '
        Me.lblFileProgress.BackColor = System.Drawing.Color.White
        Me.lblFileProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFileProgress.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblFileProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFileProgress.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFileProgress.Location = New System.Drawing.Point(280, 650)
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
        Me.FileProgressBar.Location = New System.Drawing.Point(411, 650)
        Me.FileProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.FileProgressBar.Name = "FileProgressBar"
        Me.FileProgressBar.Size = New System.Drawing.Size(490, 31)
        Me.FileProgressBar.TabIndex = 29
        '
        'lblTotalProgress
        '
        Me.lblTotalProgress.BackColor = System.Drawing.Color.White
        Me.lblTotalProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTotalProgress.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTotalProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTotalProgress.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblTotalProgress.Location = New System.Drawing.Point(280, 608)
        Me.lblTotalProgress.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTotalProgress.Name = "lblTotalProgress"
        Me.lblTotalProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTotalProgress.Size = New System.Drawing.Size(125, 21)
        Me.lblTotalProgress.TabIndex = 31
        Me.lblTotalProgress.Text = "Total Progress"
        Me.lblTotalProgress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TotalProgressBar
        '
        Me.TotalProgressBar.BackColor = System.Drawing.Color.Silver
        Me.TotalProgressBar.ForeColor = System.Drawing.Color.Green
        Me.TotalProgressBar.Location = New System.Drawing.Point(411, 608)
        Me.TotalProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.TotalProgressBar.Name = "TotalProgressBar"
        Me.TotalProgressBar.Size = New System.Drawing.Size(490, 31)
        Me.TotalProgressBar.TabIndex = 30
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(144, 12)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(781, 25)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Prior to sending books, make sure all workstations are closed out of the accounti" &
    "ng program."
        '
        'gbTransferRetrieve
        '
        Me.gbTransferRetrieve.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferRetrieve.Controls.Add(Me.txtTransferRetrieve)
        Me.gbTransferRetrieve.Controls.Add(Me.btnTransferRetrieve)
        Me.gbTransferRetrieve.Location = New System.Drawing.Point(125, 456)
        Me.gbTransferRetrieve.Margin = New System.Windows.Forms.Padding(1)
        Me.gbTransferRetrieve.Name = "gbTransferRetrieve"
        Me.gbTransferRetrieve.Padding = New System.Windows.Forms.Padding(1)
        Me.gbTransferRetrieve.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferRetrieve.TabIndex = 2
        '
        'txtTransferRetrieve
        '
        Me.txtTransferRetrieve.BackColor = System.Drawing.Color.White
        Me.txtTransferRetrieve.Location = New System.Drawing.Point(282, 31)
        Me.txtTransferRetrieve.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferRetrieve.Name = "txtTransferRetrieve"
        Me.txtTransferRetrieve.Size = New System.Drawing.Size(656, 62)
        Me.txtTransferRetrieve.TabIndex = 1
        Me.txtTransferRetrieve.Text = "After your firm sends back the working data, use this button to retrieve." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You can" &
    " not open any changed data from the Firm until you click this button."
        '
        'btnTransferRetrieve
        '
        Me.btnTransferRetrieve.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferRetrieve.ForeColor = System.Drawing.Color.White
        Me.btnTransferRetrieve.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferRetrieve.ImageKey = "Blue_Circle_Down.png"
        Me.btnTransferRetrieve.ImageList = Me.imgGlobalList
        Me.btnTransferRetrieve.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferRetrieve.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferRetrieve.Name = "btnTransferRetrieve"
        Me.btnTransferRetrieve.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferRetrieve.TabIndex = 0
        Me.btnTransferRetrieve.Text = "Retrieve Data"
        Me.btnTransferRetrieve.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferRetrieve.UseVisualStyleBackColor = False
        '
        'gbTransferMyData
        '
        Me.gbTransferMyData.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferMyData.Controls.Add(Me.txtTransferMyData)
        Me.gbTransferMyData.Controls.Add(Me.btnTransferMyData)
        Me.gbTransferMyData.Location = New System.Drawing.Point(125, 325)
        Me.gbTransferMyData.Margin = New System.Windows.Forms.Padding(1)
        Me.gbTransferMyData.Name = "gbTransferMyData"
        Me.gbTransferMyData.Padding = New System.Windows.Forms.Padding(1)
        Me.gbTransferMyData.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferMyData.TabIndex = 3
        '
        'txtTransferMyData
        '
        Me.txtTransferMyData.BackColor = System.Drawing.Color.White
        Me.txtTransferMyData.Location = New System.Drawing.Point(282, 31)
        Me.txtTransferMyData.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferMyData.Name = "txtTransferMyData"
        Me.txtTransferMyData.Size = New System.Drawing.Size(656, 62)
        Me.txtTransferMyData.TabIndex = 1
        Me.txtTransferMyData.Text = "This button shows the data that will be sent." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You can also store files tempora" &
    "rily that you do not want to send." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You can use this to open your data."
        '
        'btnTransferMyData
        '
        Me.btnTransferMyData.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferMyData.ForeColor = System.Drawing.Color.White
        Me.btnTransferMyData.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferMyData.ImageKey = "File_Folder.png"
        Me.btnTransferMyData.ImageList = Me.imgGlobalList
        Me.btnTransferMyData.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferMyData.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferMyData.Name = "btnTransferMyData"
        Me.btnTransferMyData.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferMyData.TabIndex = 0
        Me.btnTransferMyData.Text = "My Data"
        Me.btnTransferMyData.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferMyData.UseVisualStyleBackColor = False
        '
        'gbTransferWorking
        '
        Me.gbTransferWorking.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferWorking.Controls.Add(Me.txtTransferWorking)
        Me.gbTransferWorking.Controls.Add(Me.btnTransferWorking)
        Me.gbTransferWorking.Location = New System.Drawing.Point(125, 188)
        Me.gbTransferWorking.Margin = New System.Windows.Forms.Padding(1)
        Me.gbTransferWorking.Name = "gbTransferWorking"
        Me.gbTransferWorking.Padding = New System.Windows.Forms.Padding(1)
        Me.gbTransferWorking.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferWorking.TabIndex = 2
        '
        'txtTransferWorking
        '
        Me.txtTransferWorking.BackColor = System.Drawing.Color.White
        Me.txtTransferWorking.Location = New System.Drawing.Point(282, 31)
        Me.txtTransferWorking.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferWorking.Name = "txtTransferWorking"
        Me.txtTransferWorking.Size = New System.Drawing.Size(656, 62)
        Me.txtTransferWorking.TabIndex = 1
        Me.txtTransferWorking.Text = resources.GetString("txtTransferWorking.Text")
        '
        'btnTransferWorking
        '
        Me.btnTransferWorking.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferWorking.ForeColor = System.Drawing.Color.White
        Me.btnTransferWorking.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferWorking.ImageKey = "Blue_Circle_Up.png"
        Me.btnTransferWorking.ImageList = Me.imgGlobalList
        Me.btnTransferWorking.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferWorking.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferWorking.Name = "btnTransferWorking"
        Me.btnTransferWorking.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferWorking.TabIndex = 0
        Me.btnTransferWorking.Text = "Send Working Data"
        Me.btnTransferWorking.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferWorking.UseVisualStyleBackColor = False
        '
        'gbTransferReview
        '
        Me.gbTransferReview.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbTransferReview.Controls.Add(Me.txtTransferReview)
        Me.gbTransferReview.Controls.Add(Me.btnTransferReview)
        Me.gbTransferReview.Location = New System.Drawing.Point(125, 56)
        Me.gbTransferReview.Margin = New System.Windows.Forms.Padding(1)
        Me.gbTransferReview.Name = "gbTransferReview"
        Me.gbTransferReview.Padding = New System.Windows.Forms.Padding(1)
        Me.gbTransferReview.Size = New System.Drawing.Size(970, 125)
        Me.gbTransferReview.TabIndex = 1
        '
        'txtTransferReview
        '
        Me.txtTransferReview.BackColor = System.Drawing.Color.White
        Me.txtTransferReview.Location = New System.Drawing.Point(282, 31)
        Me.txtTransferReview.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtTransferReview.Name = "txtTransferReview"
        Me.txtTransferReview.Size = New System.Drawing.Size(656, 62)
        Me.txtTransferReview.TabIndex = 1
        Me.txtTransferReview.Text = "Sends a one way copy of your data encrypted to the Firm" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You may open your books" &
    " and resume working after sending." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "An email notification is sent to the " &
    "Firm." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnTransferReview
        '
        Me.btnTransferReview.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnTransferReview.ForeColor = System.Drawing.Color.White
        Me.btnTransferReview.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTransferReview.ImageKey = "Blue_Circle_Up.png"
        Me.btnTransferReview.ImageList = Me.imgGlobalList
        Me.btnTransferReview.Location = New System.Drawing.Point(22, 12)
        Me.btnTransferReview.Margin = New System.Windows.Forms.Padding(4)
        Me.btnTransferReview.Name = "btnTransferReview"
        Me.btnTransferReview.Size = New System.Drawing.Size(200, 100)
        Me.btnTransferReview.TabIndex = 0
        Me.btnTransferReview.Text = "Send Review Data"
        Me.btnTransferReview.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTransferReview.UseVisualStyleBackColor = False
        '
        'tabGlobalSupport
        '
        Me.tabGlobalSupport.BackColor = System.Drawing.Color.White
        Me.tabGlobalSupport.Controls.Add(Me.gbReconfigure)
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
        Me.tabGlobalSupport.Size = New System.Drawing.Size(1290, 711)
        Me.tabGlobalSupport.TabIndex = 2
        Me.tabGlobalSupport.Text = "Support"
        '
        'gbReconfigure
        '
        Me.gbReconfigure.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbReconfigure.Controls.Add(Me.txtReconfigure)
        Me.gbReconfigure.Controls.Add(Me.btnReconfigure)
        Me.gbReconfigure.Location = New System.Drawing.Point(126, 170)
        Me.gbReconfigure.Margin = New System.Windows.Forms.Padding(4)
        Me.gbReconfigure.Name = "gbReconfigure"
        Me.gbReconfigure.Size = New System.Drawing.Size(475, 112)
        Me.gbReconfigure.TabIndex = 8
        '
        'txtReconfigure
        '
        Me.txtReconfigure.BackColor = System.Drawing.Color.White
        Me.txtReconfigure.Location = New System.Drawing.Point(230, 35)
        Me.txtReconfigure.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtReconfigure.Name = "txtReconfigure"
        Me.txtReconfigure.Size = New System.Drawing.Size(238, 50)
        Me.txtReconfigure.TabIndex = 1
        Me.txtReconfigure.Text = "Use this when on the phone with support."
        '
        'btnReconfigure
        '
        Me.btnReconfigure.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnReconfigure.ForeColor = System.Drawing.Color.White
        Me.btnReconfigure.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnReconfigure.ImageKey = "fix_gear.png"
        Me.btnReconfigure.ImageList = Me.imgList32x32
        Me.btnReconfigure.Location = New System.Drawing.Point(22, 22)
        Me.btnReconfigure.Margin = New System.Windows.Forms.Padding(4)
        Me.btnReconfigure.Name = "btnReconfigure"
        Me.btnReconfigure.Size = New System.Drawing.Size(200, 75)
        Me.btnReconfigure.TabIndex = 0
        Me.btnReconfigure.Text = "Reconfigure"
        Me.btnReconfigure.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnReconfigure.UseVisualStyleBackColor = False
        '
        'imgList32x32
        '
        Me.imgList32x32.ImageStream = CType(resources.GetObject("imgList32x32.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgList32x32.TransparentColor = System.Drawing.Color.Transparent
        Me.imgList32x32.Images.SetKeyName(0, "fix_gear.png")
        Me.imgList32x32.Images.SetKeyName(1, "checkbox.png")
        Me.imgList32x32.Images.SetKeyName(2, "magglassgear.png")
        Me.imgList32x32.Images.SetKeyName(3, "speedtest.png")
        '
        'gbSupportSecureSendPort
        '
        Me.gbSupportSecureSendPort.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbSupportSecureSendPort.Controls.Add(Me.txtSupportSecureSendPort)
        Me.gbSupportSecureSendPort.Controls.Add(Me.btnSupportSecureSendPort)
        Me.gbSupportSecureSendPort.Location = New System.Drawing.Point(616, 290)
        Me.gbSupportSecureSendPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportSecureSendPort.Name = "gbSupportSecureSendPort"
        Me.gbSupportSecureSendPort.Size = New System.Drawing.Size(475, 112)
        Me.gbSupportSecureSendPort.TabIndex = 7
        '
        'txtSupportSecureSendPort
        '
        Me.txtSupportSecureSendPort.BackColor = System.Drawing.Color.White
        Me.txtSupportSecureSendPort.Enabled = False
        Me.txtSupportSecureSendPort.Location = New System.Drawing.Point(230, 35)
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
        Me.btnSupportSecureSendPort.ImageKey = "checkbox.png"
        Me.btnSupportSecureSendPort.ImageList = Me.imgList32x32
        Me.btnSupportSecureSendPort.Location = New System.Drawing.Point(22, 22)
        Me.btnSupportSecureSendPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportSecureSendPort.Name = "btnSupportSecureSendPort"
        Me.btnSupportSecureSendPort.Size = New System.Drawing.Size(200, 75)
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
        Me.gbSupportHostingPort.Location = New System.Drawing.Point(616, 410)
        Me.gbSupportHostingPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportHostingPort.Name = "gbSupportHostingPort"
        Me.gbSupportHostingPort.Size = New System.Drawing.Size(475, 112)
        Me.gbSupportHostingPort.TabIndex = 6
        '
        'txtSupportHostingPort
        '
        Me.txtSupportHostingPort.BackColor = System.Drawing.Color.White
        Me.txtSupportHostingPort.Location = New System.Drawing.Point(230, 35)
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
        Me.btnSupportHostingPort.ImageKey = "checkbox.png"
        Me.btnSupportHostingPort.ImageList = Me.imgList32x32
        Me.btnSupportHostingPort.Location = New System.Drawing.Point(22, 22)
        Me.btnSupportHostingPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportHostingPort.Name = "btnSupportHostingPort"
        Me.btnSupportHostingPort.Size = New System.Drawing.Size(200, 75)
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
        Me.gbSupportTransferPort.Location = New System.Drawing.Point(616, 170)
        Me.gbSupportTransferPort.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportTransferPort.Name = "gbSupportTransferPort"
        Me.gbSupportTransferPort.Size = New System.Drawing.Size(475, 112)
        Me.gbSupportTransferPort.TabIndex = 7
        '
        'txtSupportTransferPort
        '
        Me.txtSupportTransferPort.BackColor = System.Drawing.Color.White
        Me.txtSupportTransferPort.Location = New System.Drawing.Point(230, 35)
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
        Me.btnSupportTransferPort.ImageKey = "checkbox.png"
        Me.btnSupportTransferPort.ImageList = Me.imgList32x32
        Me.btnSupportTransferPort.Location = New System.Drawing.Point(22, 22)
        Me.btnSupportTransferPort.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportTransferPort.Name = "btnSupportTransferPort"
        Me.btnSupportTransferPort.Size = New System.Drawing.Size(200, 75)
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
        Me.gbSupportDiagsLogs.Location = New System.Drawing.Point(126, 410)
        Me.gbSupportDiagsLogs.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportDiagsLogs.Name = "gbSupportDiagsLogs"
        Me.gbSupportDiagsLogs.Size = New System.Drawing.Size(475, 112)
        Me.gbSupportDiagsLogs.TabIndex = 6
        '
        'txtSupportDiagsLogs
        '
        Me.txtSupportDiagsLogs.BackColor = System.Drawing.Color.White
        Me.txtSupportDiagsLogs.Location = New System.Drawing.Point(230, 35)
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
        Me.btnSupportDiagsLogs.ImageList = Me.imgList32x32
        Me.btnSupportDiagsLogs.Location = New System.Drawing.Point(22, 22)
        Me.btnSupportDiagsLogs.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportDiagsLogs.Name = "btnSupportDiagsLogs"
        Me.btnSupportDiagsLogs.Size = New System.Drawing.Size(200, 75)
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
        Me.gbSupportSpeedTest.Location = New System.Drawing.Point(126, 290)
        Me.gbSupportSpeedTest.Margin = New System.Windows.Forms.Padding(4)
        Me.gbSupportSpeedTest.Name = "gbSupportSpeedTest"
        Me.gbSupportSpeedTest.Size = New System.Drawing.Size(475, 112)
        Me.gbSupportSpeedTest.TabIndex = 5
        '
        'txtSupportSpeedTest
        '
        Me.txtSupportSpeedTest.BackColor = System.Drawing.Color.White
        Me.txtSupportSpeedTest.Location = New System.Drawing.Point(230, 35)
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
        Me.btnSupportSpeedTest.ImageList = Me.imgList32x32
        Me.btnSupportSpeedTest.Location = New System.Drawing.Point(22, 22)
        Me.btnSupportSpeedTest.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSupportSpeedTest.Name = "btnSupportSpeedTest"
        Me.btnSupportSpeedTest.Size = New System.Drawing.Size(200, 75)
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
        Me.gbSupportTicket.Location = New System.Drawing.Point(351, 12)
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
        Me.tabGlobalDesktopSharing.Controls.Add(Me.gbDesktopNetviewer)
        Me.tabGlobalDesktopSharing.Controls.Add(Me.gbDesktopSelrono)
        Me.tabGlobalDesktopSharing.ImageKey = "DesktopSharingColor.png"
        Me.tabGlobalDesktopSharing.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalDesktopSharing.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalDesktopSharing.Name = "tabGlobalDesktopSharing"
        Me.tabGlobalDesktopSharing.Size = New System.Drawing.Size(1290, 711)
        Me.tabGlobalDesktopSharing.TabIndex = 3
        Me.tabGlobalDesktopSharing.Text = "Desktop Sharing"
        '
        'gbDesktopNetviewer
        '
        Me.gbDesktopNetviewer.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbDesktopNetviewer.Controls.Add(Me.txtDesktopNetviewer)
        Me.gbDesktopNetviewer.Controls.Add(Me.btnDesktopNetviewer)
        Me.gbDesktopNetviewer.Location = New System.Drawing.Point(129, 238)
        Me.gbDesktopNetviewer.Margin = New System.Windows.Forms.Padding(4)
        Me.gbDesktopNetviewer.Name = "gbDesktopNetviewer"
        Me.gbDesktopNetviewer.Size = New System.Drawing.Size(970, 150)
        Me.gbDesktopNetviewer.TabIndex = 5
        '
        'txtDesktopNetviewer
        '
        Me.txtDesktopNetviewer.BackColor = System.Drawing.Color.White
        Me.txtDesktopNetviewer.Location = New System.Drawing.Point(282, 65)
        Me.txtDesktopNetviewer.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDesktopNetviewer.Name = "txtDesktopNetviewer"
        Me.txtDesktopNetviewer.Size = New System.Drawing.Size(656, 30)
        Me.txtDesktopNetviewer.TabIndex = 1
        Me.txtDesktopNetviewer.Text = "RAS Netviewer is our legacy screen share utility. An alternate to Selrono."
        '
        'btnDesktopNetviewer
        '
        Me.btnDesktopNetviewer.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnDesktopNetviewer.ForeColor = System.Drawing.Color.White
        Me.btnDesktopNetviewer.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnDesktopNetviewer.ImageKey = "ScreenShare.png"
        Me.btnDesktopNetviewer.ImageList = Me.imgGlobalList
        Me.btnDesktopNetviewer.Location = New System.Drawing.Point(22, 26)
        Me.btnDesktopNetviewer.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDesktopNetviewer.Name = "btnDesktopNetviewer"
        Me.btnDesktopNetviewer.Size = New System.Drawing.Size(200, 100)
        Me.btnDesktopNetviewer.TabIndex = 0
        Me.btnDesktopNetviewer.Text = "RAS Netviewer"
        Me.btnDesktopNetviewer.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDesktopNetviewer.UseVisualStyleBackColor = False
        '
        'gbDesktopSelrono
        '
        Me.gbDesktopSelrono.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.gbDesktopSelrono.Controls.Add(Me.btnInstallSplashPrinter)
        Me.gbDesktopSelrono.Controls.Add(Me.txtDesktopSelrono)
        Me.gbDesktopSelrono.Controls.Add(Me.btnDesktopSelrono)
        Me.gbDesktopSelrono.Location = New System.Drawing.Point(129, 62)
        Me.gbDesktopSelrono.Margin = New System.Windows.Forms.Padding(4)
        Me.gbDesktopSelrono.Name = "gbDesktopSelrono"
        Me.gbDesktopSelrono.Size = New System.Drawing.Size(970, 150)
        Me.gbDesktopSelrono.TabIndex = 4
        '
        'txtDesktopSelrono
        '
        Me.txtDesktopSelrono.BackColor = System.Drawing.Color.White
        Me.txtDesktopSelrono.Location = New System.Drawing.Point(282, 44)
        Me.txtDesktopSelrono.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.txtDesktopSelrono.Name = "txtDesktopSelrono"
        Me.txtDesktopSelrono.Size = New System.Drawing.Size(449, 62)
        Me.txtDesktopSelrono.TabIndex = 1
        Me.txtDesktopSelrono.Text = "Selrono allows you to share your screen." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "It will give you a 9 digit numb" &
    "er to connect. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Selrono can remotely print at the Firm."
        '
        'btnDesktopSelrono
        '
        Me.btnDesktopSelrono.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnDesktopSelrono.Image = CType(resources.GetObject("btnDesktopSelrono.Image"), System.Drawing.Image)
        Me.btnDesktopSelrono.Location = New System.Drawing.Point(22, 25)
        Me.btnDesktopSelrono.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDesktopSelrono.Name = "btnDesktopSelrono"
        Me.btnDesktopSelrono.Size = New System.Drawing.Size(200, 100)
        Me.btnDesktopSelrono.TabIndex = 0
        Me.btnDesktopSelrono.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDesktopSelrono.UseVisualStyleBackColor = False
        '
        'tabGlobalSecureSend
        '
        Me.tabGlobalSecureSend.BackColor = System.Drawing.Color.White
        Me.tabGlobalSecureSend.Controls.Add(Me.SSProgressBar)
        Me.tabGlobalSecureSend.Controls.Add(Me.groupBoxSS1)
        Me.tabGlobalSecureSend.Controls.Add(Me.btnFavFolders)
        Me.tabGlobalSecureSend.Controls.Add(Me.groupBoxSS2)
        Me.tabGlobalSecureSend.Controls.Add(Me.Label10)
        Me.tabGlobalSecureSend.Controls.Add(Me.btnSelect)
        Me.tabGlobalSecureSend.ImageKey = "briefcase2.png"
        Me.tabGlobalSecureSend.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalSecureSend.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureSend.Name = "tabGlobalSecureSend"
        Me.tabGlobalSecureSend.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureSend.Size = New System.Drawing.Size(1290, 711)
        Me.tabGlobalSecureSend.TabIndex = 1
        Me.tabGlobalSecureSend.Text = "Secure Send Documents"
        '
        'SSProgressBar
        '
        Me.SSProgressBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.SSProgressBar.Image = CType(resources.GetObject("SSProgressBar.Image"), System.Drawing.Image)
        Me.SSProgressBar.Location = New System.Drawing.Point(328, 32)
        Me.SSProgressBar.Margin = New System.Windows.Forms.Padding(4)
        Me.SSProgressBar.Name = "SSProgressBar"
        Me.SSProgressBar.Size = New System.Drawing.Size(452, 12)
        Me.SSProgressBar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.SSProgressBar.TabIndex = 83
        Me.SSProgressBar.TabStop = False
        Me.SSProgressBar.Visible = False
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
        Me.groupBoxSS1.TabIndex = 82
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
        'btnSelect
        '
        Me.btnSelect.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSelect.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelect.ForeColor = System.Drawing.Color.White
        Me.btnSelect.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSelect.ImageKey = "Blue_Circle_Right.png"
        Me.btnSelect.ImageList = Me.imgGlobalList
        Me.btnSelect.Location = New System.Drawing.Point(559, 250)
        Me.btnSelect.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(100, 112)
        Me.btnSelect.TabIndex = 81
        Me.btnSelect.Text = "Select"
        Me.btnSelect.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSelect.UseVisualStyleBackColor = False
        '
        'tabGlobalSecureRetrieve
        '
        Me.tabGlobalSecureRetrieve.BackColor = System.Drawing.Color.White
        Me.tabGlobalSecureRetrieve.Controls.Add(Me.Panel1)
        Me.tabGlobalSecureRetrieve.Controls.Add(Me.btnOpenLeftSide)
        Me.tabGlobalSecureRetrieve.Controls.Add(Me.btnSecureRetrieve)
        Me.tabGlobalSecureRetrieve.ImageKey = "briefcase2.png"
        Me.tabGlobalSecureRetrieve.Location = New System.Drawing.Point(204, 4)
        Me.tabGlobalSecureRetrieve.Margin = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureRetrieve.Name = "tabGlobalSecureRetrieve"
        Me.tabGlobalSecureRetrieve.Padding = New System.Windows.Forms.Padding(4)
        Me.tabGlobalSecureRetrieve.Size = New System.Drawing.Size(1290, 711)
        Me.tabGlobalSecureRetrieve.TabIndex = 4
        Me.tabGlobalSecureRetrieve.Text = "Secure Retrieve Documents"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.btnMyDocuments)
        Me.Panel1.Controls.Add(Me.tvMyDocuments)
        Me.Panel1.Location = New System.Drawing.Point(59, 22)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(518, 562)
        Me.Panel1.TabIndex = 88
        '
        'btnMyDocuments
        '
        Me.btnMyDocuments.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.btnMyDocuments.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMyDocuments.Location = New System.Drawing.Point(4, 4)
        Me.btnMyDocuments.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMyDocuments.Name = "btnMyDocuments"
        Me.btnMyDocuments.Size = New System.Drawing.Size(502, 38)
        Me.btnMyDocuments.TabIndex = 87
        Me.btnMyDocuments.Text = "RAS Secure Documents"
        Me.btnMyDocuments.UseVisualStyleBackColor = True
        '
        'tvMyDocuments
        '
        Me.tvMyDocuments.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvMyDocuments.Location = New System.Drawing.Point(4, 49)
        Me.tvMyDocuments.Margin = New System.Windows.Forms.Padding(4)
        Me.tvMyDocuments.Name = "tvMyDocuments"
        Me.tvMyDocuments.Size = New System.Drawing.Size(499, 528)
        Me.tvMyDocuments.TabIndex = 86
        '
        'btnOpenLeftSide
        '
        Me.btnOpenLeftSide.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnOpenLeftSide.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOpenLeftSide.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenLeftSide.ForeColor = System.Drawing.Color.White
        Me.btnOpenLeftSide.Location = New System.Drawing.Point(619, 129)
        Me.btnOpenLeftSide.Margin = New System.Windows.Forms.Padding(4)
        Me.btnOpenLeftSide.Name = "btnOpenLeftSide"
        Me.btnOpenLeftSide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOpenLeftSide.Size = New System.Drawing.Size(175, 50)
        Me.btnOpenLeftSide.TabIndex = 85
        Me.btnOpenLeftSide.Text = "Open Selected File"
        Me.btnOpenLeftSide.UseVisualStyleBackColor = False
        '
        'btnSecureRetrieve
        '
        Me.btnSecureRetrieve.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSecureRetrieve.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSecureRetrieve.ForeColor = System.Drawing.Color.White
        Me.btnSecureRetrieve.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSecureRetrieve.ImageKey = "Blue_Circle_Down.png"
        Me.btnSecureRetrieve.ImageList = Me.imgGlobalList
        Me.btnSecureRetrieve.Location = New System.Drawing.Point(619, 22)
        Me.btnSecureRetrieve.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSecureRetrieve.Name = "btnSecureRetrieve"
        Me.btnSecureRetrieve.Padding = New System.Windows.Forms.Padding(38, 0, 0, 0)
        Me.btnSecureRetrieve.Size = New System.Drawing.Size(269, 88)
        Me.btnSecureRetrieve.TabIndex = 84
        Me.btnSecureRetrieve.Text = "Retrieve"
        Me.btnSecureRetrieve.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSecureRetrieve.UseVisualStyleBackColor = False
        '
        'RASLogo
        '
        Me.RASLogo.BackColor = System.Drawing.SystemColors.Control
        Me.RASLogo.Image = CType(resources.GetObject("RASLogo.Image"), System.Drawing.Image)
        Me.RASLogo.Location = New System.Drawing.Point(4, 782)
        Me.RASLogo.Margin = New System.Windows.Forms.Padding(4)
        Me.RASLogo.Name = "RASLogo"
        Me.RASLogo.Size = New System.Drawing.Size(258, 88)
        Me.RASLogo.TabIndex = 78
        Me.RASLogo.TabStop = False
        '
        'iconList
        '
        Me.iconList.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.iconList.ImageSize = New System.Drawing.Size(16, 16)
        Me.iconList.TransparentColor = System.Drawing.Color.Transparent
        '
        'AxRAClient1
        '
        Me.AxRAClient1.Enabled = True
        Me.AxRAClient1.Location = New System.Drawing.Point(5, 697)
        Me.AxRAClient1.Margin = New System.Windows.Forms.Padding(4)
        Me.AxRAClient1.Name = "AxRAClient1"
        Me.AxRAClient1.OcxState = CType(resources.GetObject("AxRAClient1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxRAClient1.Size = New System.Drawing.Size(240, 240)
        Me.AxRAClient1.TabIndex = 57
        '
        'mainFormClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1511, 889)
        Me.Controls.Add(Me.GroupBoxSideTabs)
        Me.Controls.Add(Me.RASLogo)
        Me.Controls.Add(Me.statusBox)
        Me.Controls.Add(Me.AxRAClient1)
        Me.Controls.Add(Me.password)
        Me.Controls.Add(Me.lblPwd)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(10, 29)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "mainFormClient"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Client Tool"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.groupBoxSS2.ResumeLayout(False)
        Me.GroupBoxSideTabs.ResumeLayout(False)
        Me.tabGlobalRASControl.ResumeLayout(False)
        Me.tabGlobalTransfer.ResumeLayout(False)
        Me.gbTransferRetrieve.ResumeLayout(False)
        Me.gbTransferMyData.ResumeLayout(False)
        Me.gbTransferWorking.ResumeLayout(False)
        Me.gbTransferReview.ResumeLayout(False)
        Me.tabGlobalSupport.ResumeLayout(False)
        Me.gbReconfigure.ResumeLayout(False)
        Me.gbSupportSecureSendPort.ResumeLayout(False)
        Me.gbSupportHostingPort.ResumeLayout(False)
        Me.gbSupportTransferPort.ResumeLayout(False)
        Me.gbSupportDiagsLogs.ResumeLayout(False)
        Me.gbSupportSpeedTest.ResumeLayout(False)
        Me.gbSupportTicket.ResumeLayout(False)
        Me.tabGlobalDesktopSharing.ResumeLayout(False)
        Me.gbDesktopNetviewer.ResumeLayout(False)
        Me.gbDesktopSelrono.ResumeLayout(False)
        Me.tabGlobalSecureSend.ResumeLayout(False)
        Me.tabGlobalSecureSend.PerformLayout()
        CType(Me.SSProgressBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupBoxSS1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.panFavorites.ResumeLayout(False)
        Me.panAll.ResumeLayout(False)
        Me.tabGlobalSecureRetrieve.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        CType(Me.RASLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
