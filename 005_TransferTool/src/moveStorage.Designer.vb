<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class moveStorage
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
	Public WithEvents btnOpenLeftSide As System.Windows.Forms.Button
	Public WithEvents btnExit As System.Windows.Forms.Button
	Public WithEvents btnMoveToTransferFolder As System.Windows.Forms.Button
	Public WithEvents btnMoveToStorage As System.Windows.Forms.Button
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(moveStorage))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnOpenLeftSide = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnMoveToTransferFolder = New System.Windows.Forms.Button()
        Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnMoveToStorage = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FileList1 = New System.Windows.Forms.ListBox()
        Me.FileList2 = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'btnOpenLeftSide
        '
        Me.btnOpenLeftSide.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnOpenLeftSide.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOpenLeftSide.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenLeftSide.ForeColor = System.Drawing.Color.White
        Me.btnOpenLeftSide.Location = New System.Drawing.Point(82, 181)
        Me.btnOpenLeftSide.Name = "btnOpenLeftSide"
        Me.btnOpenLeftSide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOpenLeftSide.Size = New System.Drawing.Size(140, 40)
        Me.btnOpenLeftSide.TabIndex = 7
        Me.btnOpenLeftSide.Text = "Open Selected File"
        Me.btnOpenLeftSide.UseVisualStyleBackColor = False
        '
        'btnExit
        '
        Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnExit.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.ForeColor = System.Drawing.Color.White
        Me.btnExit.Location = New System.Drawing.Point(87, 418)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnExit.Size = New System.Drawing.Size(132, 40)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = False
        '
        'btnMoveToTransferFolder
        '
        Me.btnMoveToTransferFolder.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnMoveToTransferFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMoveToTransferFolder.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMoveToTransferFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnMoveToTransferFolder.ImageKey = "Blue_Circle_Up.png"
        Me.btnMoveToTransferFolder.ImageList = Me.imgGlobalList
        Me.btnMoveToTransferFolder.Location = New System.Drawing.Point(245, 181)
        Me.btnMoveToTransferFolder.Name = "btnMoveToTransferFolder"
        Me.btnMoveToTransferFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMoveToTransferFolder.Size = New System.Drawing.Size(60, 60)
        Me.btnMoveToTransferFolder.TabIndex = 1
        Me.btnMoveToTransferFolder.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnMoveToTransferFolder.UseVisualStyleBackColor = False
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
        'btnMoveToStorage
        '
        Me.btnMoveToStorage.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnMoveToStorage.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMoveToStorage.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMoveToStorage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnMoveToStorage.ImageKey = "Blue_Circle_Down.png"
        Me.btnMoveToStorage.ImageList = Me.imgGlobalList
        Me.btnMoveToStorage.Location = New System.Drawing.Point(12, 181)
        Me.btnMoveToStorage.Name = "btnMoveToStorage"
        Me.btnMoveToStorage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMoveToStorage.Size = New System.Drawing.Size(60, 60)
        Me.btnMoveToStorage.TabIndex = 0
        Me.btnMoveToStorage.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnMoveToStorage.UseVisualStyleBackColor = False
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(31, 385)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(247, 30)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "These files will not be sent" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Remember to move data back after tr" &
    "ansfer"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(110, 162)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(85, 16)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Files to send"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(93, 240)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(126, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Storage Folder"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(93, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(121, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Transfer Folder"
        '
        'FileList1
        '
        Me.FileList1.FormattingEnabled = True
        Me.FileList1.ItemHeight = 14
        Me.FileList1.Location = New System.Drawing.Point(12, 43)
        Me.FileList1.Name = "FileList1"
        Me.FileList1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FileList1.Size = New System.Drawing.Size(293, 116)
        Me.FileList1.TabIndex = 11
        '
        'FileList2
        '
        Me.FileList2.FormattingEnabled = True
        Me.FileList2.ItemHeight = 14
        Me.FileList2.Location = New System.Drawing.Point(12, 266)
        Me.FileList2.Name = "FileList2"
        Me.FileList2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FileList2.Size = New System.Drawing.Size(293, 116)
        Me.FileList2.TabIndex = 12
        '
        'moveStorage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(312, 461)
        Me.Controls.Add(Me.FileList2)
        Me.Controls.Add(Me.FileList1)
        Me.Controls.Add(Me.btnOpenLeftSide)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnMoveToTransferFolder)
        Me.Controls.Add(Me.btnMoveToStorage)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "moveStorage"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Transfer and Storage Folders"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FileList1 As ListBox
    Friend WithEvents FileList2 As ListBox
    Private WithEvents imgGlobalList As ImageList
#End Region
End Class
