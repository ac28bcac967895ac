<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmInstalled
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
	Public WithEvents btnOK As System.Windows.Forms.Button
	Public WithEvents lblInstalled As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.lblInstalled = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(8, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(296, 17)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "Setup is complete."
		'
		'lblInstalled
		'
		Me.lblInstalled.Location = New System.Drawing.Point(8, 32)
		Me.lblInstalled.Name = "lblInstalled"
		Me.lblInstalled.Size = New System.Drawing.Size(296, 49)
		Me.lblInstalled.TabIndex = 1
		'
		'btnOK
		'
		Me.btnOK.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnOK.Location = New System.Drawing.Point(112, 88)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(89, 25)
		Me.btnOK.TabIndex = 0
		Me.btnOK.Text = "OK"
		'
		'frmInstalled
		'
		Me.AcceptButton = Me.btnOK
		Me.ClientSize = New System.Drawing.Size(312, 121)
		Me.Controls.Add(Me.btnOK)
		Me.Controls.Add(Me.lblInstalled)
		Me.Controls.Add(Me.Label1)
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.MaximizeBox = False
		Me.Name = "frmInstalled"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "RAS Setup"
		Me.ResumeLayout(False)
	End Sub
#End Region
End Class
