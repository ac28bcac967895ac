' Implements the client form's transfer and support features. Three folder trees feed a Secure
' Send list, SendFiles uploads that list, and ReceiveFiles downloads waiting files into SRFolder.
' Both transfers log in through SendLogin and then test only whether strToken is non-empty. On
' their main path each transfer writes a cumulative log and a per-run "last" log in the
' application folder, sends both through AxRAClient1 while pumping messages until rsyncProcessing
' turns False, and then deletes the "last" log. tvSelected, set by the accordion buttons, picks
' the tree that btnSelect reads, and NoClick blocks several utilities while a transfer runs.
Imports System.IO
Imports LORVIROLibrary


Partial Class mainFormClient
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appends one timestamped line to ClientTool.log in the application folder using file number
    ''' 1. Any I/O error is swallowed, so logging never interrupts the caller.
    ''' </summary>
    Private Sub WriteFileLog(ByRef msg As String)
        Try
            FileOpen(1, My.Application.Info.DirectoryPath & "\ClientTool.log", OpenMode.Append)
            PrintLine(1, Now & " " & msg)
            FileClose(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Flags any path segment made only of two or more dots, after trimming spaces. For example,
    ''' "a/../b" gives the segment "..", which is empty once dots are trimmed, so the result is
    ''' True. A single "." has length 1 and passes. Both slash kinds are treated as separators.
    ''' </summary>
    Private Function HasParentSegment(ByVal relativePath As String) As Boolean
        For Each segment As String In relativePath.Split("/"c, "\"c)
            Dim trimmed As String = segment.Trim()
            If trimmed.Length > 1 AndAlso trimmed.Trim("."c).Length = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when any file in gDirectory that matches the wildcard has no same-named copy in
    ''' gDirectory\backup, or is newer than that copy by a positive DateDiff hour count. Newer by
    ''' less than that does not count.
    ''' </summary>
    Private Function NeedsCopyToBackupFolder(ByVal TheWildCard As String) As Boolean

        ' If the solo or working files are newer than the backup only=false
        '   backup only = true  do not send files
        '   backup only = false sends bacup files first

        Try
            NeedsCopyToBackupFolder = False

            ' GetFiles searches only the top folder, so the Substring below leaves a bare file
            ' name. It strips gDirectory plus one separator character, which assumes gDirectory
            ' has no trailing backslash.
            For Each oFile As String In Directory.GetFiles(gDirectory, TheWildCard)
                Dim strFile As String = oFile.Substring(gDirectory.Length + 1)
                If File.Exists(gDirectory & "\backup\" & strFile) Then
                    Dim dtSource As Date = File.GetLastWriteTime(oFile)
                    Dim dtBackup As Date = File.GetLastWriteTime(gDirectory & "\backup\" & strFile)
                    If DateDiff(DateInterval.Hour, dtBackup, dtSource) > 0 Then
                        NeedsCopyToBackupFolder = True
                    End If
                Else
                    NeedsCopyToBackupFolder = True
                End If
            Next
        Catch ex As Exception
            ' A listing or timestamp failure is treated as needing a copy rather than as up to
            ' date.
            NeedsCopyToBackupFolder = True
        End Try
    End Function

    ''' <summary>
    ''' Shows one of two messages on failure but returns nothing; the caller reads strToken instead.
    ''' </summary>
    Private Sub SendLogin(ByVal strUsername As String, ByVal strPassword As String)
        Try

            Dim objGovernance As New LORVIROLibrary.Governance

            ' If login throws, objLogin keeps its previous value and strToken stays empty. Callers
            ' decide success by checking strToken afterwards.
            strToken = ""
            objLogin = objGovernance.login(strUsername, strPassword, "client")
            strToken = objLogin.token

        Catch ex As Exception
            ' Only this exact exception message gets its own text. Every other failure, including
            ' connection errors, is reported as a bad ID or password.
            If ex.Message = "User not authorized" Then
                MyMessageBox.ShowBox("User not authorized")
            Else
                MyMessageBox.ShowBox("ID or password was not correct")
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Creates SRFolder when it is missing, so the first root node always points at an existing
    ''' folder. The tree is then rebuilt from scratch with that folder and the user's Downloads
    ''' folder as roots.
    ''' </summary>
    Private Sub tvMyDocumentsLoad()
        '   Check if base directory exists

        If Not Directory.Exists(SRFolder) Then
            GlobalFunctions.MakeFolder(SRFolder)
        End If
        tvMyDocuments.Nodes.Clear()
        tvMyDocuments.ImageList = iconList
        AddRegularFolderRootNode(tvMyDocuments, SRFolder, iconList)
        AddRegularFolderRootNode(tvMyDocuments, Environment.GetEnvironmentVariable("USERPROFILE") & "\Downloads", iconList)

    End Sub

    ''' <summary>
    ''' Rebuilds the Favorites tree from fixed desktop, Downloads and synced-folder roots, then adds
    ''' one root per line of folders.txt.
    ''' </summary>
    Private Sub tvFavoritesLoad()

        tvFavorites.Nodes.Clear()
        tvFavorites.ImageList = iconList
        AddSpecialFolderRootNode(tvFavorites, SpecialNodeFolders.DESKTOP, iconList)
        AddSpecialFolderRootNode(tvFavorites, SpecialNameNodeFolders.DOWNLOADS_UNIQUE_NAME, iconList)
        AddRegularFolderRootNode(tvFavorites, Environment.GetEnvironmentVariable("USERPROFILE") & "\Downloads", iconList)
        AddRegularFolderRootNode(tvFavorites, Environment.GetEnvironmentVariable("USERPROFILE") & "\Google Drive", iconList)
        AddRegularFolderRootNode(tvFavorites, Environment.GetEnvironmentVariable("USERPROFILE") & "\Dropbox", iconList)

        ' The bare name resolves against the current working directory, not the application
        ' folder. When the file is absent, no extra roots are added.
        If File.Exists("folders.txt") = True Then
            Dim lines = File.ReadLines("folders.txt")
            For Each line As String In lines
                AddRegularFolderRootNode(tvFavorites, line, iconList)
            Next
        End If

    End Sub

    Private Sub tvAllLoad()
        tvAll.Nodes.Clear()
        tvAll.ImageList = iconList
        AddSpecialFolderRootNode(tvAll, SpecialNodeFolders.DESKTOP, iconList)
        AddSpecialFolderRootNode(tvAll, SpecialNameNodeFolders.DOWNLOADS_UNIQUE_NAME, iconList)
        AddDriveRootNodes(tvAll, iconList)
    End Sub

    Public Sub SSInitialize()
        ' 449 and 25 are the expanded and collapsed panel heights. The accordion handlers compare
        ' against 449, so these values must stay in step with them.
        iconList.ImageSize = New Size(20, 20)
        panFavorites.Height = 449
        panAll.Height = 25

        tvSelected = "Favorites"
        ' Images are registered before any tree is loaded, so the image keys assigned while nodes
        ' are added can resolve in iconList.
        AddSpecialAndStandardFolderImages(iconList)
        tvFavoritesLoad()
        tvAllLoad()
        tvMyDocumentsLoad()
    End Sub

    Private Sub tv_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvAll.BeforeExpand, tvFavorites.BeforeExpand, tvMyDocuments.BeforeExpand
        ' True when the drive named by the node being expanded is ready; for a node without a
        ' drive path, when at least one drive is ready.
        Dim thereIsMedia As Boolean = DriveInfo.GetDrives().Where(Function(d) d.IsReady).Any(Function(d) Not e.Node.ImageKey.Contains(":\") OrElse e.Node.ImageKey.StartsWith(d.Name, StringComparison.OrdinalIgnoreCase))

        ' Normal expansion reads the folder from the node's Tag. Desktop and drive nodes reach the
        ' branches below only when their drive, or for Desktop every drive, is not ready and the key
        ' is not an existing folder.
        If Not (e.Node.ImageKey = "Desktop" OrElse e.Node.ImageKey.Contains(":\")) OrElse thereIsMedia OrElse Directory.Exists(e.Node.ImageKey) Then
            ' Add subfolders to the node specified in the args
            e.Node.Nodes.Clear()
            ' Children are cleared first, so the "Empty" placeholder added on collapse is replaced
            ' by real entries instead of being kept beside them.
            AddChildNodes(e.Node, e.Node.Tag.ToString, iconList)
        ElseIf e.Node.ImageKey = "Desktop" Then
            ' This branch merges the current user's desktop and the all-users desktop under one
            ' node, current user first.
            e.Node.Nodes.Clear()
            Dim folderCommon As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
            Dim folderCurrent As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

            AddChildNodes(e.Node, folderCurrent, iconList)
            AddChildNodes(e.Node, folderCommon, iconList)

        Else
            ' If node is a drive and media is not present, don't add child nodes
            e.Cancel = True
            MessageBox.Show("The CD or DVD drive is empty.",
                "Drive Info...", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Private Sub tv_AfterCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvAll.AfterCollapse, tvFavorites.AfterCollapse, tvMyDocuments.AfterCollapse
        ' Collapsing drops the loaded subtree and leaves one "Empty" child. The node keeps its
        ' expand glyph, and the next expansion reloads the folder fresh through tv_BeforeExpand.
        e.Node.Nodes.Clear()
        e.Node.Nodes.Add("Empty")
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Dim node As TreeNode
        ' tvSelected is kept in step by the accordion buttons, so the tree read here is the one
        ' whose panel is open. The My Documents tree is never read by this button.
        If tvSelected = "Favorites" Then
            node = tvFavorites.SelectedNode
        Else
            node = tvAll.SelectedNode
        End If
        AddTreeNodeToSecureSend(node, lvSecureSend, iconList)
    End Sub


    Private Sub btnFavorites_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFavorites.Click

        ' The Favorites and All panels act as an accordion: exactly one is tall at a time.
        ' tvSelected records which tall panel btnSelect_Click should read.
        If panFavorites.Height = 449 Then
            panFavorites.Height = 25
            btnFavorites.Image = My.Resources.expandarrow
            panAll.Height = 449
            btnAll.Image = My.Resources.collapsearrow
            tvSelected = "All"
        Else
            panFavorites.Height = 449
            btnFavorites.Image = My.Resources.collapsearrow
            panAll.Height = 25
            btnAll.Image = My.Resources.expandarrow
            tvSelected = "Favorites"
        End If

    End Sub

    Private Sub btnAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAll.Click

        ' Mirror of btnFavorites_Click: toggles the same two panels and arrows in the opposite
        ' direction.
        If panAll.Height = 449 Then
            panAll.Height = 25
            btnAll.Image = My.Resources.expandarrow
            panFavorites.Height = 449
            btnFavorites.Image = My.Resources.collapsearrow
            tvSelected = "Favorites"
        Else
            panAll.Height = 449
            btnAll.Image = My.Resources.collapsearrow
            panFavorites.Height = 25
            btnFavorites.Image = My.Resources.expandarrow
            tvSelected = "All"
        End If

    End Sub

    Private Sub ClearSecureSendFolder()
        lvSecureSend.Items.Clear()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ClearSecureSendFolder()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Try
            ' Removes each highlighted entry from the send list. Any exception during removal is
            ' swallowed.
            For Each itemSelected As ListViewItem In lvSecureSend.SelectedItems
                lvSecureSend.Items.Remove(itemSelected)
            Next
        Catch ex As Exception
        End Try
    End Sub


    Private Sub btnSecureSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSecureSend.Click
        ClearMessageBox()
        SendFiles()
    End Sub

    ''' <summary>
    ''' Uploads every list entry in four steps: log in, request one upload URL per path, refuse to
    ''' start if any source file is locked, then upload one by one. After each attempt the entry is
    ''' removed from the list, whether or not its upload succeeded.
    ''' </summary>
    Private Sub SendFiles()

        Dim sw As StreamWriter = Nothing
        Dim swShort As StreamWriter = Nothing
        Dim rtnMsg As String = ""
        Dim FilesSuccess As Integer = 0


        ' This check runs before the Try, so an empty password opens no logs and skips the Finally
        ' block.
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If

        Try

            ' Exiting here still runs Finally with the writers still Nothing. The Nothing checks
            ' there avoid a null call, and the message shown is "Upload Issue".
            If lvSecureSend.Items.Count = 0 Then
                MyMessageBox.ShowBox("Please select files to send")
                Exit Sub
            End If
            ' The logs are written in the application folder, where the sends and the delete below
            ' read them. sender.log accumulates across runs; sender.last.log is truncated each run.
            sw = File.AppendText(My.Application.Info.DirectoryPath & "\sender.log")
            swShort = File.CreateText(My.Application.Info.DirectoryPath & "\sender.last.log")
            ' Write header for both logs.
            MakeDiagsHeader()
            For Each line As String In DiagsHeader
                sw.WriteLine(line)
            Next
            sw.WriteLine("")
            For Each line As String In DiagsHeader
                swShort.WriteLine(line)
            Next
            swShort.WriteLine("")

            Cursor = Cursors.WaitCursor

            '   login to website
            '   Get token to be used for session
            sw.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " SendLogin()")
            SendLogin(gUser, password.Text)

            ' An early exit still passes through Finally. With FilesSuccess at zero it closes the
            ' already closed writers again, which StreamWriter allows, and reports zero files.
            If strToken = "" Then
                AddMessage(Message3)
                sw.Close()
                swShort.Close()
                Exit Sub
            Else
                AddMessage(Message2)
            End If

            SSProgressBar.Visible = True

            '   Creates a new SS folder by date time
            Dim strUploadFolder As String = "Secure Send " & DateTime.Now.ToString("yyyy-MM-dd hh-mm tt") & "/"

            '   Function to create a list of all files in the List view and create the array used to send files over.
            Dim strPath As New List(Of String)

            For Each item As ListViewItem In lvSecureSend.Items
                Dim strItemPath As String = item.Text
                ' Item text is sent with forward slashes. The loops below turn each returned
                ' s3path back to backslashes to find the matching list item again.
                strItemPath = strItemPath.Replace("\", "/")
                strPath.Add(strItemPath)
            Next

            '   Create object to call Secure Send Library
            '   Response will be the files that are associated with this login (Email or TaxID)
            sw.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " objDocuments.secureUploadUrls()")
            sw.WriteLine("")

            Dim objDocuments As New LORVIROLibrary.Documents
            Dim uploadFiles As List(Of uploadFilesData) = objDocuments.SS_secureUploadUrls(strToken, strPath.ToArray)

            ' Every file is checked for a lock before any upload starts. One locked file aborts
            ' the run with nothing sent.
            For Each uploadFile As uploadFilesData In uploadFiles
                Dim item As ListViewItem = FindSecureSendItem(lvSecureSend, uploadFile.s3path.Replace("/", "\"))
                If GlobalFunctions.IsFileLocked(item.Tag.ToString) Then
                    MyMessageBox.ShowBox("Please close any open documents and try again")
                    sw.Close()
                    swShort.Close()
                    Exit Sub
                End If

            Next

            swShort.WriteLine("Files sent:")

            For Each uploadFile As uploadFilesData In uploadFiles
                Dim item As ListViewItem = FindSecureSendItem(lvSecureSend, uploadFile.s3path.Replace("/", "\"))
                Try
                    '   Upload files to servers
                    sw.WriteLine("Calling objDocuments.upload() for file: " & item.Tag.ToString)
                    ' Item.Tag holds the local file path that is read for the upload. A failure is
                    ' logged to sender.log only, and the loop moves on to the next file.
                    rtnMsg = objDocuments.upload(uploadFile.s3url, item.Tag.ToString)
                    AddMessage("Uploaded: " & item.Tag.ToString)
                    sw.WriteLine(" Upload() Response: " & item.Tag.ToString)
                    swShort.WriteLine(item.Tag.ToString)
                    FilesSuccess += 1
                Catch ex As Exception
                    sw.WriteLine(ex)
                End Try
                ' Removal happens outside the inner Try, so failed uploads also leave the list.
                ' Their only record is the exception in sender.log.
                item.Remove()
                lvSecureSend.Refresh()
            Next

        Catch ex As Exception
            If sw IsNot Nothing Then sw.WriteLine(ex)
        Finally
            Cursor = Cursors.Default
            SSProgressBar.Visible = False
            ' Any successful upload, even one followed by an outer exception, leads to the
            ' notification and the log uploads. With none, the writers are closed and nothing is
            ' sent.
            If FilesSuccess > 0 Then
                sw.WriteLine("Number of Files=" & FilesSuccess)
                sw.WriteLine("")
                sw.Close()
                swShort.WriteLine("Number of Files=" & FilesSuccess)
                swShort.WriteLine("")
                swShort.Close()
                AddMessage("Upload(s) Complete")
                AddMessage("Number of Files=" & FilesSuccess)

                ' Notify the appropriate firm or client that files are available
                Dim objDocuments As New LORVIROLibrary.Documents
                objDocuments.SS_sendRasNotification(gUser)
                ' Each SendFile is followed by a DoEvents loop that ends only when a handler run
                ' during message pumping sets rsyncProcessing back to False. This is why the two
                ' logs go up one after the other.
                AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\sender.log")
                rsyncProcessing = True
                Do While rsyncProcessing = True
                    Application.DoEvents()
                Loop
                AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\sender.last.log")
                rsyncProcessing = True
                Do While rsyncProcessing = True
                    Application.DoEvents()
                Loop
                ' The per-run log is deleted only after its upload wait has finished.
                File.Delete(My.Application.Info.DirectoryPath & "\sender.last.log")
            Else
                If sw IsNot Nothing Then sw.Close()
                If swShort IsNot Nothing Then swShort.Close()
                AddMessage("Upload Issue")
                AddMessage("Number of Files=0")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Downloads every queued file into SRFolder, deleting each remote copy right after its own
    ''' download. The queue is cleared only when no file failed. Both log writers are opened before
    ''' the Try, so an error while opening them escapes this method.
    ''' </summary>
    Private Sub ReceiveFiles()
        Dim sw As StreamWriter = File.AppendText(My.Application.Info.DirectoryPath & "\receiver.SR.log")
        Dim swShort As StreamWriter = File.CreateText(My.Application.Info.DirectoryPath & "\receiver.SR.last.log")
        Dim rtnMsg As String = ""

        Dim UniqueId As String = gUser

        MakeDiagsHeader()

        ' Write header for both logs.

        For Each line As String In DiagsHeader
            sw.WriteLine(line)
        Next
        sw.WriteLine("RAS Secure Documents Folder: " & SRFolder)
        sw.WriteLine("")

        For Each line As String In DiagsHeader
            swShort.WriteLine(line)
        Next
        swShort.WriteLine("RAS Secure Documents Folder: " & SRFolder)
        swShort.WriteLine("")
        sw.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " objDocuments.secureDownloadUrls()")
        sw.WriteLine("")

        Dim objDocuments As New LORVIROLibrary.Documents

        Try
            '   Get Login credentials
            SendLogin(gUser, password.Text)

            If strToken = "" Then
                AddMessage(Message3)
                sw.Close()
                swShort.Close()
            Else

                ' A False reply ends the run before any file list is requested.
                Dim IsReady As Boolean = objDocuments.SR_IsIDReady(strToken)

                If IsReady = False Then
                    AddMessage("Data not ready")
                    sw.WriteLine("Data not ready")
                    sw.Close()
                    swShort.Close()

                Else
                    '   Get files to be sent to Client Portal
                    Dim response As List(Of downloadFilesData) = objDocuments.SR_secureDownloadUrls(strToken, UniqueId)

                    If response.Count > 0 Then
                        Dim downloadFailed As Boolean = False
                        swShort.WriteLine("Files retrieved:")
                        For Each downloadFile As downloadFilesData In response
                            Try
                                ' Entries with an empty file name are skipped silently and do not
                                ' count as failures.
                                If downloadFile.s3file <> "" Then
                                    ' The combined remote path is rejected before any folder is
                                    ' created, so a segment such as ".." can never place a file
                                    ' outside SRFolder.
                                    If HasParentSegment(downloadFile.s3path & "/" & downloadFile.s3file) Then
                                        Throw New IOException("Invalid download path: " & downloadFile.s3path & downloadFile.s3file)
                                    End If
                                    ' The paths are joined by plain concatenation, so s3path must
                                    ' supply the separators. For example, SRFolder "C:\SR" with
                                    ' s3path "/a/" gives "C:\SR\a\", and the file "f.pdf" lands at
                                    ' "C:\SR\a\f.pdf".
                                    Dim strDestinationPath As String = SRFolder & downloadFile.s3path.Replace("/", "\")
                                    Directory.CreateDirectory(strDestinationPath)
                                    ' This function will download files one at a time from AWS as in v2
                                    objDocuments.download(downloadFile.s3url, strDestinationPath & downloadFile.s3file)
                                    '   Once downloaded, the file will be deleted from S3
                                    objDocuments.SR_deleteFile(strToken, UniqueId, downloadFile)
                                    AddMessage("Downloaded: " & strDestinationPath & downloadFile.s3file)
                                    sw.WriteLine("Downloaded: " & strDestinationPath & downloadFile.s3file)
                                    swShort.WriteLine(strDestinationPath & downloadFile.s3file)
                                    Refresh()
                                End If
                            Catch ex As Exception
                                sw.WriteLine(ex)
                                ' The delete call comes after the download, so a failed download
                                ' keeps its remote file. The flag then keeps the queue from being
                                ' cleared.
                                downloadFailed = True
                            End Try

                        Next
                        sw.WriteLine("")
                        sw.Close()
                        swShort.WriteLine("")
                        swShort.Close()
                        ' Reloading the My Documents tree shows the newly downloaded folders.
                        tvMyDocumentsLoad()

                        AddMessage("Download(s) complete.")

                        '   Tell SS to remove the Q because the files are successfully downloaded
                        If Not downloadFailed Then objDocuments.SR_DeleteFromQ(strToken, UniqueId)

                        ' This runs even when some downloads failed. Each log upload waits on
                        ' rsyncProcessing the same way SendFiles does.
                        AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\receiver.SR.log")
                        rsyncProcessing = True
                        Do While rsyncProcessing = True
                            Application.DoEvents()
                        Loop

                        AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\receiver.SR.last.log")
                        rsyncProcessing = True
                        Do While rsyncProcessing = True
                            Application.DoEvents()
                        Loop
                        File.Delete(My.Application.Info.DirectoryPath & "\receiver.SR.last.log")

                    Else

                        sw.Close()
                        swShort.Close()
                        AddMessage("No files to receive." & vbCrLf)

                    End If

                End If

            End If

        Finally
            ' Every branch above has already closed the writers. Closing them again here is
            ' harmless, and it covers exceptions thrown midway.
            sw.Close()
            swShort.Close()
        End Try

    End Sub

    Private Sub tv_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvMyDocuments.DoubleClick, tvFavorites.DoubleClick, tvAll.DoubleClick

        Try

            Dim tv As TreeView = TryCast(sender, TreeView)

            ' Level > 0 excludes root nodes, and File.Exists excludes folders, so only files are
            ' added. Because And evaluates both sides, a missing selection throws, and the Catch
            ' swallows it.
            If tv.SelectedNode.Level > 0 And File.Exists(tv.SelectedNode.Tag.ToString) Then
                AddTreeNodeToSecureSend(tv.SelectedNode, lvSecureSend, iconList)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnTransferReview_Click(sender As System.Object, e As System.EventArgs) Handles btnTransferReview.Click
        SRD()
    End Sub

    Private Sub btnTransferMyData_Click(sender As System.Object, e As System.EventArgs) Handles btnTransferMyData.Click

        ' Only the value 1 blocks here, while the handlers below block on any nonzero NoClick.
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If

        moveStorage.Start()
    End Sub

    Private Sub btnTransferWorking_Click(sender As System.Object, e As System.EventArgs) Handles btnTransferWorking.Click
        SWD()
    End Sub

    Private Sub btnTransferRetrieve_Click(sender As System.Object, e As System.EventArgs) Handles btnTransferRetrieve.Click
        RWD()
    End Sub

    Private Sub btnDesktopSelrono_Click(sender As Object, e As EventArgs) Handles btnDesktopSelrono.DoubleClick, btnDesktopSelrono.Click
        Try
            Dim proc1 As Process()
            proc1 = Process.GetProcessesByName("SelronoSOS")
            ' Launches only when no SelronoSOS process exists, since both Click and DoubleClick
            ' fire this handler.
            If proc1.Length = 0 Then
                ' The current user is passed inside a quoted note argument.
                GlobalFunctions.RunThisWithArgs("SelronoSOS.exe", "/s /i note='" & gUser & "'")
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnDesktopNetviewer_Click(sender As System.Object, e As System.EventArgs) Handles btnDesktopNetviewer.Click
        ' The client ID argument is gUser appended directly to the switch.
        GlobalFunctions.RunThisWithArgs("nvClient.exe", "/eist:clientid:" & gUser)
    End Sub

    Private Sub btnInstallSplashPrinter_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles btnInstallSplashPrinter.Click
        GlobalFunctions.RunThis("STPrinter.exe")
    End Sub

    Private Sub btnSupportTicket_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportTicket.Click
        ' The user ID is appended as the last segment of the support page address.
        GlobalFunctions.OpenWebPage("https://clients.provider.example/ClientsAndFirms/Clients/OpenTicket/" & gUser)
    End Sub

    Private Sub btnSupportDiagsLogs_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportDiagsLogs.Click
        Try
            If File.Exists(My.Application.Info.DirectoryPath & "\ClientTool.log") Then
                ' Here the flag is set before SendFile, and each log is sent only if it exists.
                ' The wait runs the same way as in the transfers.
                rsyncProcessing = True
                AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\ClientTool.log")
                Do While rsyncProcessing = True
                    Application.DoEvents()
                Loop
            End If

            If File.Exists(My.Application.Info.DirectoryPath & "\sender.log") Then
                rsyncProcessing = True
                AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\sender.log")
                Do While rsyncProcessing = True
                    Application.DoEvents()
                Loop
            End If

            PutInfoTxt("senddiags.txt")

            MyMessageBox.ShowBox("Diags and logs have been sent")

        Catch ex As Exception
            ' The flag is reset on failure so it is not left True for later waits.
            rsyncProcessing = False
        End Try

    End Sub

    Private Sub btnSupportTransferPort_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportTransferPort.Click
        ' Each connectivity button passes a host and a port number as strings to TestPort and only
        ' reports the Boolean result.
        If GlobalFunctions.TestPort("rsync.provider.example", "9000") Then
            MyMessageBox.ShowBox("Connectivity to Transfer service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Transfer service FAILED contact support")
        End If
    End Sub

    Private Sub btnSupportHostingPort_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportHostingPort.Click
        If GlobalFunctions.TestPort("hosting2.provider.example", "443") Then
            MyMessageBox.ShowBox("Connectivity to Hosting service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Hosting service FAILED contact support")
        End If
    End Sub

    Private Sub btnSupportSecureSendPort_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportSecureSendPort.Click
        If GlobalFunctions.TestPort("ssapi.provider.example", "443") Then
            MyMessageBox.ShowBox("Connectivity to Secure Send service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Secure Send service FAILED contact support")
        End If
    End Sub

    Private Sub btnSupportSpeedTest_Click(sender As System.Object, e As System.EventArgs) Handles btnSupportSpeedTest.Click
        GlobalFunctions.OpenWebPage("https://www.speedtest.net")
    End Sub

    Public Sub Reconfigure_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnReconfigure.Click
        ' Configuration, file selection and archiving open only while NoClick is zero.
        If NoClick = 0 Then
            frmSetupClient.ShowBox()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If
    End Sub

    Public Sub Select_Renamed_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Select_Renamed.Click
        If NoClick = 0 Then
            selectFiles.Show()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If
    End Sub

    Public Sub Storage_to_Archive_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles Storage_to_Archive.Click
        If NoClick = 0 Then
            moveStorageToArchive.Start()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If
    End Sub
End Class
