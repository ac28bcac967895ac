<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class selectFiles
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
    Public WithEvents btnArchive As System.Windows.Forms.Button
    Public WithEvents btnExit As System.Windows.Forms.Button
    Public WithEvents btnMove As System.Windows.Forms.Button
    Public WithEvents Drive1 As Microsoft.VisualBasic.Compatibility.VB6.DriveListBox
    Public WithEvents Dir2 As Microsoft.VisualBasic.Compatibility.VB6.DirListBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(selectFiles))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnArchive = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnMove = New System.Windows.Forms.Button()
        Me.Drive1 = New Microsoft.VisualBasic.Compatibility.VB6.DriveListBox()
        Me.Dir2 = New Microsoft.VisualBasic.Compatibility.VB6.DirListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FileList1 = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'btnArchive
        '
        Me.btnArchive.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnArchive.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnArchive.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnArchive.ForeColor = System.Drawing.Color.White
        Me.btnArchive.Location = New System.Drawing.Point(320, 8)
        Me.btnArchive.Name = "btnArchive"
        Me.btnArchive.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnArchive.Size = New System.Drawing.Size(97, 33)
        Me.btnArchive.TabIndex = 11
        Me.btnArchive.Text = "Archive"
        Me.btnArchive.UseVisualStyleBackColor = False
        '
        'btnExit
        '
        Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnExit.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnExit.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.ForeColor = System.Drawing.Color.White
        Me.btnExit.Location = New System.Drawing.Point(432, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnExit.Size = New System.Drawing.Size(97, 33)
        Me.btnExit.TabIndex = 5
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = False
        '
        'btnMove
        '
        Me.btnMove.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(137, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.btnMove.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMove.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMove.ForeColor = System.Drawing.Color.White
        Me.btnMove.Location = New System.Drawing.Point(208, 8)
        Me.btnMove.Name = "btnMove"
        Me.btnMove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMove.Size = New System.Drawing.Size(97, 33)
        Me.btnMove.TabIndex = 4
        Me.btnMove.Text = "Move"
        Me.btnMove.UseVisualStyleBackColor = False
        '
        'Drive1
        '
        Me.Drive1.BackColor = System.Drawing.SystemColors.Window
        Me.Drive1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Drive1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Drive1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Drive1.FormattingEnabled = True
        Me.Drive1.Location = New System.Drawing.Point(5, 24)
        Me.Drive1.Name = "Drive1"
        Me.Drive1.Size = New System.Drawing.Size(162, 21)
        Me.Drive1.TabIndex = 2
        '
        'Dir2
        '
        Me.Dir2.BackColor = System.Drawing.SystemColors.Window
        Me.Dir2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Dir2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Dir2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Dir2.FormattingEnabled = True
        Me.Dir2.IntegralHeight = False
        Me.Dir2.Location = New System.Drawing.Point(320, 66)
        Me.Dir2.Name = "Dir2"
        Me.Dir2.Size = New System.Drawing.Size(209, 174)
        Me.Dir2.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(81, 17)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Drive:"
        '
        'FileList1
        '
        Me.FileList1.FormattingEnabled = True
        Me.FileList1.ItemHeight = 14
        Me.FileList1.Location = New System.Drawing.Point(5, 66)
        Me.FileList1.Name = "FileList1"
        Me.FileList1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.FileList1.Size = New System.Drawing.Size(293, 172)
        Me.FileList1.TabIndex = 13
        '
        'selectFiles
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(536, 252)
        Me.Controls.Add(Me.FileList1)
        Me.Controls.Add(Me.btnArchive)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnMove)
        Me.Controls.Add(Me.Drive1)
        Me.Controls.Add(Me.Dir2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "selectFiles"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Select Drive and Move Files to Transfer Folder"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FileList1 As System.Windows.Forms.ListBox
#End Region
End Class
