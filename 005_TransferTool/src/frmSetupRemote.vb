' Edits remote-transfer settings kept as four lines in bzremote.cfg beside the executable: user,
' directory, files-to-send choice and port. ShowBox reads the file, if present, to preselect the
' form's controls before showing it. btnSave writes the same four lines in the same order, makes
' the folder and restarts the application. Both methods depend on that shared line order.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.IO

Friend Class frmSetupRemote
    Inherits System.Windows.Forms.Form
    Private Sub btnSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSave.Click
        Dim path As String
        ' An empty user ID stops the save before anything is written.
        If user.Text = "" Then
            MyMessageBox.ShowBox("You must put in the User ID")
        Else

            ' Forward slashes become backslashes, so both the saved path and the folder created
            ' from it use backslashes.
            directory.Text = Replace(directory.Text, "/", "\")
            user.Text = RemoveLeadingZeros(user.Text)
            path = My.Application.Info.DirectoryPath & "\" & "bzremote.cfg"
            Using outputFile As StreamWriter = File.CreateText(path)
                outputFile.WriteLine(user.Text)
                outputFile.WriteLine(directory.Text)
                ' The list item's text is written as-is and is what ShowBox compares against on
                ' the next load.
                outputFile.WriteLine(ListFilesToSend.SelectedItem.ToString())
                outputFile.WriteLine(ListPort.SelectedItem.ToString())

            End Using
            MakeFolder(directory.Text)
            ' The restart comes after the Using block has closed the file.
            Application.Restart()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Public Sub ShowBox()
        Dim path, port As String
        If File.Exists(My.Application.Info.DirectoryPath & "\" & "bzremote.cfg") Then
            path = My.Application.Info.DirectoryPath & "\" & "bzremote.cfg"
            Using outputFile As StreamReader = File.OpenText(path)
                user.Text = outputFile.ReadLine()
                directory.Text = outputFile.ReadLine()
                port = outputFile.ReadLine
                ' Only the exact text "QBWs only" selects index 1. Any other value, including a
                ' missing line, selects index 0.
                If port = "QBWs only" Then
                    ListFilesToSend.SetSelected(1, True)
                Else
                    ListFilesToSend.SetSelected(0, True)
                End If

                ' Five stored port strings map to indexes 0 to 4. An unmatched or missing value
                ' leaves ListPort with no selection.
                port = outputFile.ReadLine
                If port = "9000" Then ListPort.SetSelected(0, True)
                If port = "9001" Then ListPort.SetSelected(1, True)
                If port = "9006" Then ListPort.SetSelected(2, True)
                If port = "9000/9006" Then ListPort.SetSelected(3, True)
                If port = "9001/9006" Then ListPort.SetSelected(4, True)

            End Using
        Else
            ' With no config file, the first port and the second files-to-send option are the
            ' defaults.
            ListPort.SetSelected(0, True)
            ListFilesToSend.SetSelected(1, True)
        End If
        MyBase.Show()
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Dim newDirectory As String
        newDirectory = Browse()
        ' An empty result from Browse keeps the current directory text.
        If newDirectory.Length > 0 Then directory.Text = newDirectory

    End Sub
End Class
