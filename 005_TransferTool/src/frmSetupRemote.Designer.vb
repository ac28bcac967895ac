<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSetupRemote
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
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
	Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents btnBrowse As System.Windows.Forms.Button
	Public WithEvents btnSave As System.Windows.Forms.Button
	Public WithEvents directory As System.Windows.Forms.TextBox
	Public WithEvents user As System.Windows.Forms.TextBox
	Public WithEvents lblPort As System.Windows.Forms.Label
	Public WithEvents lblFilesToSend As System.Windows.Forms.Label
	Public WithEvents lblRASFolder As System.Windows.Forms.Label
	Public WithEvents lblClientID As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupRemote))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ListPort = New System.Windows.Forms.ListBox()
        Me.ListFilesToSend = New System.Windows.Forms.ListBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.directory = New System.Windows.Forms.TextBox()
        Me.user = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblFilesToSend = New System.Windows.Forms.Label()
        Me.lblRASFolder = New System.Windows.Forms.Label()
        Me.lblClientID = New System.Windows.Forms.Label()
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
        Me.ListPort.Location = New System.Drawing.Point(110, 140)
        Me.ListPort.Margin = New System.Windows.Forms.Padding(4)
        Me.ListPort.Name = "ListPort"
        Me.ListPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ListPort.Size = New System.Drawing.Size(110, 68)
        Me.ListPort.TabIndex = 9
        '
        'ListFilesToSend
        '
        Me.ListFilesToSend.BackColor = System.Drawing.SystemColors.Window
        Me.ListFilesToSend.Cursor = System.Windows.Forms.Cursors.Default
        Me.ListFilesToSend.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListFilesToSend.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ListFilesToSend.ItemHeight = 16
        Me.ListFilesToSend.Items.AddRange(New Object() {"All", "QBWs only"})
        Me.ListFilesToSend.Location = New System.Drawing.Point(110, 90)
        Me.ListFilesToSend.Margin = New System.Windows.Forms.Padding(4)
        Me.ListFilesToSend.Name = "ListFilesToSend"
        Me.ListFilesToSend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ListFilesToSend.Size = New System.Drawing.Size(110, 52)
        Me.ListFilesToSend.TabIndex = 7
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(201, 268)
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
        Me.btnBrowse.Location = New System.Drawing.Point(122, 216)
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
        Me.btnSave.Location = New System.Drawing.Point(41, 268)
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
        Me.directory.Location = New System.Drawing.Point(110, 50)
        Me.directory.Margin = New System.Windows.Forms.Padding(4)
        Me.directory.MaxLength = 0
        Me.directory.Name = "directory"
        Me.directory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.directory.Size = New System.Drawing.Size(250, 23)
        Me.directory.TabIndex = 1
        Me.directory.Text = "c:\remote"
        '
        'user
        '
        Me.user.AcceptsReturn = True
        Me.user.BackColor = System.Drawing.SystemColors.Window
        Me.user.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.user.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.user.ForeColor = System.Drawing.SystemColors.WindowText
        Me.user.Location = New System.Drawing.Point(110, 10)
        Me.user.Margin = New System.Windows.Forms.Padding(4)
        Me.user.MaxLength = 0
        Me.user.Name = "user"
        Me.user.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.user.Size = New System.Drawing.Size(250, 23)
        Me.user.TabIndex = 0
        '
        'lblPort
        '
        Me.lblPort.BackColor = System.Drawing.SystemColors.Control
        Me.lblPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPort.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPort.Location = New System.Drawing.Point(10, 140)
        Me.lblPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPort.Size = New System.Drawing.Size(91, 21)
        Me.lblPort.TabIndex = 10
        Me.lblPort.Text = "Port Number"
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblFilesToSend
        '
        Me.lblFilesToSend.BackColor = System.Drawing.SystemColors.Control
        Me.lblFilesToSend.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFilesToSend.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFilesToSend.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFilesToSend.Location = New System.Drawing.Point(10, 90)
        Me.lblFilesToSend.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblFilesToSend.Name = "lblFilesToSend"
        Me.lblFilesToSend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFilesToSend.Size = New System.Drawing.Size(91, 40)
        Me.lblFilesToSend.TabIndex = 8
        Me.lblFilesToSend.Text = "Files to Send"
        Me.lblFilesToSend.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRASFolder
        '
        Me.lblRASFolder.BackColor = System.Drawing.SystemColors.Control
        Me.lblRASFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRASFolder.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRASFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRASFolder.Location = New System.Drawing.Point(-70, 50)
        Me.lblRASFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRASFolder.Name = "lblRASFolder"
        Me.lblRASFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRASFolder.Size = New System.Drawing.Size(171, 21)
        Me.lblRASFolder.TabIndex = 4
        Me.lblRASFolder.Text = "RAS Folder"
        Me.lblRASFolder.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblClientID
        '
        Me.lblClientID.BackColor = System.Drawing.SystemColors.Control
        Me.lblClientID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblClientID.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClientID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblClientID.Location = New System.Drawing.Point(-70, 10)
        Me.lblClientID.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblClientID.Size = New System.Drawing.Size(171, 21)
        Me.lblClientID.TabIndex = 2
        Me.lblClientID.Text = "Client ID"
        Me.lblClientID.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmSetupRemote
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(378, 330)
        Me.Controls.Add(Me.ListPort)
        Me.Controls.Add(Me.ListFilesToSend)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.directory)
        Me.Controls.Add(Me.user)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.lblFilesToSend)
        Me.Controls.Add(Me.lblRASFolder)
        Me.Controls.Add(Me.lblClientID)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSetupRemote"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Secondary Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
