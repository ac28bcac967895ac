<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainFormRemote
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents Working As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Review As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents OpenData As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Reconfigure As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Explore_RAS_Folders As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Explore_Temp_Folder As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents TaskMgr As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Internet_Speed_Test As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Send_Log As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents NV_Client As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Splash_Client As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Update_Renamed As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Tool_Version As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Utilities As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Test_Transfer_Port As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Test_NV_Port As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Test_Hosting_Port As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Port_Tests As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Login As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	Public WithEvents OST_Button As System.Windows.Forms.Button
	Public WithEvents password As System.Windows.Forms.TextBox
	Public WithEvents btnSend As System.Windows.Forms.Button
	Public WithEvents statusBox As System.Windows.Forms.TextBox
	Public WithEvents btnRetrieve As System.Windows.Forms.Button
	Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
	Public WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainFormRemote))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
        Me.OpenData = New System.Windows.Forms.ToolStripMenuItem()
        Me.Working = New System.Windows.Forms.ToolStripMenuItem()
        Me.Review = New System.Windows.Forms.ToolStripMenuItem()
        Me.Utilities = New System.Windows.Forms.ToolStripMenuItem()
        Me.Reconfigure = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_RAS_Folders = New System.Windows.Forms.ToolStripMenuItem()
        Me.Explore_Temp_Folder = New System.Windows.Forms.ToolStripMenuItem()
        Me.TaskMgr = New System.Windows.Forms.ToolStripMenuItem()
        Me.Internet_Speed_Test = New System.Windows.Forms.ToolStripMenuItem()
        Me.Send_Log = New System.Windows.Forms.ToolStripMenuItem()
        Me.NV_Client = New System.Windows.Forms.ToolStripMenuItem()
        Me.Splash_Client = New System.Windows.Forms.ToolStripMenuItem()
        Me.Update_Renamed = New System.Windows.Forms.ToolStripMenuItem()
        Me.Tool_Version = New System.Windows.Forms.ToolStripMenuItem()
        Me.Port_Tests = New System.Windows.Forms.ToolStripMenuItem()
        Me.Test_Transfer_Port = New System.Windows.Forms.ToolStripMenuItem()
        Me.Test_NV_Port = New System.Windows.Forms.ToolStripMenuItem()
        Me.Test_Hosting_Port = New System.Windows.Forms.ToolStripMenuItem()
        Me.Login = New System.Windows.Forms.ToolStripMenuItem()
        Me.OST_Button = New System.Windows.Forms.Button()
        Me.password = New System.Windows.Forms.TextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
        Me.statusBox = New System.Windows.Forms.TextBox()
        Me.btnRetrieve = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AxRAClient1 = New AxSyncClientLib.AxRAClient()
        Me.SkipCompareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainMenu1.SuspendLayout()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenData, Me.Utilities, Me.Port_Tests, Me.Login})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MainMenu1.Size = New System.Drawing.Size(441, 28)
        Me.MainMenu1.TabIndex = 12
        '
        'OpenData
        '
        Me.OpenData.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Working, Me.Review})
        Me.OpenData.Name = "OpenData"
        Me.OpenData.Size = New System.Drawing.Size(93, 24)
        Me.OpenData.Text = "Open Data"
        '
        'Working
        '
        Me.Working.Name = "Working"
        Me.Working.Size = New System.Drawing.Size(140, 26)
        Me.Working.Text = "Working"
        '
        'Review
        '
        Me.Review.Name = "Review"
        Me.Review.Size = New System.Drawing.Size(140, 26)
        Me.Review.Text = "Review"
        '
        'Utilities
        '
        Me.Utilities.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Reconfigure, Me.Explore_RAS_Folders, Me.Explore_Temp_Folder, Me.TaskMgr, Me.Internet_Speed_Test, Me.Send_Log, Me.NV_Client, Me.Splash_Client, Me.Update_Renamed, Me.Tool_Version, Me.SkipCompareToolStripMenuItem})
        Me.Utilities.Name = "Utilities"
        Me.Utilities.Size = New System.Drawing.Size(71, 24)
        Me.Utilities.Text = "Utilities"
        '
        'Reconfigure
        '
        Me.Reconfigure.Name = "Reconfigure"
        Me.Reconfigure.Size = New System.Drawing.Size(274, 26)
        Me.Reconfigure.Text = "Reconfigure"
        '
        'Explore_RAS_Folders
        '
        Me.Explore_RAS_Folders.Name = "Explore_RAS_Folders"
        Me.Explore_RAS_Folders.Size = New System.Drawing.Size(274, 26)
        Me.Explore_RAS_Folders.Text = "Explore RAS Folders"
        '
        'Explore_Temp_Folder
        '
        Me.Explore_Temp_Folder.Name = "Explore_Temp_Folder"
        Me.Explore_Temp_Folder.Size = New System.Drawing.Size(274, 26)
        Me.Explore_Temp_Folder.Text = "Explore Temp Folder"
        '
        'TaskMgr
        '
        Me.TaskMgr.Name = "TaskMgr"
        Me.TaskMgr.Size = New System.Drawing.Size(274, 26)
        Me.TaskMgr.Text = "Task Manager"
        '
        'Internet_Speed_Test
        '
        Me.Internet_Speed_Test.Name = "Internet_Speed_Test"
        Me.Internet_Speed_Test.Size = New System.Drawing.Size(274, 26)
        Me.Internet_Speed_Test.Text = "Internet Speed Test"
        '
        'Send_Log
        '
        Me.Send_Log.Name = "Send_Log"
        Me.Send_Log.Size = New System.Drawing.Size(274, 26)
        Me.Send_Log.Text = "Send Log to Support"
        '
        'NV_Client
        '
        Me.NV_Client.Name = "NV_Client"
        Me.NV_Client.Size = New System.Drawing.Size(274, 26)
        Me.NV_Client.Text = "Launch RAS Netviewer Client"
        '
        'Splash_Client
        '
        Me.Splash_Client.Name = "Splash_Client"
        Me.Splash_Client.Size = New System.Drawing.Size(274, 26)
        Me.Splash_Client.Text = "Launch Selrono Client"
        '
        'Update_Renamed
        '
        Me.Update_Renamed.Name = "Update_Renamed"
        Me.Update_Renamed.Size = New System.Drawing.Size(274, 26)
        Me.Update_Renamed.Text = "Update"
        '
        'Tool_Version
        '
        Me.Tool_Version.Name = "Tool_Version"
        Me.Tool_Version.Size = New System.Drawing.Size(274, 26)
        Me.Tool_Version.Text = "Tool Version"
        '
        'Port_Tests
        '
        Me.Port_Tests.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Test_Transfer_Port, Me.Test_NV_Port, Me.Test_Hosting_Port})
        Me.Port_Tests.Name = "Port_Tests"
        Me.Port_Tests.Size = New System.Drawing.Size(85, 24)
        Me.Port_Tests.Text = "Port Tests"
        '
        'Test_Transfer_Port
        '
        Me.Test_Transfer_Port.Name = "Test_Transfer_Port"
        Me.Test_Transfer_Port.Size = New System.Drawing.Size(213, 26)
        Me.Test_Transfer_Port.Text = "Test Sync Port"
        '
        'Test_NV_Port
        '
        Me.Test_NV_Port.Name = "Test_NV_Port"
        Me.Test_NV_Port.Size = New System.Drawing.Size(213, 26)
        Me.Test_NV_Port.Text = "Test Netviewer Port"
        '
        'Test_Hosting_Port
        '
        Me.Test_Hosting_Port.Name = "Test_Hosting_Port"
        Me.Test_Hosting_Port.Size = New System.Drawing.Size(213, 26)
        Me.Test_Hosting_Port.Text = "Test Hosting Port"
        '
        'Login
        '
        Me.Login.Name = "Login"
        Me.Login.Size = New System.Drawing.Size(58, 24)
        Me.Login.Text = "Login"
        '
        'OST_Button
        '
        Me.OST_Button.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.OST_Button.Cursor = System.Windows.Forms.Cursors.Default
        Me.OST_Button.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OST_Button.ForeColor = System.Drawing.Color.White
        Me.OST_Button.Image = CType(resources.GetObject("OST_Button.Image"), System.Drawing.Image)
        Me.OST_Button.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.OST_Button.Location = New System.Drawing.Point(110, 572)
        Me.OST_Button.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.OST_Button.Name = "OST_Button"
        Me.OST_Button.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OST_Button.Size = New System.Drawing.Size(201, 75)
        Me.OST_Button.TabIndex = 5
        Me.OST_Button.Text = "Open Support Ticket"
        Me.OST_Button.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.OST_Button.UseVisualStyleBackColor = False
        '
        'password
        '
        Me.password.AcceptsReturn = True
        Me.password.BackColor = System.Drawing.SystemColors.Window
        Me.password.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.password.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.password.ForeColor = System.Drawing.SystemColors.WindowText
        Me.password.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.password.Location = New System.Drawing.Point(190, 330)
        Me.password.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.password.MaxLength = 0
        Me.password.Name = "password"
        Me.password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.password.Size = New System.Drawing.Size(120, 23)
        Me.password.TabIndex = 1
        '
        'btnSend
        '
        Me.btnSend.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnSend.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSend.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSend.ForeColor = System.Drawing.Color.White
        Me.btnSend.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSend.ImageKey = "Blue_Circle_Right.png"
        Me.btnSend.ImageList = Me.imgGlobalList
        Me.btnSend.Location = New System.Drawing.Point(110, 471)
        Me.btnSend.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSend.Size = New System.Drawing.Size(201, 94)
        Me.btnSend.TabIndex = 3
        Me.btnSend.Text = "Send Working Data"
        Me.btnSend.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSend.UseVisualStyleBackColor = False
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
        'statusBox
        '
        Me.statusBox.AcceptsReturn = True
        Me.statusBox.BackColor = System.Drawing.SystemColors.Window
        Me.statusBox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.statusBox.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusBox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.statusBox.Location = New System.Drawing.Point(10, 141)
        Me.statusBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.statusBox.MaxLength = 0
        Me.statusBox.Multiline = True
        Me.statusBox.Name = "statusBox"
        Me.statusBox.ReadOnly = True
        Me.statusBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.statusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.statusBox.Size = New System.Drawing.Size(410, 150)
        Me.statusBox.TabIndex = 0
        '
        'btnRetrieve
        '
        Me.btnRetrieve.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnRetrieve.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnRetrieve.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRetrieve.ForeColor = System.Drawing.Color.White
        Me.btnRetrieve.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnRetrieve.ImageKey = "Blue_Circle_Left.png"
        Me.btnRetrieve.ImageList = Me.imgGlobalList
        Me.btnRetrieve.Location = New System.Drawing.Point(110, 370)
        Me.btnRetrieve.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnRetrieve.Name = "btnRetrieve"
        Me.btnRetrieve.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnRetrieve.Size = New System.Drawing.Size(201, 94)
        Me.btnRetrieve.TabIndex = 2
        Me.btnRetrieve.Text = "Retrieve Data"
        Me.btnRetrieve.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnRetrieve.UseVisualStyleBackColor = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(30, 110)
        Me.ProgressBar1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(361, 21)
        Me.ProgressBar1.TabIndex = 6
        '
        'ProgressBar2
        '
        Me.ProgressBar2.Location = New System.Drawing.Point(30, 60)
        Me.ProgressBar2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(361, 21)
        Me.ProgressBar2.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(26, 296)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(380, 21)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "VERIFY THE ACCOUNTING PROGRAM IS CLOSED"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(40, 90)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(108, 21)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Total"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(40, 40)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(141, 21)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Current File"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(90, 330)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(91, 21)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Password"
        '
        'AxRAClient1
        '
        Me.AxRAClient1.Enabled = True
        Me.AxRAClient1.Location = New System.Drawing.Point(272, 248)
        Me.AxRAClient1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.AxRAClient1.Name = "AxRAClient1"
        Me.AxRAClient1.OcxState = CType(resources.GetObject("AxRAClient1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxRAClient1.Size = New System.Drawing.Size(240, 240)
        Me.AxRAClient1.TabIndex = 57
        '
        'SkipCompareToolStripMenuItem
        '
        Me.SkipCompareToolStripMenuItem.Name = "SkipCompareToolStripMenuItem"
        Me.SkipCompareToolStripMenuItem.Size = New System.Drawing.Size(274, 26)
        Me.SkipCompareToolStripMenuItem.Text = "Skip Compare"
        '
        'mainFormRemote
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.ClientSize = New System.Drawing.Size(441, 649)
        Me.Controls.Add(Me.AxRAClient1)
        Me.Controls.Add(Me.OST_Button)
        Me.Controls.Add(Me.password)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.statusBox)
        Me.Controls.Add(Me.btnRetrieve)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ProgressBar2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(10, 29)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.Name = "mainFormRemote"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Secondary Tool"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.AxRAClient1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AxRAClient1 As AxSyncClientLib.AxRAClient
    Private WithEvents imgGlobalList As ImageList
    Friend WithEvents SkipCompareToolStripMenuItem As ToolStripMenuItem
#End Region
End Class
