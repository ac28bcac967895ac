<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmSetupAcctFirm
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
	Public WithEvents Label10 As System.Windows.Forms.Label
	Public WithEvents Label7 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupAcctFirm))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.icontitlebox = New System.Windows.Forms.TextBox()
		Me.programdirectory = New System.Windows.Forms.TextBox()
		Me.btnSetup = New System.Windows.Forms.Button()
		Me.Label10 = New System.Windows.Forms.Label()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		Me.icontitlebox.AcceptsReturn = True
		Me.icontitlebox.BackColor = System.Drawing.SystemColors.Window
		Me.icontitlebox.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.icontitlebox.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.icontitlebox.ForeColor = System.Drawing.SystemColors.WindowText
		Me.icontitlebox.Location = New System.Drawing.Point(112, 48)
		Me.icontitlebox.MaxLength = 0
		Me.icontitlebox.Name = "icontitlebox"
		Me.icontitlebox.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.icontitlebox.Size = New System.Drawing.Size(177, 20)
		Me.icontitlebox.TabIndex = 3
		Me.icontitlebox.Text = "RAS Firm Tool"
		Me.programdirectory.AcceptsReturn = True
		Me.programdirectory.BackColor = System.Drawing.SystemColors.Window
		Me.programdirectory.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.programdirectory.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.programdirectory.ForeColor = System.Drawing.SystemColors.WindowText
		Me.programdirectory.Location = New System.Drawing.Point(112, 16)
		Me.programdirectory.MaxLength = 0
		Me.programdirectory.Name = "programdirectory"
		Me.programdirectory.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.programdirectory.Size = New System.Drawing.Size(177, 20)
		Me.programdirectory.TabIndex = 1
		Me.programdirectory.Text = "c:\users\public\RAS\firm"
		Me.btnSetup.BackColor = System.Drawing.SystemColors.Control
		Me.btnSetup.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnSetup.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSetup.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnSetup.Location = New System.Drawing.Point(112, 72)
		Me.btnSetup.Name = "btnSetup"
		Me.btnSetup.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnSetup.Size = New System.Drawing.Size(97, 25)
		Me.btnSetup.TabIndex = 0
		Me.btnSetup.Text = "Setup"
		Me.btnSetup.UseVisualStyleBackColor = False
		Me.Label10.BackColor = System.Drawing.SystemColors.Control
		Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label10.Location = New System.Drawing.Point(-32, 48)
		Me.Label10.Name = "Label10"
		Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label10.Size = New System.Drawing.Size(137, 17)
		Me.Label10.TabIndex = 4
		Me.Label10.Text = "Icon Name"
		Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.Label7.BackColor = System.Drawing.SystemColors.Control
		Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label7.Location = New System.Drawing.Point(-32, 16)
		Me.Label7.Name = "Label7"
		Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label7.Size = New System.Drawing.Size(137, 17)
		Me.Label7.TabIndex = 2
		Me.Label7.Text = "Program Directory"
		Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(312, 102)
		Me.Controls.Add(icontitlebox)
		Me.Controls.Add(programdirectory)
		Me.Controls.Add(btnSetup)
		Me.Controls.Add(Label10)
		Me.Controls.Add(Label7)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 23)
		Me.MaximizeBox = False
		Me.Name = "frmSetupAcctFirm"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "RAS Firm Setup"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region
End Class
