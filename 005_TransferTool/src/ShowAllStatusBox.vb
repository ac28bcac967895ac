''' <summary>
''' Form shown without blocking by ShowBox and closed by its Close button.
''' </summary>
Public Class ShowAllStatusBox

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Public Sub ShowBox(ByRef StatusText As String)
        Me.Show()
    End Sub

End Class
