' Menu and button handlers for the client form, most of which hand off to helpers such as RunThis,
' OpenWebPage and MyMessageBox. NoClick is the shared state they check: the archive move, backup
' restore and reconfigure tools start only when it is 0, and otherwise the user is told a transfer
' is running. Secure retrieve requires a password before it clears messages and calls
' ReceiveFiles. The explorer handler turns the selected tree node's path into a location under the
' user profile and opens it.
Imports System.Web
Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography


Partial Class mainFormClient
    Inherits Form

#Region "MENU ITEMS"
    Public Sub TaskMgr_Click(eventSender As Object, eventArgs As EventArgs) Handles TaskMgr.Click
        RunThis("taskmgr.exe")
    End Sub

    Public Sub Tool_Version_Click(eventSender As Object, eventArgs As EventArgs) Handles Tool_Version.Click
        MyMessageBox.ShowBox("Build: " & BuildDate & vbLf & "Compile Date: " & CompileDate)
    End Sub

    Public Sub Archive_Click(eventSender As Object, eventArgs As EventArgs) Handles Archive.Click
        ' Any value of NoClick other than 0 blocks the tool, so the archive move cannot start
        ' while a transfer is running.
        If NoClick = 0 Then
            moveArchive.Start()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If


    End Sub

    Public Sub Explore_Temp_Folder_Click(eventSender As Object, eventArgs As EventArgs) Handles Explore_Temp_Folder.Click
        RunThis(TempFolder)

    End Sub

    Public Sub Explore_Transfer_Folder_Click(eventSender As Object, eventArgs As EventArgs) Handles Explore_Transfer_Folder.Click
        RunThis(gDirectory)

    End Sub

    Public Sub Fix_File_Permissions_Click(eventSender As Object, eventArgs As EventArgs) Handles Fix_File_Permissions.Click
        ' The path is wrapped in quotes so a folder with spaces stays one argument. For example,
        ' C:\Transfer becomes "C:\Transfer\*.*" /grant everyone:F. No result from RunThisWithArgs
        ' is checked before the confirmation below is shown.
        RunThisWithArgs("icacls.exe", """" & gDirectory & "\*.*"" /grant everyone:F")

        MyMessageBox.ShowBox("File Permissions Set")

    End Sub

    Public Sub DeleteTLGsToolStripMenuItem_Click(eventSender As Object, eventArgs As EventArgs) Handles DeleteTLGsToolStripMenuItem.Click
        DeleteFilesWithWildCard(gDirectory, "*.tlg")
        MyMessageBox.ShowBox("TLGs Deleted")
    End Sub


    Public Sub Login_Click(eventSender As Object, eventArgs As EventArgs) Handles Login.Click
        ' gUser is appended to the URL exactly as it is, with no encoding.
        OpenWebPage("https://clients.transferportal.example/ClientsAndFirms/Clients/LoginPage/" & gUser)


    End Sub

    Public Sub RestoreFromBackup_Click(eventSender As Object, eventArgs As EventArgs) Handles RestoreFromBackup.Click
        If NoClick = 0 Then
            moveBackup.Start()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If


    End Sub

    Public Sub Update_Click(eventSender As Object, eventArgs As EventArgs) Handles Update.Click
        OpenWebPage("https://clients.transferportal.example/ClientsAndFirms/Clients/UpdateTool/" & gUser)


    End Sub

    Private Sub ShowFullStatusBox(sender As Object, e As EventArgs) Handles statusBox.DoubleClick

        ' Double-clicking the status box passes all of its text to ShowAllStatusBox.
        ShowAllStatusBox.ShowBox(statusBox.Text)
    End Sub

    Private Sub SearchToolStripMenuItem_Click(sender As Object, e As EventArgs)
        searchFiles.Show()
    End Sub
    Private Sub ReconfigureToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReconfigureToolStripMenuItem.Click
        If NoClick = 0 Then
            frmSetupClient.ShowBox()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If

    End Sub

    Private Sub btnMyDocuments_Click(sender As Object, e As EventArgs) Handles btnMyDocuments.Click


    End Sub

    Private Sub btnSecureRetrieve_Click(sender As Object, e As EventArgs) Handles btnSecureRetrieve.Click
        ' Only an exactly empty string is rejected, so a password made of spaces still reaches
        ' ReceiveFiles.
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
        Else
            ClearMessageBox()
            ReceiveFiles()
        End If
    End Sub
#End Region

#Region "FIREFOX"

#End Region

#Region "EXPLORER"

    Private Sub btnOpenLeftSide_Click(sender As Object, e As EventArgs) Handles btnOpenLeftSide.Click
        Dim tnode As TreeNode
        tnode = tvMyDocuments.SelectedNode
        ' Any failure is reported in a message box, including no selected node (tnode is Nothing)
        ' and a path Process.Start cannot open.
        Try
            Dim toParse
            ' The first path segment picks the root folder. For example, "Downloads\a.pdf" maps to
            ' %USERPROFILE%\Downloads\a.pdf, while "Work\b.doc" maps to %USERPROFILE%\My
            ' Documents\Work\b.doc.
            Dim temp = Split(tnode.FullPath.ToString, "\")
            If temp(0) = "Downloads" Then
                toParse = Environment.GetEnvironmentVariable("USERPROFILE") & "\" & tnode.FullPath
            Else
                toParse = Environment.GetEnvironmentVariable("USERPROFILE") & "\" & "My Documents\" & tnode.FullPath
            End If
            ' Process.Start opens a file with its associated program or a folder in Explorer, so
            ' one call covers both kinds of node.
            Process.Start(toParse)

        Catch ex As Exception
            MyMessageBox.ShowBox("Unable to open the selected item" & vbLf & ex.Message)
        End Try

    End Sub
#End Region

    Private Sub NoComparesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NoComparesToolStripMenuItem.Click
        ' The handler only ever sets UseEmptyDir to 1, and nothing in this file sets it back.
        UseEmptyDir = 1
    End Sub
End Class
