<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetupAcctClient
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
	Public WithEvents Command2 As System.Windows.Forms.Button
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupAcctClient))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Command2 = New System.Windows.Forms.Button()
        Me.icontitlebox = New System.Windows.Forms.TextBox()
        Me.programdirectory = New System.Windows.Forms.TextBox()
        Me.btnSetup = New System.Windows.Forms.Button()
        Me.user = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Command2
        '
        Me.Command2.BackColor = System.Drawing.SystemColors.Control
        Me.Command2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Command2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Command2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Command2.Location = New System.Drawing.Point(200, 96)
        Me.Command2.Name = "Command2"
        Me.Command2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Command2.Size = New System.Drawing.Size(105, 25)
        Me.Command2.TabIndex = 7
        Me.Command2.Text = "Use Public Folder"
        Me.Command2.UseVisualStyleBackColor = False
        Me.Command2.Visible = False
        '
        'icontitlebox
        '
        Me.icontitlebox.AcceptsReturn = True
        Me.icontitlebox.BackColor = System.Drawing.SystemColors.Window
        Me.icontitlebox.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.icontitlebox.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.icontitlebox.ForeColor = System.Drawing.SystemColors.WindowText
        Me.icontitlebox.Location = New System.Drawing.Point(112, 72)
        Me.icontitlebox.MaxLength = 0
        Me.icontitlebox.Name = "icontitlebox"
        Me.icontitlebox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.icontitlebox.Size = New System.Drawing.Size(161, 20)
        Me.icontitlebox.TabIndex = 5
        Me.icontitlebox.Text = "RAS Client Tool"
        '
        'programdirectory
        '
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
        Me.programdirectory.TabIndex = 3
        Me.programdirectory.Text = "c:\users\public\RAS\client"
        '
        'btnSetup
        '
        Me.btnSetup.BackColor = System.Drawing.SystemColors.Control
        Me.btnSetup.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSetup.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSetup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSetup.Location = New System.Drawing.Point(96, 96)
        Me.btnSetup.Name = "btnSetup"
        Me.btnSetup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSetup.Size = New System.Drawing.Size(97, 25)
        Me.btnSetup.TabIndex = 2
        Me.btnSetup.Text = "Setup"
        Me.btnSetup.UseVisualStyleBackColor = False
        '
        'user
        '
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
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(-32, 72)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(137, 17)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Icon Name"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(-32, 40)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(137, 17)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Program Folder"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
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
        '
        'frmSetupAcctClient
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(312, 126)
        Me.Controls.Add(Me.Command2)
        Me.Controls.Add(Me.icontitlebox)
        Me.Controls.Add(Me.programdirectory)
        Me.Controls.Add(Me.btnSetup)
        Me.Controls.Add(Me.user)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label2)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MaximizeBox = False
        Me.Name = "frmSetupAcctClient"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Client Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
