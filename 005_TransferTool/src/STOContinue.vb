''' <summary>
''' Confirms Send to Office; OK sends the client in gUser and gPassword with FirmTO2.
''' </summary>
Public Class STOContinue

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
        NoClick = 1
        mainFormFirm.FirmTO2()
        NoClick = 0
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
