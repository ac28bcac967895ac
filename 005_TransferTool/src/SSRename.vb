''' <summary>
''' Asks for another name when a file's name is already in the Secure Send list. strRename gets the
''' new name, or "" when the dialog is cancelled or closed.
''' </summary>
Public Class SSRename

    Public Sub Rename(ByVal FileName As String)
        strRename = ""
        txtName.Text = FileName
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If txtName.Text = "" OrElse strAllNames.Contains(txtName.Text) Then
            MyMessageBox.ShowBox("Please type a name that is not in the list")
            Exit Sub
        End If
        strRename = txtName.Text
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        strRename = ""
        Me.Close()
    End Sub

End Class
