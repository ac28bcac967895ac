' Runs the firm side of the transfer screen. It logs and shows sync-client progress, pulls a
' client's uploaded documents from the document service, and manages the folder trees and the
' secure-send list. The shared flag rsyncProcessing links the parts: each SendFile call sets it
' and then spins on DoEvents, and only the Progress handler clears it, on stateComplete. SS_Login
' must run first because it stores strToken, which RefreshClients and ReceiveFiles pass on every
' service call. The client combo holds "ras_name - org_name" entries behind a placeholder at index
' 0, and ReceiveFiles splits that text back into the client ID.
Imports System.Text.RegularExpressions
Imports System.IO
Imports LORVIROLibrary
Imports SyncClientLib
Imports Newtonsoft.Json
Imports System.Environment

Partial Class mainFormFirm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Builds a diagnostics text file in the tool folder, sends it through AxRAClient1, waits for
    ''' the transfer to finish and then deletes the file. Any exception is swallowed, so a failed
    ''' write or send ends the method with no message.
    ''' </summary>
    Private Sub PutFirmInfoTxt(ByRef TextName As String)
        Try
            Dim strTextFile As String = My.Application.Info.DirectoryPath & "\" & TextName
            Using txtFile As StreamWriter = File.CreateText(strTextFile)
                ' Called before DiagsHeader is read, and the loop below copies DiagsHeader line by
                ' line as the file header.
                MakeDiagsHeader()
                For Each line As String In DiagsHeader
                    txtFile.WriteLine(line)
                Next
                txtFile.WriteLine("")
                ' Each user folder is the matching base folder plus "\" and gUser, the same paths
                ' that PutFolderInfo reports below.
                txtFile.WriteLine("Backup Folder: " & gBackupDirectory & "\" & gUser)
                txtFile.WriteLine("Review Folder: " & gReviewDirectory & "\" & gUser)
                txtFile.WriteLine("Work Folder: " & gDirectory & "\" & gUser)
                txtFile.WriteLine("Tool Folder: " & My.Application.Info.DirectoryPath)
                txtFile.WriteLine("Port Up: " & gPortNumberUp)
                txtFile.WriteLine("Port Down: " & gPortNumberDown)
                txtFile.WriteLine()
                txtFile.WriteLine("Available space on Transfer Folder Drive: " & GetAvailableDriveSpace(gDirectory))
                txtFile.WriteLine("Available space on Tool Folder Drive: " & GetAvailableDriveSpace(My.Application.Info.DirectoryPath))
                txtFile.WriteLine()
                ' The folder sections are written into the same open writer, so they must stay
                ' inside the Using block, before the file is closed.
                PutFolderInfo(gDirectory & "\" & gUser, "Working Folder", txtFile)
                PutFolderInfo(gReviewDirectory & "\" & gUser, "Review Folder", txtFile)
                PutFolderInfo(gBackupDirectory & "\" & gUser & "\fromclient", "FromClient Backup Folder", txtFile)
                PutFolderInfo(gBackupDirectory & "\" & gUser & "\toclient", "ToClient Backup Folder", txtFile)
                PutFolderInfo(gBackupDirectory & "\" & gUser & "\fromoffice", "FromOffice Backup Folder", txtFile)
                PutFolderInfo(gBackupDirectory & "\" & gUser & "\tooffice", "ToOffice Backup Folder", txtFile)
            End Using
            ' The send happens after End Using, so the file is closed and its contents are on disk
            ' before the sync client reads it.
            AxRAClient1.SendFile((My.Application.Info.DirectoryPath & "\" & TextName))
            rsyncProcessing = True
            ' Pumping messages lets the Progress handler run; the loop ends only when that handler
            ' sees stateComplete and clears the flag.
            Do While rsyncProcessing
                System.Windows.Forms.Application.DoEvents()
            Loop
            ' Deleted only after the wait loop exits, so the file stays on disk for the whole
            ' transfer.
            File.Delete((My.Application.Info.DirectoryPath & "\" & TextName))
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns each sync-client progress event into a log line, progress-bar updates and failure
    ''' flags, and ends the send wait loops when the state is Complete.
    ''' </summary>
    Private Sub AxRAClient1_Progress(sender As Object, e As AxSyncClientLib._IRAClientEvents_ProgressEvent) Handles AxRAClient1.Progress
        Dim progressState As String

        Select Case e.state
            Case SyncClientLib.State.stateComplete
                progressState = "Complete"
            Case SyncClientLib.State.stateError
                progressState = "Error"
            Case SyncClientLib.State.stateGenerating
                progressState = "Generating"
            Case SyncClientLib.State.stateReceiving
                progressState = "Receiving"
            Case SyncClientLib.State.stateSendingCopy
                progressState = "SendingCopy"
            Case SyncClientLib.State.stateSendingUpdates
                progressState = "SendingUpdates"
            Case SyncClientLib.State.stateStart
                progressState = "Start"
            Case SyncClientLib.State.stateUpdatesSent
                progressState = "UpdatesSent"
            Case SyncClientLib.State.stateWarning
                progressState = "Warning"
            Case Else
                progressState = "Unknown state: " & e.state.ToString
        End Select
        Dim msg As String
        ' SendingCopy events update the file bar below but get no log line. Every other state logs
        ' "(State) File: name Message: text Bytes: n", preceded by the time.
        If progressState = "SendingCopy" Then
            'don't need to see all of these
        Else
            msg = DateTime.Now.ToString & " (" & progressState & ") File: " & e.filename & " Message: " & e.progressMessage & " Bytes: " & e.bytesTransferred.ToString
            ' WriteFileLog adds its own timestamp in front, so each logged line carries two times.
            WriteFileLog((msg))
        End If

        ' A Complete event logs a separator and then an empty message, which still gets the
        ' timestamp prefix from WriteFileLog.
        If e.state = SyncClientLib.State.stateComplete Then
            msg = "--------------- END ---------------"
            WriteFileLog((msg))
            msg = ""
            WriteFileLog((msg))
        End If

        If e.state = SyncClientLib.State.stateGenerating Then
            ' During Generating, totalBytes is treated as the file count, as the message below
            ' shows. It becomes TotalProgressBar.Maximum, which the UpdatesSent branch then steps
            ' by one per file. A zero count leaves the old Maximum in place.
            If e.totalBytes > 0 Then
                TotalProgressBar.Maximum = e.totalBytes
                bWroteFile = False
            End If
            AddMessage("Total number of files = " & e.totalBytes)
            AddMessage(Message2)
        ElseIf e.state = SyncClientLib.State.stateSendingCopy Then
            If e.totalBytes > 0 Then
                ' "/" is floating-point division and the assignment rounds to an Integer; for
                ' example, 256 of 1024 bytes gives 25, and 1 of 3 gives 33. The totalBytes check
                ' avoids dividing by zero.
                FileProgressBar.Value = (e.bytesTransferred / e.totalBytes) * 100
            End If
            If Not bWroteFile Then
                bWroteFile = True
            End If
        ElseIf e.state = SyncClientLib.State.stateUpdatesSent Then
            ' One step per finished file. The Value has to stay within the Maximum set during
            ' Generating, or the ProgressBar rejects it.
            TotalProgressBar.Value = TotalProgressBar.Value + 1
            FileProgressBar.Value = 100
            bWroteFile = False
            ' A successful file clears all three failure flags, so they describe only errors after
            ' the last file that went through.
            BadPasswordOrLogin = 0
            TransferDisconnected = 0
            VerifyClosed = 0
        ElseIf e.state = SyncClientLib.State.stateReceiving Then
            If e.totalBytes > 0 Then
                FileProgressBar.Value = (e.bytesTransferred / e.totalBytes) * 100
            End If
            If Not bWroteFile Then
                bWroteFile = True
            End If
        ElseIf e.state = SyncClientLib.State.stateError Then
            ' Errors are sorted by message text. The credential message must match exactly, while
            ' the others match on a substring, because InStr returns 0 only when the text is
            ' absent.
            rsyncError = True
            If e.progressMessage = "The Username and/or Password is invalid." Then
                BadPasswordOrLogin = 1
            End If
            If InStr(e.progressMessage, "Connect method failed") > 0 Or InStr(e.progressMessage, "The connection has been dropped") > 0 Or InStr(e.progressMessage, "The socket is not connected") > 0 Then
                TransferDisconnected = 1
            End If
            If InStr(e.progressMessage, "Error receiving file checksums. The virtual circuit was reset") > 0 Then
                TransferDisconnected = 1
            End If
            If InStr(e.progressMessage, "Unable to open file for checksum creation") > 0 Then
                VerifyClosed = 1
            End If
            If InStr(e.progressMessage, "Error opening file for reading") > 0 Then
                VerifyClosed = 1
            End If
        ElseIf e.state = SyncClientLib.State.stateComplete Then
            ' Clearing rsyncProcessing here is what releases every DoEvents wait loop in this
            ' class.
            TotalProgressBar.Value = 0
            FileProgressBar.Value = 0
            rsyncProcessing = False
        End If
    End Sub
    ''' <summary>
    ''' Uses the legacy file number 1 in append mode, which creates FirmTool.log if it is missing.
    ''' If number 1 is already open, FileOpen throws and the message is dropped without notice.
    ''' </summary>
    Private Sub WriteFileLog(ByRef msg As String)
        'Writes a string to a user log file.
        Try
            FileOpen(1, My.Application.Info.DirectoryPath & "\FirmTool.log", OpenMode.Append)
            PrintLine(1, CStr(Now()) & " " & msg)
            FileClose(1)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub btnExplorer_Click(sender As Object, e As System.EventArgs)
        ' The documents folder is passed to MakeFolder before RunThis opens that same path.
        MakeFolder(RASFolder & "\documents\")
        RunThis(RASFolder & "\documents\")
    End Sub

    ''' <summary>
    ''' Logs in with the stored credentials under the "firm" role and keeps the returned token for
    ''' later service calls. It then fills the client combo and the secure-retrieve list. Any
    ''' failure shows only the exception message.
    ''' </summary>
    Private Sub SS_Login()
        Try
            Dim objGovernance As New Governance
            objLogin = objGovernance.login(_strUsername, _strPassword, "firm")

            strToken = objLogin.token
            ' The flag is set before the combo is filled, so it stays True even if a later step in
            ' this Try throws.
            SS_LoggedIn = True
            cboClients.Items.Clear()

            If objLogin.client_uploads.Count = 0 Then
                cboClients.Items.Add("No Pending Clients")
            Else
                cboClients.Items.Add("Select a Pending Client ...")
                For Each client As clientData In objLogin.client_uploads
                    cboClients.Items.Add(client.ras_name & " - " & client.org_name)
                Next
            End If
            ' Index 0 is always a placeholder, which btnDownload_Click refuses to act on.
            cboClients.SelectedIndex = 0

            ' Root under which ReceiveFiles creates one folder per client.
            strDownloadFolder = RASFolder & "\documents"

            FillSRClientList()

        Catch objExcept As Exception
            MyMessageBox.ShowBox(objExcept.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the combo from a fresh queue query, using the same placeholder-plus-"ras_name -
    ''' org_name" layout as SS_Login.
    ''' </summary>
    Private Sub RefreshClients()
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim objDocuments As New Documents
            Dim clients As clientRefreshData

            clients = objDocuments.SS_clientsUploadsRefresh(strToken)

            cboClients.Items.Clear()

            If clients.client_uploads.Count = 0 Then
                cboClients.Items.Add("No Pending Clients")
            Else
                cboClients.Items.Add("Select a Pending Client ...")
                For Each client As clientData In clients.client_uploads
                    cboClients.Items.Add(client.ras_name & " - " & client.org_name)
                Next
            End If
            cboClients.SelectedIndex = 0
        Catch ex As Exception
            MyMessageBox.ShowBox(ex.Message)
        End Try
        ' Sits outside the Try, so the wait cursor is reset after both success and failure.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As System.EventArgs) Handles btnRefresh.Click
        If SS_LoggedIn Then
            RefreshClients()
        End If
    End Sub

    ''' <summary>
    ''' Downloads every queued file for the selected client, deletes each one from the service after
    ''' it downloads, and logs the results. The queue entry is removed only if no file failed. Both
    ''' logs are then sent through the sync client under the client ID.
    ''' </summary>
    Private Sub ReceiveFiles()
        ' receiver.log is appended to and grows across runs, while receiver.last.log is truncated
        ' each run. Only the last log is deleted at the end.
        Dim receivesLog As StreamWriter = File.AppendText(My.Application.Info.DirectoryPath & "\" & "receiver.log")
        Dim receivesLastLog As StreamWriter = File.CreateText(My.Application.Info.DirectoryPath & "\" & "receiver.last.log")
        Dim strFolder As String = ""
        ' Takes the text before the first " - ", so "1234 - Some Org" gives client ID "1234".
        Dim strClientID As String = Regex.Split(cboClients.SelectedItem.ToString, " - ").First
        MakeDiagsHeader()
        For Each line As String In DiagsHeader
            receivesLog.WriteLine(line)
        Next
        receivesLog.WriteLine("")
        receivesLog.WriteLine("ID: " & SRusername & "")
        receivesLog.WriteLine("")
        For Each line As String In DiagsHeader
            receivesLastLog.WriteLine(line)
        Next
        receivesLastLog.WriteLine("")
        receivesLastLog.WriteLine("ID: " & SRusername & "")
        receivesLastLog.WriteLine("")
        receivesLog.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " " & "objDocuments.secureDownloadUrls()")
        receivesLog.WriteLine("")

        Dim objDocuments As New Documents

        Dim downloads As List(Of downloadFilesData)
        Try
            ' If the URL request throws, both writers are closed before the exception is rethrown,
            ' so neither log stays locked.
            downloads = objDocuments.SS_secureDownloadUrls(strToken, strClientID)
        Catch
            receivesLog.Close()
            receivesLastLog.Close()
            Throw
        End Try

        If downloads.Count > 0 Then
            Dim downloadFailed As Boolean = False
            receivesLastLog.WriteLine("Files retrieved:")
            For Each download As downloadFilesData In downloads
                Try
                    ' Entries with an empty s3file are skipped and leave no log line.
                    If (download.s3file <> "") Then
                        ' The folder name comes from the whole combo text, not just the ID, so the
                        ' ID and the organisation name both shape the path.
                        Dim strClientFolder As String = strDownloadFolder & "\" & GlobalFunctions.SafeFolderName(cboClients.SelectedItem.ToString)
                        ' s3path is appended as-is with "/" turned into "\". For example, "/tax/"
                        ' gives client folder + "\tax\", and the file name is appended straight
                        ' after it, so s3path needs its own separators.
                        Dim strDirectory As String = strClientFolder & download.s3path.Replace("/", "\")
                        ' Both the directory and the final file path must resolve inside the
                        ' client folder. A path such as "/../" resolves above it, and the
                        ' IOException is caught below, where the file counts as a failure.
                        If Not IsInsideFolder(strClientFolder, strDirectory) OrElse Not IsInsideFolder(strClientFolder, strDirectory & download.s3file) Then
                            Throw New IOException("Download path is outside the client folder: " & download.s3path & download.s3file)
                        End If
                        System.IO.Directory.CreateDirectory(strDirectory)
                        ' The service copy is deleted only after the download returns. If the
                        ' download throws, the delete is skipped and the file stays queued on the
                        ' service.
                        objDocuments.download(download.s3url, strDirectory & download.s3file)

                        objDocuments.SS_deleteFile(strToken, strClientID, download)

                        AddMessage("Downloaded: " & strDirectory & download.s3file)
                        receivesLog.WriteLine("Downloaded: " & strDirectory & download.s3file)
                        receivesLastLog.WriteLine(strDirectory & download.s3file)
                        Me.Refresh()
                    End If
                Catch ex As Exception
                    receivesLog.WriteLine(ex)
                    receivesLastLog.WriteLine(ex)
                    ' One failed file does not stop the loop, but it prevents the queue entry from
                    ' being cleared afterwards.
                    downloadFailed = True
                End Try
            Next
            receivesLog.WriteLine("")
            receivesLog.Close()
            receivesLastLog.WriteLine("")
            receivesLastLog.Close()
            AddMessage("Download(s) complete.")
            If Not downloadFailed Then objDocuments.SS_DeleteFromQ(strToken, strClientID)
            ' The combo entry is removed even when some files failed, and the selection goes back
            ' to the placeholder.
            cboClients.Items.Remove(cboClients.SelectedItem)
            cboClients.SelectedIndex = 0

            ' The sync client's username is switched to the client ID for both log sends and is
            ' not set back afterwards.
            AxRAClient1.Username = strClientID
            ' Both writers were closed above, so the sent files are complete. Each send waits on
            ' rsyncProcessing before the next one starts.
            AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\" & "receiver.log")
            rsyncProcessing = True
            Do While rsyncProcessing
                System.Windows.Forms.Application.DoEvents()
            Loop

            AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\" & "receiver.last.log")
            rsyncProcessing = True
            Do While rsyncProcessing
                System.Windows.Forms.Application.DoEvents()
            Loop


            File.Delete(My.Application.Info.DirectoryPath & "\" & "receiver.last.log")
        Else
            ' With nothing to download, both logs are closed after receiving only the header and
            ' ID lines, and nothing is sent.
            receivesLog.Close()
            receivesLastLog.Close()
            AddMessage("No files to receive." & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Checks whether targetPath is basePath itself or lies below it. Both paths are fully resolved
    ''' and stripped of trailing separators, and the check ignores case. A match needs a separator
    ''' after the base, so "C:\dl\acme2\x" is not inside "C:\dl\acme". GetFullPath throws on
    ''' malformed paths.
    ''' </summary>
    Private Shared Function IsInsideFolder(basePath As String, targetPath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim targetFull As String = Path.GetFullPath(targetPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return String.Equals(targetFull, baseFull, StringComparison.OrdinalIgnoreCase) OrElse
            targetFull.StartsWith(baseFull & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub btnDownload_Click(sender As Object, e As System.EventArgs) Handles btnDownload.Click
        ' Rejects both placeholder texts and an empty combo before starting a download.
        If (Not cboClients.Text = "Select a Pending Client ...") And (Not cboClients.Text = "No Pending Clients") And (cboClients.Items.Count > 0) Then
            ClearMessageBox()
            ReceiveFiles()

        Else
            MyMessageBox.ShowBox("Select a client from the drop down menu")
        End If
    End Sub

    ''' <summary>
    ''' Fills the favorites tree with Desktop, Computer, three user-profile folders and then one
    ''' root per line of folders.txt. That file name is relative, so it resolves against the current
    ''' working directory, and each line is added as written.
    ''' </summary>
    Private Sub tvFavoritesLoad()
        Dim strFavorite As String
        tvFavorites.Nodes.Clear()
        tvFavorites.ImageList = iconList
        AddSpecialFolderRootNode(tvFavorites, SpecialNodeFolders.Desktop, iconList)
        AddSpecialFolderRootNode(tvFavorites, SpecialNodeFolders.MyComputer, iconList)
        AddRegularFolderRootNode(tvFavorites, (GetEnvironmentVariable("USERPROFILE") & "\Downloads"), iconList)
        AddRegularFolderRootNode(tvFavorites, (GetEnvironmentVariable("USERPROFILE") & "\Google Drive"), iconList)
        AddRegularFolderRootNode(tvFavorites, (GetEnvironmentVariable("USERPROFILE") & "\Dropbox"), iconList)
        If System.IO.File.Exists("folders.txt") = True Then
            Dim lines = System.IO.File.ReadLines("folders.txt")
            For Each line In lines
                strFavorite = line
                AddRegularFolderRootNode(tvFavorites, strFavorite, iconList)
            Next
        End If
    End Sub
    Private Sub tvAllLoad()
        tvAll.Nodes.Clear()
        tvAll.ImageList = iconList
        AddSpecialFolderRootNode(tvAll, SpecialNodeFolders.Desktop, iconList)
        AddSpecialFolderRootNode(tvAll, SpecialNodeFolders.MyComputer, iconList)
        AddDriveRootNodes(tvAll, iconList)
    End Sub
    ''' <summary>
    ''' The folder images must be registered in iconList before either tree loads. Heights 449 and
    ''' 25 are the expanded and collapsed panel sizes, which the two toggle buttons swap, and
    ''' tvSelected names the panel that starts expanded.
    ''' </summary>
    Public Sub SSInitialize()
        'setup treeviews and listview

        iconList.ImageSize = New Size(width:=20, height:=20)
        panFavorites.Height = 449
        panAll.Height = 25
        tvSelected = "Favorites"

        Call AddSpecialAndStandardFolderImages(iconList)

        tvFavoritesLoad()
        tvAllLoad()

    End Sub
    Private Sub tv_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvAll.BeforeExpand, tvFavorites.BeforeExpand
        ' Get the node being expanded. '
        Dim DrivesAvailable = From d In DriveInfo.GetDrives() Where (d.IsReady)
        ' True when the node's own drive reports ready; for nodes without a drive path, when at
        ' least one drive reports ready. Any yields False when no drive is ready.
        Dim AnyDrivesAvailable As Boolean = DrivesAvailable.Any(Function(d) Not e.Node.ImageKey.Contains(":\") OrElse e.Node.ImageKey.StartsWith(d.Name, StringComparison.OrdinalIgnoreCase))
        ' Node children load lazily on each expand, from the path in Tag. This branch covers
        ' Desktop or drive-path nodes when no matching drive is ready and the path does not exist.
        ' Desktop is rebuilt from both the user and the common desktop folders, while any other
        ' node is cancelled with a message.
        If (e.Node.ImageKey = "Desktop" OrElse e.Node.ImageKey.Contains(":\")) AndAlso Not AnyDrivesAvailable AndAlso Not Directory.Exists(e.Node.ImageKey) Then
            If e.Node.ImageKey = "Desktop" Then
                e.Node.Nodes.Clear()
                AddChildNodes(e.Node, Environment.GetFolderPath(Environment.SpecialFolder.Desktop), iconList)
                AddChildNodes(e.Node, Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), iconList)
            Else
                e.Cancel = True
                MessageBox.Show("The CD or DVD drive is empty.", "Drive Info...",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            ' Clearing first removes the "Empty" placeholder that the collapse handler leaves
            ' behind.
            e.Node.Nodes.Clear()
            AddChildNodes(e.Node, e.Node.Tag.ToString, iconList)
        End If

    End Sub
    ''' <summary>
    ''' The placeholder child keeps the expand glyph on the node, so BeforeExpand fires again and
    ''' reloads the contents.
    ''' </summary>
    Private Sub tv_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvAll.AfterCollapse, tvFavorites.AfterCollapse
        'Empty the subtree of the collapsed node to save memory.
        e.Node.Nodes.Clear()
        'Put a placeholder in the collapsed node.
        e.Node.Nodes.Add("Empty")
    End Sub
    ''' <summary>
    ''' Mirrors btnAll_Click: one panel is set to 449 and the other to 25, and tvSelected follows
    ''' the expanded one.
    ''' </summary>
    Private Sub btnFavorites_Click(sender As Object, e As EventArgs) Handles btnFavorites.Click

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
    ''' <summary>
    ''' The inverse of btnFavorites_Click, keeping the same pairing of heights, arrow images and
    ''' tvSelected.
    ''' </summary>
    Private Sub btnAll_Click(sender As Object, e As EventArgs) Handles btnAll.Click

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
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ClearSecureSendFolder()
    End Sub
    ''' <summary>
    ''' Removes the selected items from the send list; any exception is ignored.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            For Each itm As ListViewItem In lvSecureSend.SelectedItems
                lvSecureSend.Items.Remove(itm)
            Next
        Catch ex As Exception
        End Try

    End Sub
    Private Sub tv_DoubleClick(sender As Object, e As EventArgs) Handles tvAll.DoubleClick, tvFavorites.DoubleClick
        Try
            Dim tv As TreeView = TryCast(sender, TreeView)
            ' Only non-root nodes whose Tag names an existing file are added to the send list, so
            ' folders and root entries do nothing. Errors such as a missing selection are ignored.
            If tv.SelectedNode.Level > 0 And System.IO.File.Exists(tv.SelectedNode.Tag.ToString) Then
                AddTreeNodeToSecureSend(tv.SelectedNode, lvSecureSend, iconList)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Checks the ID, the password and the busy flag in that order. It stores gUser with leading
    ''' zeros removed, runs FirmFROM to completion, and then clears the credentials and refreshes
    ''' the retrieve list.
    ''' </summary>
    Private Sub btnTransferRetrieveData_Click(sender As Object, e As EventArgs) Handles btnTransferRetrieveData.Click
        If username.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client ID")
            Exit Sub
        End If
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client password")
            Exit Sub
        End If
        ' NoClick guards against re-entry, because the DoEvents wait loops in this class let
        ' button clicks run while a transfer is waiting.
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If
        ClearMessageBox()
        gUser = RemoveLeadingZeros(username.Text)
        gPassword = password.Text
        NoClick = 1
        FirmFROM()
        username.Text = ""
        password.Text = ""
        NoClick = 0
        RefreshcbRetrieves()
    End Sub
    Private Sub btnTransferExploreFolders_Click(sender As Object, e As EventArgs) Handles btnTransferExploreFolders.Click
        RunThis(RASFolder)
    End Sub

    ''' <summary>
    ''' Same flow as the retrieve button, but it runs FirmTO and refreshes the send list afterwards.
    ''' </summary>
    Private Sub btnTransferSendToClient_Click(sender As Object, e As EventArgs) Handles btnTransferSendToClient.Click
        If username.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client ID")
            Exit Sub
        End If
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client password")
            Exit Sub
        End If
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If
        ClearMessageBox()
        gUser = RemoveLeadingZeros(username.Text)
        gPassword = password.Text
        NoClick = 1
        FirmTO()
        username.Text = ""
        password.Text = ""
        NoClick = 0
        RefreshcbSends()
    End Sub

    Private Sub btnTransferSendToOffice_Click(sender As Object, e As EventArgs) Handles btnTransferSendToOffice.Click
        If username.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client ID")
            Exit Sub
        End If
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a client password")
            Exit Sub
        End If
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If
        ClearMessageBox()
        ' Unlike the other two transfer buttons, this one keeps gUser exactly as typed, with no
        ' leading-zero removal, before showing the STOContinue dialog modally.
        gUser = username.Text
        gPassword = password.Text
        NoClick = 1
        STOContinue.ShowDialog()
        username.Text = ""
        password.Text = ""
        NoClick = 0
        RefreshcbSends()
    End Sub
    Private Sub btnSupportTicket_Click(sender As Object, e As EventArgs) Handles btnSupportTicket.Click
        ' Opens the portal's ticket page with the escaped username and password as path segments,
        ' and only after the API login has succeeded.
        If RASAPI_LoggedIn Then
            Process.Start("https://firms.portal.example/ClientsAndFirms/Firms/LoginPage/" & Uri.EscapeDataString(_strUsername) & "/" & Uri.EscapeDataString(_strPassword) & "/OpenTicket")
        Else
            MyMessageBox.ShowBox("Click Login button above")
        End If
    End Sub
    Private Sub btnSupportSpeedTest_Click(sender As Object, e As EventArgs) Handles btnSupportSpeedTest.Click
        OpenWebPage("https://www.speedtest.net")
    End Sub
End Class
