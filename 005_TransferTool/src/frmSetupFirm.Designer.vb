<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSetupFirm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents ListPort As System.Windows.Forms.ListBox
    Public WithEvents btnBrowse As System.Windows.Forms.Button
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Public WithEvents btnSave As System.Windows.Forms.Button
    Public WithEvents RASFolderField As System.Windows.Forms.TextBox
    Public WithEvents lblPort As System.Windows.Forms.Label
    Public WithEvents lblLine1 As System.Windows.Forms.Label
    Public WithEvents lblRASFolder As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSetupFirm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ListPort = New System.Windows.Forms.ListBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.RASFolderField = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblLine1 = New System.Windows.Forms.Label()
        Me.lblRASFolder = New System.Windows.Forms.Label()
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
        Me.ListPort.Location = New System.Drawing.Point(140, 168)
        Me.ListPort.Margin = New System.Windows.Forms.Padding(4)
        Me.ListPort.Name = "ListPort"
        Me.ListPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ListPort.Size = New System.Drawing.Size(110, 68)
        Me.ListPort.TabIndex = 6
        '
        'btnBrowse
        '
        Me.btnBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.btnBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnBrowse.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnBrowse.Location = New System.Drawing.Point(120, 110)
        Me.btnBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnBrowse.Size = New System.Drawing.Size(131, 50)
        Me.btnBrowse.TabIndex = 5
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(204, 240)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(121, 50)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnSave
        '
        Me.btnSave.BackColor = System.Drawing.SystemColors.Control
        Me.btnSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSave.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSave.Location = New System.Drawing.Point(44, 240)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSave.Size = New System.Drawing.Size(121, 50)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = False
        '
        'RASFolderField
        '
        Me.RASFolderField.AcceptsReturn = True
        Me.RASFolderField.BackColor = System.Drawing.SystemColors.Window
        Me.RASFolderField.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.RASFolderField.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RASFolderField.ForeColor = System.Drawing.SystemColors.WindowText
        Me.RASFolderField.Location = New System.Drawing.Point(140, 80)
        Me.RASFolderField.Margin = New System.Windows.Forms.Padding(4)
        Me.RASFolderField.MaxLength = 0
        Me.RASFolderField.Name = "RASFolderField"
        Me.RASFolderField.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.RASFolderField.Size = New System.Drawing.Size(220, 23)
        Me.RASFolderField.TabIndex = 0
        Me.RASFolderField.Text = "c:\remote"
        '
        'lblPort
        '
        Me.lblPort.BackColor = System.Drawing.SystemColors.Control
        Me.lblPort.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPort.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPort.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPort.Location = New System.Drawing.Point(40, 168)
        Me.lblPort.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPort.Size = New System.Drawing.Size(91, 21)
        Me.lblPort.TabIndex = 7
        Me.lblPort.Text = "Port Number"
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblLine1
        '
        Me.lblLine1.BackColor = System.Drawing.SystemColors.Control
        Me.lblLine1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLine1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLine1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLine1.Location = New System.Drawing.Point(40, 10)
        Me.lblLine1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLine1.Name = "lblLine1"
        Me.lblLine1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLine1.Size = New System.Drawing.Size(311, 61)
        Me.lblLine1.TabIndex = 4
        Me.lblLine1.Text = "When you click Setup, it will make the backup, review, and work subfolders under " &
    "the RAS Folder"
        '
        'lblRASFolder
        '
        Me.lblRASFolder.BackColor = System.Drawing.SystemColors.Control
        Me.lblRASFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRASFolder.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRASFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRASFolder.Location = New System.Drawing.Point(40, 80)
        Me.lblRASFolder.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRASFolder.Name = "lblRASFolder"
        Me.lblRASFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRASFolder.Size = New System.Drawing.Size(91, 21)
        Me.lblRASFolder.TabIndex = 2
        Me.lblRASFolder.Text = "RAS Folder"
        Me.lblRASFolder.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmSetupFirm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(381, 308)
        Me.Controls.Add(Me.ListPort)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.RASFolderField)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.lblLine1)
        Me.Controls.Add(Me.lblRASFolder)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSetupFirm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RAS Firm Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
