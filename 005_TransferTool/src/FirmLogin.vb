''' <summary>
''' Asks for the firm's username and password and signs in with mainFormFirm.Firm_Login, which
''' saves them encrypted in up.txt.
''' </summary>
Public Class FirmLogin

    Public Sub ShowForm()
        txtUsername.Text = _strUsername
        txtPassword.Text = ""
        Me.Show()
    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        If txtUsername.Text = "" Or txtPassword.Text = "" Then
            MyMessageBox.ShowBox("Please enter a username and password")
            Exit Sub
        End If
        _strUsername = txtUsername.Text
        _strPassword = txtPassword.Text
        Me.Close()
        mainFormFirm.Firm_Login()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
