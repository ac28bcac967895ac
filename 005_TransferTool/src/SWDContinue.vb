''' <summary>
''' Confirms Send Working Data; OK runs the transfer with NoClick set, as SRD and RWD do.
''' </summary>
Public Class SWDContinue

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Hide()
        NoClick = 1
        mainFormClient.ClientTO()
        NoClick = 0
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
