<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSetupRemote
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
	Public WithEvents icontitlebox As System.Windows.Forms.TextBox
	Public WithEvents programdirectory As System.Windows.Forms.TextBox
	Public WithEvents btnSetup As System.Windows.Forms.Button
	Public WithEvents user As System.Windows.Forms.TextBox
	Public WithEvents Label8 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupRemote))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.icontitlebox = New System.Windows.Forms.TextBox()
		Me.programdirectory = New System.Windows.Forms.TextBox()
		Me.btnSetup = New System.Windows.Forms.Button()
		Me.user = New System.Windows.Forms.TextBox()
		Me.Label8 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		Me.icontitlebox.AcceptsReturn = True
		Me.icontitlebox.BackColor = System.Drawing.SystemColors.Window
		Me.icontitlebox.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.icontitlebox.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.icontitlebox.ForeColor = System.Drawing.SystemColors.WindowText
		Me.icontitlebox.Location = New System.Drawing.Point(112, 76)
		Me.icontitlebox.MaxLength = 0
		Me.icontitlebox.Name = "icontitlebox"
		Me.icontitlebox.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.icontitlebox.Size = New System.Drawing.Size(161, 20)
		Me.icontitlebox.TabIndex = 4
		Me.icontitlebox.Text = "RAS Secondary Tool"
		Me.programdirectory.AcceptsReturn = True
		Me.programdirectory.BackColor = System.Drawing.SystemColors.Window
		Me.programdirectory.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.programdirectory.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.programdirectory.ForeColor = System.Drawing.SystemColors.WindowText
		Me.programdirectory.Location = New System.Drawing.Point(112, 40)
		Me.programdirectory.MaxLength = 0
		Me.programdirectory.Name = "programdirectory"
		Me.programdirectory.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.programdirectory.Size = New System.Drawing.Size(161, 20)
		Me.programdirectory.TabIndex = 2
		Me.programdirectory.Text = "c:\users\public\RAS\secondary"
		Me.btnSetup.BackColor = System.Drawing.SystemColors.Control
		Me.btnSetup.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnSetup.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSetup.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnSetup.Location = New System.Drawing.Point(112, 114)
		Me.btnSetup.Name = "btnSetup"
		Me.btnSetup.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnSetup.Size = New System.Drawing.Size(97, 25)
		Me.btnSetup.TabIndex = 3
		Me.btnSetup.Text = "Setup"
		Me.btnSetup.UseVisualStyleBackColor = False
		Me.user.AcceptsReturn = True
		Me.user.BackColor = System.Drawing.SystemColors.Window
		Me.user.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.user.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.user.ForeColor = System.Drawing.SystemColors.WindowText
		Me.user.Location = New System.Drawing.Point(112, 8)
		Me.user.MaxLength = 0
		Me.user.Name = "user"
		Me.user.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.user.Size = New System.Drawing.Size(161, 20)
		Me.user.TabIndex = 0
		Me.Label8.BackColor = System.Drawing.SystemColors.Control
		Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label8.Location = New System.Drawing.Point(-32, 79)
		Me.Label8.Name = "Label8"
		Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label8.Size = New System.Drawing.Size(137, 17)
		Me.Label8.TabIndex = 6
		Me.Label8.Text = "Icon Name"
		Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.Label5.BackColor = System.Drawing.SystemColors.Control
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(-32, 40)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(137, 17)
		Me.Label5.TabIndex = 5
		Me.Label5.Text = "Program Folder"
		Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.Label2.BackColor = System.Drawing.SystemColors.Control
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(-32, 8)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(137, 17)
		Me.Label2.TabIndex = 1
		Me.Label2.Text = "Client ID"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(312, 144)
		Me.Controls.Add(icontitlebox)
		Me.Controls.Add(programdirectory)
		Me.Controls.Add(btnSetup)
		Me.Controls.Add(user)
		Me.Controls.Add(Label8)
		Me.Controls.Add(Label5)
		Me.Controls.Add(Label2)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 23)
		Me.MaximizeBox = False
		Me.Name = "frmSetupRemote"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "RAS Secondary Setup"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region
End Class
