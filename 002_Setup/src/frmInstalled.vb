Friend Class frmInstalled
	Inherits System.Windows.Forms.Form

	Private Sub frmInstalled_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		lblInstalled.Text = IconTitle & " is set up in " & ProgramDir2 & "."
	End Sub

	Private Sub btnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
		Me.Close()
	End Sub

	' The setup form that showed this one is only hidden, so closing this ends the program.
	Private Sub frmInstalled_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		Application.Exit()
	End Sub
End Class
