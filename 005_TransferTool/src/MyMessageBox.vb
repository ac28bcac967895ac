''' <summary>
''' Shows the given text in a centered, non-modal message window that closes when its only button is
''' clicked.
''' </summary>
Friend Class MyMessageBox
	Inherits System.Windows.Forms.Form
	
	Public Sub ShowBox(ByVal TheText As String)
		Label1.Text = TheText
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Show()
	End Sub
	
    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        Me.Close()
    End Sub

End Class
