''' <summary>
''' Opened only by mainFormClient.SearchToolStripMenuItem_Click, which no menu item calls.
''' </summary>
Public Class searchFiles

End Class
