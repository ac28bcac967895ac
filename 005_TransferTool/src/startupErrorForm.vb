''' <summary>
''' Shown by Main when getConfig finds no setup file; closing it ends the Tool.
''' </summary>
Public Class startupErrorForm

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

End Class
