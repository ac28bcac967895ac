''' <summary>
''' Loads the folder list from folders.txt in the working directory, one path per line, lets the
''' user add folders through a picker and remove selected ones, then on save rewrites the file from
''' the list, calls mainFormClient.SSInitialize and closes. A failed read at startup is swallowed,
''' leaving the list partly filled or empty.
''' </summary>
Public Class SSFavFolders
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Try

            If IO.File.Exists("folders.txt") Then
                If IO.File.Exists("folders.txt") Then
                    ' Blank lines in the file become empty list entries.
                    Dim lines = IO.File.ReadLines("folders.txt")
                    For Each lin As String In lines
                        listBox1.Items.Add(lin)
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        Using fbd As New FolderBrowserDialog
            Dim result As DialogResult = fbd.ShowDialog()
            If result = DialogResult.OK Then
                Dim strSelectedFolders As String = fbd.SelectedPath
                listBox1.Items.Add(strSelectedFolders)
            End If
        End Using
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' The selection is copied first, since removing items while enumerating SelectedItems
        ' would change that collection mid-loop.
        Dim result = listBox1.SelectedItems.Cast(Of String).ToList()

        For Each resu As String In result
            listBox1.Items.Remove(resu)
        Next
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            ' The file is overwritten, so removed folders drop out of it.
            Using writer As New System.IO.StreamWriter("folders.txt")
                'Iterate through the list box items and convert to string
                For Each item As String In listBox1.Items
                    writer.WriteLine(item)
                Next
            End Using
            ' This runs after the writer is disposed, so the file is complete and closed first.
            mainFormClient.SSInitialize()
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
