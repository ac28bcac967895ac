''' <summary>
''' Asked when the client Tool is closed while a transfer is running.
''' </summary>
Public Class ExitContinue

    ''' <summary>
    ''' Show is modeless, so the caller continues at once.
    ''' </summary>
    Public Sub ShowBox()
        Me.Show()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        End
    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        Me.Close()
    End Sub

End Class
