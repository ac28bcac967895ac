<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class moveBackup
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
	Public WithEvents btnArchiveAll As System.Windows.Forms.Button
	Public WithEvents btnAll As System.Windows.Forms.Button
	Public WithEvents btnExit As System.Windows.Forms.Button
	Public WithEvents btnSelected As System.Windows.Forms.Button
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(moveBackup))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.btnArchiveAll = New System.Windows.Forms.Button
		Me.btnAll = New System.Windows.Forms.Button
		Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
		Me.btnExit = New System.Windows.Forms.Button
		Me.btnSelected = New System.Windows.Forms.Button
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.FileList1 = New System.Windows.Forms.ListBox
		Me.FileList2 = New System.Windows.Forms.ListBox
		Me.SuspendLayout()
		Me.btnArchiveAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
		Me.btnArchiveAll.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnArchiveAll.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnArchiveAll.ForeColor = System.Drawing.Color.White
		Me.btnArchiveAll.Location = New System.Drawing.Point(511, 224)
		Me.btnArchiveAll.Name = "btnArchiveAll"
		Me.btnArchiveAll.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnArchiveAll.Size = New System.Drawing.Size(164, 40)
		Me.btnArchiveAll.TabIndex = 7
		Me.btnArchiveAll.Text = "Archive All"
		Me.btnArchiveAll.UseVisualStyleBackColor = False
		Me.btnAll.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
		Me.btnAll.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnAll.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnAll.ForeColor = System.Drawing.Color.White
		Me.btnAll.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btnAll.ImageKey = "Blue_Circle_Left.png"
		Me.btnAll.ImageList = Me.imgGlobalList
		Me.btnAll.Location = New System.Drawing.Point(311, 143)
		Me.btnAll.Name = "btnAll"
		Me.btnAll.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnAll.Size = New System.Drawing.Size(75, 75)
		Me.btnAll.TabIndex = 6
		Me.btnAll.Text = "All"
		Me.btnAll.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.btnAll.UseVisualStyleBackColor = False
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
		Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
		Me.btnExit.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnExit.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnExit.ForeColor = System.Drawing.Color.White
		Me.btnExit.Location = New System.Drawing.Point(262, 224)
		Me.btnExit.Name = "btnExit"
		Me.btnExit.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnExit.Size = New System.Drawing.Size(164, 40)
		Me.btnExit.TabIndex = 1
		Me.btnExit.Text = "Exit"
		Me.btnExit.UseVisualStyleBackColor = False
		Me.btnSelected.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
		Me.btnSelected.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnSelected.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSelected.ForeColor = System.Drawing.Color.White
		Me.btnSelected.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.btnSelected.ImageKey = "Blue_Circle_Left.png"
		Me.btnSelected.ImageList = Me.imgGlobalList
		Me.btnSelected.Location = New System.Drawing.Point(311, 46)
		Me.btnSelected.Name = "btnSelected"
		Me.btnSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnSelected.Size = New System.Drawing.Size(75, 75)
		Me.btnSelected.TabIndex = 0
		Me.btnSelected.Text = "Selected"
		Me.btnSelected.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.btnSelected.UseVisualStyleBackColor = False
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(389, 15)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(113, 24)
		Me.Label2.TabIndex = 3
		Me.Label2.Text = "Backup Folder"
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(9, 15)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(154, 24)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "Transfer Folder"
		Me.FileList1.FormattingEnabled = True
		Me.FileList1.ItemHeight = 14
		Me.FileList1.Location = New System.Drawing.Point(12, 46)
		Me.FileList1.Name = "FileList1"
		Me.FileList1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		Me.FileList1.Size = New System.Drawing.Size(293, 172)
		Me.FileList1.TabIndex = 12
		Me.FileList2.FormattingEnabled = True
		Me.FileList2.ItemHeight = 14
		Me.FileList2.Location = New System.Drawing.Point(392, 46)
		Me.FileList2.Name = "FileList2"
		Me.FileList2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		Me.FileList2.Size = New System.Drawing.Size(293, 172)
		Me.FileList2.TabIndex = 13
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(687, 266)
		Me.Controls.Add(Me.FileList2)
		Me.Controls.Add(Me.FileList1)
		Me.Controls.Add(Me.btnArchiveAll)
		Me.Controls.Add(Me.btnAll)
		Me.Controls.Add(Me.btnExit)
		Me.Controls.Add(Me.btnSelected)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 23)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "moveBackup"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "Restore from Backup Folder"
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents FileList1 As System.Windows.Forms.ListBox
	Friend WithEvents FileList2 As System.Windows.Forms.ListBox
	Private WithEvents imgGlobalList As System.Windows.Forms.ImageList
#End Region 
End Class
