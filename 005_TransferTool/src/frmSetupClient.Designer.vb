<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetupClient
#Region "Windows Form Designer generated code"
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
	Public WithEvents ListPort As System.Windows.Forms.ListBox
	Public WithEvents ListFilesToSend As System.Windows.Forms.ListBox
   Public WithEvents btnUseUsersFolder As System.Windows.Forms.Button
   Public WithEvents btnMakeSubfolder As System.Windows.Forms.Button
   Public WithEvents btnCancel As System.Windows.Forms.Button
   Public WithEvents btnBrowse As System.Windows.Forms.Button
   Public WithEvents btnSave As System.Windows.Forms.Button
   Public WithEvents directory As System.Windows.Forms.TextBox
   Public WithEvents user As System.Windows.Forms.TextBox
   Public WithEvents lblPort As System.Windows.Forms.Label
   Public WithEvents lblFilesToSend As System.Windows.Forms.Label
   'NOTE: The following procedure is required by the Windows Form Designer
   'It can be modified using the Windows Form Designer.
   'Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupClient))
      Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
      Me.ListPort = New System.Windows.Forms.ListBox()
      Me.ListFilesToSend = New System.Windows.Forms.ListBox()
      Me.btnUseUsersFolder = New System.Windows.Forms.Button()
      Me.btnMakeSubfolder = New System.Windows.Forms.Button()
      Me.btnCancel = New System.Windows.Forms.Button()
      Me.btnBrowse = New System.Windows.Forms.Button()
      Me.btnSave = New System.Windows.Forms.Button()
      Me.directory = New System.Windows.Forms.TextBox()
      Me.user = New System.Windows.Forms.TextBox()
      Me.lblPort = New System.Windows.Forms.Label()
      Me.lblFilesToSend = New System.Windows.Forms.Label()
      Me.lblClientID = New System.Windows.Forms.Label()
      Me.lblTransferFolder = New System.Windows.Forms.Label()
      Me.SuspendLayout()
      '
      'ListPort
      '
      Me.ListPort.BackColor = System.Drawing.SystemColors.Window
      Me.ListPort.Cursor = System.Windows.Forms.Cursors.Default
      Me.ListPort.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.ListPort.ForeColor = System.Drawing.SystemColors.WindowText
      Me.ListPort.ItemHeight = 16
      Me.ListPort.Items.AddRange(New Object() {"9000", "9001", "9006", "9000/9006", "9001/9006"})
      Me.ListPort.Location = New System.Drawing.Point(120, 140)
      Me.ListPort.Margin = New System.Windows.Forms.Padding(4)
      Me.ListPort.Name = "ListPort"
      Me.ListPort.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.ListPort.Size = New System.Drawing.Size(110, 68)
      Me.ListPort.TabIndex = 11
      '
      'ListFilesToSend
      '
      Me.ListFilesToSend.BackColor = System.Drawing.SystemColors.Window
      Me.ListFilesToSend.Cursor = System.Windows.Forms.Cursors.Default
      Me.ListFilesToSend.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.ListFilesToSend.ForeColor = System.Drawing.SystemColors.WindowText
      Me.ListFilesToSend.ItemHeight = 16
      Me.ListFilesToSend.Items.AddRange(New Object() {"All", "QBWs only"})
      Me.ListFilesToSend.Location = New System.Drawing.Point(120, 90)
      Me.ListFilesToSend.Margin = New System.Windows.Forms.Padding(4)
      Me.ListFilesToSend.Name = "ListFilesToSend"
      Me.ListFilesToSend.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.ListFilesToSend.Size = New System.Drawing.Size(110, 52)
      Me.ListFilesToSend.TabIndex = 9
      '
      'btnUseUsersFolder
      '
      Me.btnUseUsersFolder.BackColor = System.Drawing.SystemColors.Control
      Me.btnUseUsersFolder.Cursor = System.Windows.Forms.Cursors.Default
      Me.btnUseUsersFolder.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.btnUseUsersFolder.ForeColor = System.Drawing.SystemColors.ControlText
      Me.btnUseUsersFolder.Location = New System.Drawing.Point(219, 207)
      Me.btnUseUsersFolder.Margin = New System.Windows.Forms.Padding(4)
      Me.btnUseUsersFolder.Name = "btnUseUsersFolder"
      Me.btnUseUsersFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.btnUseUsersFolder.Size = New System.Drawing.Size(131, 50)
      Me.btnUseUsersFolder.TabIndex = 8
      Me.btnUseUsersFolder.Text = "Use Users Folder"
      Me.btnUseUsersFolder.UseVisualStyleBackColor = False
      '
      'btnMakeSubfolder
      '
      Me.btnMakeSubfolder.BackColor = System.Drawing.SystemColors.Control
      Me.btnMakeSubfolder.Cursor = System.Windows.Forms.Cursors.Default
      Me.btnMakeSubfolder.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.btnMakeSubfolder.ForeColor = System.Drawing.SystemColors.ControlText
      Me.btnMakeSubfolder.Location = New System.Drawing.Point(244, 82)
      Me.btnMakeSubfolder.Margin = New System.Windows.Forms.Padding(4)
      Me.btnMakeSubfolder.Name = "btnMakeSubfolder"
      Me.btnMakeSubfolder.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.btnMakeSubfolder.Size = New System.Drawing.Size(131, 31)
      Me.btnMakeSubfolder.TabIndex = 7
      Me.btnMakeSubfolder.Text = "Make Subfolder"
      Me.btnMakeSubfolder.UseVisualStyleBackColor = False
      '
      'btnCancel
      '
      Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
      Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
      Me.btnCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
      Me.btnCancel.Location = New System.Drawing.Point(219, 267)
      Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
      Me.btnCancel.Name = "btnCancel"
      Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.btnCancel.Size = New System.Drawing.Size(131, 50)
      Me.btnCancel.TabIndex = 6
      Me.btnCancel.Text = "Cancel"
      Me.btnCancel.UseVisualStyleBackColor = False
      '
      'btnBrowse
      '
      Me.btnBrowse.BackColor = System.Drawing.SystemColors.Control
      Me.btnBrowse.Cursor = System.Windows.Forms.Cursors.Default
      Me.btnBrowse.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.btnBrowse.ForeColor = System.Drawing.SystemColors.ControlText
      Me.btnBrowse.Location = New System.Drawing.Point(49, 207)
      Me.btnBrowse.Margin = New System.Windows.Forms.Padding(4)
      Me.btnBrowse.Name = "btnBrowse"
      Me.btnBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.btnBrowse.Size = New System.Drawing.Size(131, 50)
      Me.btnBrowse.TabIndex = 5
      Me.btnBrowse.Text = "Browse"
      Me.btnBrowse.UseVisualStyleBackColor = False
      '
      'btnSave
      '
      Me.btnSave.BackColor = System.Drawing.SystemColors.Control
      Me.btnSave.Cursor = System.Windows.Forms.Cursors.Default
      Me.btnSave.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.btnSave.ForeColor = System.Drawing.SystemColors.ControlText
      Me.btnSave.Location = New System.Drawing.Point(49, 267)
      Me.btnSave.Margin = New System.Windows.Forms.Padding(4)
      Me.btnSave.Name = "btnSave"
      Me.btnSave.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.btnSave.Size = New System.Drawing.Size(131, 50)
      Me.btnSave.TabIndex = 3
      Me.btnSave.Text = "Save"
      Me.btnSave.UseVisualStyleBackColor = False
      '
      'directory
      '
      Me.directory.AcceptsReturn = True
      Me.directory.BackColor = System.Drawing.SystemColors.Window
      Me.directory.Cursor = System.Windows.Forms.Cursors.IBeam
      Me.directory.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.directory.ForeColor = System.Drawing.SystemColors.WindowText
      Me.directory.Location = New System.Drawing.Point(120, 50)
      Me.directory.Margin = New System.Windows.Forms.Padding(4)
      Me.directory.MaxLength = 0
      Me.directory.Name = "directory"
      Me.directory.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.directory.Size = New System.Drawing.Size(240, 23)
      Me.directory.TabIndex = 1
      Me.directory.Text = "c:\Accounting Data"
      '
      'user
      '
      Me.user.AcceptsReturn = True
      Me.user.BackColor = System.Drawing.SystemColors.Window
      Me.user.Cursor = System.Windows.Forms.Cursors.IBeam
      Me.user.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.user.ForeColor = System.Drawing.SystemColors.WindowText
      Me.user.Location = New System.Drawing.Point(120, 10)
      Me.user.Margin = New System.Windows.Forms.Padding(4)
      Me.user.MaxLength = 0
      Me.user.Name = "user"
      Me.user.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.user.Size = New System.Drawing.Size(240, 23)
      Me.user.TabIndex = 0
      '
      'lblPort
      '
      Me.lblPort.BackColor = System.Drawing.SystemColors.Control
      Me.lblPort.Cursor = System.Windows.Forms.Cursors.Default
      Me.lblPort.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblPort.ForeColor = System.Drawing.SystemColors.ControlText
      Me.lblPort.Location = New System.Drawing.Point(20, 140)
      Me.lblPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
      Me.lblPort.Name = "lblPort"
      Me.lblPort.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lblPort.Size = New System.Drawing.Size(91, 21)
      Me.lblPort.TabIndex = 12
      Me.lblPort.Text = "Port Number"
      Me.lblPort.TextAlign = System.Drawing.ContentAlignment.TopRight
      '
      'lblFilesToSend
      '
      Me.lblFilesToSend.BackColor = System.Drawing.SystemColors.Control
      Me.lblFilesToSend.Cursor = System.Windows.Forms.Cursors.Default
      Me.lblFilesToSend.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblFilesToSend.ForeColor = System.Drawing.SystemColors.ControlText
      Me.lblFilesToSend.Location = New System.Drawing.Point(20, 90)
      Me.lblFilesToSend.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
      Me.lblFilesToSend.Name = "lblFilesToSend"
      Me.lblFilesToSend.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lblFilesToSend.Size = New System.Drawing.Size(91, 40)
      Me.lblFilesToSend.TabIndex = 10
      Me.lblFilesToSend.Text = "Files to Send"
      Me.lblFilesToSend.TextAlign = System.Drawing.ContentAlignment.TopRight
      '
      'lblClientID
      '
      Me.lblClientID.AutoSize = True
      Me.lblClientID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblClientID.Location = New System.Drawing.Point(46, 14)
      Me.lblClientID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
      Me.lblClientID.Name = "lblClientID"
      Me.lblClientID.Size = New System.Drawing.Size(67, 16)
      Me.lblClientID.TabIndex = 15
      Me.lblClientID.Text = "Client ID"
      '
      'lblTransferFolder
      '
      Me.lblTransferFolder.AutoSize = True
      Me.lblTransferFolder.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
      Me.lblTransferFolder.Location = New System.Drawing.Point(-2, 50)
      Me.lblTransferFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
      Me.lblTransferFolder.Name = "lblTransferFolder"
      Me.lblTransferFolder.Size = New System.Drawing.Size(116, 16)
      Me.lblTransferFolder.TabIndex = 16
      Me.lblTransferFolder.Text = "Transfer Folder"
      '
      'frmSetupClient
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
      Me.BackColor = System.Drawing.SystemColors.Control
      Me.ClientSize = New System.Drawing.Size(390, 331)
      Me.Controls.Add(Me.lblTransferFolder)
      Me.Controls.Add(Me.lblClientID)
      Me.Controls.Add(Me.ListPort)
      Me.Controls.Add(Me.ListFilesToSend)
      Me.Controls.Add(Me.btnUseUsersFolder)
      Me.Controls.Add(Me.btnMakeSubfolder)
      Me.Controls.Add(Me.btnCancel)
      Me.Controls.Add(Me.btnBrowse)
      Me.Controls.Add(Me.btnSave)
      Me.Controls.Add(Me.directory)
      Me.Controls.Add(Me.user)
      Me.Controls.Add(Me.lblPort)
      Me.Controls.Add(Me.lblFilesToSend)
      Me.Cursor = System.Windows.Forms.Cursors.Default
      Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.Location = New System.Drawing.Point(4, 23)
      Me.Margin = New System.Windows.Forms.Padding(4)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "frmSetupClient"
      Me.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "RAS Client Setup"
      Me.ResumeLayout(False)
      Me.PerformLayout()

   End Sub
   Friend WithEvents lblClientID As System.Windows.Forms.Label
   Friend WithEvents lblTransferFolder As System.Windows.Forms.Label
#End Region
End Class
