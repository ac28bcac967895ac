<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class moveArchive
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents btnExit As System.Windows.Forms.Button
    Public WithEvents btnMoveBack As System.Windows.Forms.Button
    Public WithEvents btnArchiveSelected As System.Windows.Forms.Button
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(moveArchive))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnMoveBack = New System.Windows.Forms.Button()
        Me.imgGlobalList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnArchiveSelected = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FileList1 = New System.Windows.Forms.ListBox()
        Me.FileList2 = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnExit.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.ForeColor = System.Drawing.Color.White
        Me.btnExit.Location = New System.Drawing.Point(264, 198)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnExit.Size = New System.Drawing.Size(164, 40)
        Me.btnExit.TabIndex = 2
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = False
        '
        'btnMoveBack
        '
        Me.btnMoveBack.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnMoveBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMoveBack.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMoveBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnMoveBack.ImageKey = "Blue_Circle_Left.png"
        Me.btnMoveBack.ImageList = Me.imgGlobalList
        Me.btnMoveBack.Location = New System.Drawing.Point(311, 132)
        Me.btnMoveBack.Name = "btnMoveBack"
        Me.btnMoveBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMoveBack.Size = New System.Drawing.Size(75, 60)
        Me.btnMoveBack.TabIndex = 1
        Me.btnMoveBack.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnMoveBack.UseVisualStyleBackColor = False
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
        'btnArchiveSelected
        '
        Me.btnArchiveSelected.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnArchiveSelected.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnArchiveSelected.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnArchiveSelected.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnArchiveSelected.ImageKey = "Blue_Circle_Right.png"
        Me.btnArchiveSelected.ImageList = Me.imgGlobalList
        Me.btnArchiveSelected.Location = New System.Drawing.Point(312, 48)
        Me.btnArchiveSelected.Name = "btnArchiveSelected"
        Me.btnArchiveSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnArchiveSelected.Size = New System.Drawing.Size(75, 60)
        Me.btnArchiveSelected.TabIndex = 0
        Me.btnArchiveSelected.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnArchiveSelected.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(399, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(135, 24)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Archive Folder"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(5, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(156, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Transfer Folder"
        '
        'FileList1
        '
        Me.FileList1.FormattingEnabled = True
        Me.FileList1.ItemHeight = 14
        Me.FileList1.Location = New System.Drawing.Point(8, 48)
        Me.FileList1.Name = "FileList1"
        Me.FileList1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FileList1.Size = New System.Drawing.Size(297, 144)
        Me.FileList1.TabIndex = 12
        '
        'FileList2
        '
        Me.FileList2.FormattingEnabled = True
        Me.FileList2.ItemHeight = 14
        Me.FileList2.Location = New System.Drawing.Point(393, 48)
        Me.FileList2.Name = "FileList2"
        Me.FileList2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FileList2.Size = New System.Drawing.Size(297, 144)
        Me.FileList2.TabIndex = 13
        '
        'moveArchive
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(703, 241)
        Me.Controls.Add(Me.FileList2)
        Me.Controls.Add(Me.FileList1)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnMoveBack)
        Me.Controls.Add(Me.btnArchiveSelected)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "moveArchive"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Move Files between Transfer and Archive Folders"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FileList1 As ListBox
    Friend WithEvents FileList2 As ListBox
    Private WithEvents imgGlobalList As ImageList
End Class
