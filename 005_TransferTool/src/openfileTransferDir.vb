' Same list-and-open form as the review one, but rooted at WorkDir. Start loads the .qbw names and
' shows the form. Open launches each selected file by joining its name to WorkDir.
Imports System.Windows.Forms

Friend Class openfileTransferDir
    Inherits System.Windows.Forms.Form
    Private Sub btnOpen_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnOpen.Click
        Dim i As Integer
        For i = 0 To FileList1.SelectedItems.Count - 1
            ' Each entry is a name only, so WorkDir plus backslash rebuilds the full path.
            System.Diagnostics.Process.Start(WorkDir & "\" & FileList1.SelectedItems(i).ToString)
        Next i

    End Sub
    Private Sub btnExit_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnExit.Click

        Me.Close()
    End Sub

    Public Sub RefreshFileLists()
        Dim Files() As String
        ' Only the top level of WorkDir is searched; a missing folder makes this throw.
        Files = System.IO.Directory.GetFiles(WorkDir, "*.qbw")
        ' Emptying the list first means each refresh shows only current files.
        FileList1.Items.Clear()

        For Each foundFile As String In Files
            FileList1.Items.Add(System.IO.Path.GetFileName(foundFile))
        Next

    End Sub
    Public Sub Start()

        'retirve folder and file listings


        RefreshFileLists()

        ' The form opens modelessly and Start returns immediately.
        Me.Show()


    End Sub

End Class
