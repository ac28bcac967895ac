Imports System.IO

Partial Class mainFormClient
    Inherits System.Windows.Forms.Form

    ' Run this to send files from this client
    Public Sub ClientFROM()
        Dim clsRASAPI As RASAPIInteract
        Dim qbw As Process()
        Dim killprocess As Process

        Try
            clsRASAPI = New RASAPIInteract

            ' Kill any running copies of QuickBooks
            Try
                ' Open company files would be locked during the copy. WaitForExit makes sure the
                ' process is gone before any copy starts. Failures such as access denied are
                ' ignored, and the run continues.
                qbw = Process.GetProcessesByName("qbw32")
                For Each killprocess In qbw
                    killprocess.Kill()
                    killprocess.WaitForExit()
                Next
            Catch ex As Exception
                ' Whatever...we tried
            End Try

            ' Display message
            AddMessage(Message1)

            ' Set username and passwords
            AxRAClient1.Password = gPassword
            ' The pull uses the down port; ClientTO uses the up port. If the port text is not
            ' numeric, Convert.ToInt32 throws and the outer Catch handles it.
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberDown)

            rsyncError = False
            WriteFileLog("ClientFROM 1")

            ' Make sure the transfer directory exists
            ' on the client
            If Not Directory.Exists(gDirectory) Then
                AddMessage(Message10)
                Exit Sub
            End If

            ' If you're not flagged to be sent, then exit
            If clsRASAPI.GetFlag("FirmTo", gUser) = 0 Then
                WriteFileLog("ClientFROM 2")
                AddMessage(Message7)
                Exit Sub
            End If

            DisplayMessage = Message5
            WriteFileLog("ClientFROM 3")

            ' Change all the read-only attributes to allow a smooth copy
            ' Create a new backup2 folder
            MakeFolder(gDirectory & "\backup2")

            ' Unmark qbw files to be able to copy them to backup2
            UnMarkReadOnly(gDirectory & "\backup2")
            UnMarkReadOnly(gDirectory)

            ' We'll just copy the qbw files
            If gFilesToSend = "QBWs only" Then
                If CopyFilesWithWildCard(gDirectory, gDirectory & "\backup2\", "*.qbw") = False Then
                    AddMessage(Message12)
                    Exit Sub
                End If
            Else
                If CopyFilesWithWildCard(gDirectory, gDirectory & "\backup2\", "*.*") = False Then
                    AddMessage(Message12)
                    Exit Sub
                End If
            End If
            ' The local snapshot is marked read-only before the pull can overwrite the transfer
            ' folder.
            MarkReadOnly(gDirectory & "\backup2")
            DisplayMessage = Message4
            ' The transfer folder is left writable so the pull can replace files in it.
            UnMarkReadOnly(gDirectory)

            ' In this branch the sync and pull directories differ. ClientTO sets both to
            ' gDirectory.
            If UseEmptyDir = 1 Then
                EmptyDir = gDirectory & "\Empty\"
                MakeFolder(EmptyDir)
                WriteFileLog("SyncDirectory = " & EmptyDir)
                AxRAClient1.SyncDirectory = EmptyDir
            Else
                WriteFileLog("SyncDirectory = " & BackupDir)
                AxRAClient1.SyncDirectory = BackupDir
            End If

            WriteFileLog("PullDirectory = " & gDirectory)

            AxRAClient1.PullDirectory = gDirectory

            ' Start receiving files
            AxRAClient1.Pull("RWD")
            WriteFileLog("ClientFROM 4")

            ' Wait for the copying complete to pop
            rsyncProcessing = True
            ' The loop ends only when the Progress handler sees the Complete state and clears
            ' rsyncProcessing. DoEvents is what lets that event be delivered on this thread. No
            ' timeout exists, so a transfer that never reports Complete keeps this loop running.
            Do While rsyncProcessing
                Application.DoEvents()
            Loop

            ' Later checks override earlier ones. A locked file (VerifyClosed) wins over a dropped
            ' connection, which wins over a bad login. Message6 remains for any other error.
            If rsyncError Then
                DisplayMessage = Message6
                If BadPasswordOrLogin = 1 Then
                    DisplayMessage = Message3
                    If IsCAPSOn() = True Then
                        DisplayMessage = Message3B
                    End If
                End If
                If TransferDisconnected = 1 Then
                    DisplayMessage = Message4
                End If

                If VerifyClosed = 1 Then
                    DisplayMessage = Message5
                End If

                ClearMessageBox()
                AddMessage(DisplayMessage)
                Exit Sub
            End If

            UnMarkReadOnly(gDirectory)

            WriteFileLog("ClientFROM 5")
            ' Set flags

            If clsRASAPI.GetFlag("FirmSendOnly", gUser) = 1 Then
                WriteFileLog("ClientFROM 6")
                clsRASAPI.SetFlag("FirmFrom", gUser, 1)
                clsRASAPI.SetFlag("FirmTo", gUser, 0)
                WriteFileLog("ClientFROM 7")
            Else
                WriteFileLog("ClientFROM 8")
                clsRASAPI.SetFlag("ClientFrom", gUser, 1)
                clsRASAPI.SetFlag("FirmTo", gUser, 0)
                WriteFileLog("ClientFROM 9")
            End If

            ' Put a clientinfo2.txt file in the backup folder
            PutInfoTxt("clientinfo2.txt")
            WriteFileLog("ClientFROM 10")

            ' Loop through the Storage directory and see if any valid live files exist.
            ' If so, then notify the Firm.
            CheckForLiveFiles2()

            ClearMessageBox()
            AddMessage(Message9)

        Catch ex As Exception
            ' DisplayMessage holds the message for the stage reached, so an exception reports
            ' where the run stopped.
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try
    End Sub

    Public Sub ClientTO()
        Dim clsRASAPI As RASAPIInteract
        Dim FileCount As Integer
        Dim FileMask As String
        Dim qbw As Process()
        Dim killprocess As Process

        Try
            clsRASAPI = New RASAPIInteract

            ' Kill any running copies of QuickBooks
            Try
                qbw = Process.GetProcessesByName("qbw32")
                For Each killprocess In qbw
                    killprocess.Kill()
                    killprocess.WaitForExit()
                Next
            Catch ex As Exception
                ' Whatever...we tried
            End Try

            ' We are perpetuating the Working data one way
            ' or the other
            ReviewOrWorking = "Working"

            ' Display message
            AddMessage(Message1)

            ' Set username and passwords
            AxRAClient1.Password = gPassword
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp)

            rsyncError = False

            WriteFileLog("ClientTO 1")

            ' Check for existence of folder
            If Not Directory.Exists(gDirectory) Then
                AddMessage(Message10)
                Exit Sub
            End If

            ' See how many files we have
            If gFilesToSend = "QBWs only" Then
                FileCount = Directory.GetFiles(gDirectory, "*.qbw").Length
            Else
                FileCount = Directory.GetFiles(gDirectory).Length
            End If

            If gFilesToSend = "QBWs only" Then
                FileMask = "*.qbw"
            Else
                FileMask = "*.*"
            End If

            ' Locked files stop the run before any flag check or file is moved.
            If CheckFileLocks(gDirectory, FileMask) = True Then
                AddMessage(Message5)
                Exit Sub
            End If

            WriteFileLog("ClientTO 2")

            ' Let's see if we're flagged to send files to
            ' the firm. If not, then exit
            If clsRASAPI.GetFlag("ClientFrom", gUser) = 0 Then
                AddMessage(Message7)
                Exit Sub
            End If

            WriteFileLog("ClientTO 3")

            ' Are we dealing with live files?
            If FileCount = 0 Then
                AddMessage(Message8)
                Exit Sub
            End If

            ' Now we're going to start working with deleted files
            ' which means we're going to sweep them to the archive
            ' directory
            ' To do this we're going to check the Transfer directory
            ' for and delete files and sweep the files to the 
            ' Archive directory.
            ' Now Check for Delete files
            CheckForLiveFiles()

            'This is where we want to check for .ptb files in the root of the Quickbooks Folder and move them to the Archive Folder
            MoveFilesWithWildCard(gDirectory, ArchiveDir, "*.ptb")

            'This is where we want to check for .qbb files in the root of the Quickbooks Folder and move them to the Archive Folder
            MoveFilesWithWildCard(gDirectory, ArchiveDir, "*.qbb")

            WriteFileLog("ClientTO 4")

            ' Put a clientinfo.txt file in the backup folder
            PutInfoTxt("clientinfo.txt")

            WriteFileLog("ClientTO 5")

            ' Copy files to the Backup folder
            DisplayMessage = Message5
            AddMessage("Backing up the data")

            ' Change all the read-only attributes to allow a smooth copy
            UnMarkReadOnly(BackupDir)
            UnMarkReadOnly(gDirectory)

            If gFilesToSend = "QBWs only" Then
                ' The copy happens only when NeedsCopyToBackupFolder returns True. A False result
                ' from the copy means it failed, and the run stops before anything is sent.
                If NeedsCopyToBackupFolder("*.qbw") Then
                    ' If files are locked the copy fails here
                    If CopyFilesWithWildCard(gDirectory, BackupDir & "\", "*.qbw") = False Then
                        AddMessage(Message12)
                        Exit Sub
                    End If
                End If
            Else
                If NeedsCopyToBackupFolder("*.*") Then
                    ' If files are locked the copy fails here
                    If CopyFilesWithWildCard(gDirectory, BackupDir & "\", "*.*") = False Then
                        AddMessage(Message12)
                        Exit Sub
                    End If
                End If
            End If

            MarkReadOnly(BackupDir)

            WriteFileLog("ClientTO 6")

            ' Put a clientinfo.txt file in the backup folder
            PutInfoTxt("clientinfo.txt")

            WriteFileLog("ClientTO 7")

            ' Begin copying files to the Firm
            DisplayMessage = Message4
            ClearTransferErrors()

            WriteFileLog("SyncDirectory = " & gDirectory)
            WriteFileLog("PullDirectory = " & gDirectory)

            AxRAClient1.SyncDirectory = gDirectory
            AxRAClient1.PullDirectory = gDirectory

            ' Start copying
            ' Pushing here
            AxRAClient1.Push("SWD")

            WriteFileLog("ClientTO 8")

            ' Wait for the copying complete to pop
            rsyncProcessing = True
            Do While rsyncProcessing
                Application.DoEvents()
            Loop

            ' On error, nothing has been moved out of the transfer folder and no flags were
            ' changed.
            If rsyncError Then
                DisplayMessage = Message6
                If BadPasswordOrLogin = 1 Then
                    DisplayMessage = Message3
                    If IsCAPSOn() = True Then
                        DisplayMessage = Message3B
                    End If
                End If

                If TransferDisconnected = 1 Then
                    DisplayMessage = Message4
                End If

                If VerifyClosed = 1 Then
                    DisplayMessage = Message5
                End If

                ClearMessageBox()
                AddMessage(DisplayMessage)
                Exit Sub
            End If

            ' From here on, an exception reports Message6.
            DisplayMessage = Message6
            WriteFileLog("ClientTO 9")

            ' Move Files to Backup
            UnMarkReadOnly(gDirectory)
            UnMarkReadOnly(BackupDir)

            ' Files leave the transfer folder only after a push without errors.
            If gFilesToSend = "QBWs only" Then
                MoveFilesWithWildCard(gDirectory, BackupDir, "*.qbw")
            Else
                MoveFilesWithWildCard(gDirectory, BackupDir, "*.*")
            End If

            MarkReadOnly(BackupDir)

            WriteFileLog("ClientTO 10")

            ' We have to make sure the files were moved away from the transfer folder
            If gFilesToSend = "QBWs only" Then
                FileCount = Directory.GetFiles(gDirectory, "*.qbw").Length
            Else
                FileCount = Directory.GetFiles(gDirectory).Length
            End If

            ' Flags are set only when the transfer folder is empty for the current mask. Otherwise
            ' ClientFrom stays 1 and the send can be retried.
            If FileCount > 0 Then
                AddMessage("ERROR: Files remain in folder" & Message0)
                Exit Sub
            End If

            ' This marks the client's send as done and clears the request to send.
            clsRASAPI.SetFlag("ClientTo", gUser, 1)
            clsRASAPI.SetFlag("ClientFrom", gUser, 0)

            WriteFileLog("ClientTO 11")

            ClearMessageBox()
            AddMessage(Message9)

        Catch ex As Exception
            ' DisplayMessage holds Message5 during the backup, Message4 during the push and
            ' Message6 afterwards. It shows which stage raised the exception.
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try
    End Sub

    ' Used to put Folder info for diags
    Private Sub PutFolderInfo(TheFolder As String, TheFolderName As String, ByRef StreamRef As StreamWriter)
        Dim fi As FileInfo
        Dim folderFiles() As String
        Dim ShortFileName As String

        Try
            ' If folder doesn't exist - leave
            If Not Directory.Exists(TheFolder) Then
                Exit Sub
            End If

            StreamRef.WriteLine("Files in " & TheFolderName & ": ")
            ' When jrnlrow.dat is present, it is the only file listed for this folder.
            If File.Exists(TheFolder & "\jrnlrow.dat") Then
                fi = New FileInfo(TheFolder & "\jrnlrow.dat")
                StreamRef.WriteLine(fi.Name & " " & fi.Length & " " & fi.LastWriteTime)
            Else
                If gFilesToSend = "QBWs only" Then
                    folderFiles = Directory.GetFiles(TheFolder, "*.qbw")
                Else
                    folderFiles = Directory.GetFiles(TheFolder)
                End If

                For Each foundfile As String In folderFiles
                    ShortFileName = foundfile.Substring(TheFolder.Length + 1)
                    fi = New FileInfo(foundfile)
                    StreamRef.WriteLine(fi.Name & " " & fi.Length & " " & fi.LastWriteTime)
                Next
            End If
            StreamRef.WriteLine()
        Catch ex As Exception

        End Try
    End Sub

    ' Extracts this common code from PutInfoText
    Private Sub MakeDiagsHeader()
        ' The header is rebuilt on each report, so the lines from earlier reports are not
        ' repeated.
        DiagsHeader.Clear()

        DiagsHeader.Add("Build: " & BuildDate)
        DiagsHeader.Add("Compiled on " & CompileDate)
        DiagsHeader.Add("")
        DiagsHeader.Add("Date and Time:")
        DiagsHeader.Add(GetTheDate())
        DiagsHeader.Add(GetTheTime())
        DiagsHeader.Add("Computer Name: " & Environ("COMPUTERNAME"))
        DiagsHeader.Add("User Name: " & Environ("USERNAME"))
        DiagsHeader.Add("Windows Version: " & Environment.OSVersion.ToString())
        DiagsHeader.Add("OS Folder: " & Environ("SYSTEMROOT"))
        DiagsHeader.Add("Desktop Folder: " & gDesktopDir)
    End Sub

    ' Used to write a diagnostics file and send it
    Private Sub PutInfoTxt(ByRef TextName As String)
        Dim DiagsFile As String
        Try
            DiagsFile = My.Application.Info.DirectoryPath & "\" & TextName

            ' CreateText overwrites any earlier report of the same name. The Using block must
            ' close the file before SendFile reads it.
            Using sw As StreamWriter = File.CreateText(DiagsFile)
                MakeDiagsHeader()

                ' Write the common header info
                For Each DiagLine As String In DiagsHeader
                    sw.WriteLine(DiagLine)
                Next

                sw.WriteLine("")
                sw.WriteLine("Transfer Folder: " & gDirectory)
                sw.WriteLine("Tool Folder: " & My.Application.Info.DirectoryPath)
                sw.WriteLine("Port Up: " & gPortNumberUp)
                sw.WriteLine("Port Down: " & gPortNumberDown)
                sw.WriteLine()
                ' Put the available space on the local machine
                sw.WriteLine("Available space on Transfer Folder Drive: " & GetAvailableDriveSpace(gDirectory))
                sw.WriteLine("Available space on Tool Folder Drive: " & GetAvailableDriveSpace(My.Application.Info.DirectoryPath))
                sw.WriteLine()
                ' Putting in backup info - 6/22/18
                If TextName = "clientinfo.txt" Then
                    sw.WriteLine("Sending " & ReviewOrWorking & " Data")
                    sw.WriteLine()
                End If

                If SendFromBackup = 1 Then
                    sw.WriteLine("Sending from backup folder")
                    sw.WriteLine()
                End If

                PutFolderInfo(gDirectory, "Transfer Folder", sw)
                PutFolderInfo(BackupDir, "Backup Folder", sw)
                PutFolderInfo(gDirectory & "\backup2", "Retrieve Backup Folder", sw)
                PutFolderInfo(StorageDir, "Storage Folder", sw)
                PutFolderInfo(ArchiveDir, "Archive Folder", sw)
            End Using

            ' Sending Diag file
            AxRAClient1.SendFile(DiagsFile)

            ' SendFile reports through the same Progress handler. Its Complete event also resets
            ' both progress bars and writes the END line to the log.
            rsyncProcessing = True
            Do While rsyncProcessing
                Application.DoEvents()
            Loop

            ' The report is deleted only after its send completes. If an exception occurs earlier,
            ' it is swallowed and the file stays in the tool folder.
            File.Delete(My.Application.Info.DirectoryPath & "\" & TextName)

        Catch ex As Exception
            ' gulp
        End Try
    End Sub

    Private Sub Secure_Send_Click(eventSender As Object, eventArgs As EventArgs)
        RunThisWithArgs("RASClient.exe", "/i:" & gUser & " /p:" & password.Text)
    End Sub

    ' Used to check for Live Files
    Public Sub CheckForLiveFiles()
        Try
            Dim StorageFolder As String
            Dim foundfiles() As String
            Dim FullFileName As String
            Dim ShortFileName As String
            Dim BackupFileInfo As DateTime
            Dim LiveFileInfo As DateTime
            Dim ReturnedNumber As Object
            Dim Found As Object = 0

            StorageFolder = gDirectory & "\backup"

            ' If the backup folder is missing, GetFiles throws. The empty Catch then skips the
            ' sweep without any message.
            foundfiles = Directory.GetFiles(StorageFolder)

            For Each FullFileName In foundfiles
                ShortFileName = FullFileName.Substring(StorageFolder.Length + 1)
                ' First see if a live file exists
                If File.Exists(gDirectory & "\" & ShortFileName) Then
                    BackupFileInfo = File.GetLastWriteTime(FullFileName)
                    LiveFileInfo = File.GetLastWriteTime(gDirectory & "\" & ShortFileName)
                    ' The result is positive when the backup copy was written later than the live
                    ' file. For example, a backup written 3 hours after the live file gives 3. An
                    ' older backup gives zero or less, and the sweep is not triggered.
                    ReturnedNumber = DateDiff(DateInterval.Hour, LiveFileInfo, BackupFileInfo)
                    If ReturnedNumber > 0 Then
                        Found = 1
                    End If
                End If
            Next

            ' The whole backup set is swept to the archive if even one file in backup is newer
            ' than its live copy.
            If Found = 1 Then
                ' The form stays hidden, and its Archive All handler is called directly so the
                ' sweep runs without user interaction.
                moveBackup.Visible = False

                ' Make sure moveBackup form is initialized
                moveBackup.Start()

                ' Now sweep the files away
                moveBackup.btnArchiveAll_Click(Nothing, New System.EventArgs)

                ' Close the form
                moveBackup.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Used to check for Live Files and alerts the firm
    Public Sub CheckForLiveFiles2()
        Dim ReturnedNumber As Object
        Dim Found As Object

        Dim NewClientToDateTime As DateTime
        Dim StorageFolder As String
        Dim foundfiles() As String
        Dim FullFileName As String
        Dim ShortFileName As String
        Dim BackupFileInfo As DateTime
        Dim clsRASAPI As New RASAPIInteract

        Try
            Found = 0
            ' Here backup .qbw files are compared against the server's last ClientTo time, not
            ' against the live files' own write times.
            NewClientToDateTime = clsRASAPI.LastDateTimeofDirection("ClientTo", gUser)
            StorageFolder = gDirectory & "\backup"
            foundfiles = Directory.GetFiles(StorageFolder, "*.qbw")

            For Each FullFileName In foundfiles
                ShortFileName = FullFileName.Substring(StorageFolder.Length + 1)
                ' First see if a live file exists
                If File.Exists(gDirectory & "\" & ShortFileName) Then
                    BackupFileInfo = File.GetLastWriteTime(FullFileName)
                    ' A positive value means the backup was written after the last ClientTo
                    ' transfer.
                    ReturnedNumber = DateDiff(DateInterval.Hour, NewClientToDateTime, BackupFileInfo)
                    If ReturnedNumber > 0 Then
                        Found = 1
                    End If
                End If
            Next

            If Found = 1 Then
                moveBackup.Visible = False

                ' Make sure moveBackup form is initialized
                moveBackup.Start()

                ' Now sweep the files away
                moveBackup.btnArchiveAll_Click(Nothing, New System.EventArgs)

                ' Close the form
                moveBackup.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Used to update the progress bar and display
    Private Sub AxRAClient1_Progress(sender As System.Object, e As AxSyncClientLib._IRAClientEvents_ProgressEvent) Handles AxRAClient1.Progress
        Dim sState As String

        Select Case e.state
            Case SyncClientLib.State.stateComplete
                sState = "Complete"
            Case SyncClientLib.State.stateError
                sState = "Error"
            Case SyncClientLib.State.stateGenerating
                sState = "Generating"
            Case SyncClientLib.State.stateReceiving
                sState = "Receiving"
            Case SyncClientLib.State.stateSendingCopy
                sState = "SendingCopy"
            Case SyncClientLib.State.stateSendingUpdates
                sState = "SendingUpdates"
            Case SyncClientLib.State.stateStart
                sState = "Start"
            Case SyncClientLib.State.stateUpdatesSent
                sState = "UpdatesSent"
            Case SyncClientLib.State.stateWarning
                sState = "Warning"
            Case Else
                sState = "Unknown state: " & e.state.ToString()
        End Select

        ' SendingCopy events are left out of the log, so it is not filled with one line for every
        ' SendingCopy event.
        If sState <> "SendingCopy" Then
            WriteFileLog((DateTime.Now.ToString() & " (" & sState & ") File: " & e.filename & " Message: " & e.progressMessage & " Bytes: " & e.bytesTransferred.ToString()))
        End If

        If e.state = SyncClientLib.State.stateComplete Then
            WriteFileLog(("--------------- END ---------------"))
            WriteFileLog(("")) ' Stick another line in between instances.
        End If

        Select Case e.state
            Case SyncClientLib.State.stateGenerating
                ' Get the total file count
                If e.totalBytes > 0 Then
                    ' For Generating, totalBytes carries the file count, as the message below
                    ' shows. Each UpdatesSent then adds 1 to TotalProgressBar, so the Value must
                    ' stay within this Maximum. When the count is 0, the previous Maximum is kept.
                    TotalProgressBar.Maximum = e.totalBytes
                    bWroteFile = False
                End If
                AddMessage("Total number of files = " & e.totalBytes)
                AddMessage(Message2)
            Case SyncClientLib.State.stateSendingCopy
                ' The bar shows a percentage of the current file. For example, 250 of 1000 bytes
                ' gives 25.
                If e.totalBytes > 0 Then FileProgressBar.Value = CInt((e.bytesTransferred / e.totalBytes) * 100)
                If bWroteFile = False Then
                    bWroteFile = True
                End If
            Case SyncClientLib.State.stateUpdatesSent
                ' Increment number of files transferred
                TotalProgressBar.Value = TotalProgressBar.Value + 1
                FileProgressBar.Value = 100
                bWroteFile = False

                ' These cause flags are cleared only after a file is sent. Only errors reported
                ' after the last successful file decide the message chosen after the wait loop.
                BadPasswordOrLogin = 0
                TransferDisconnected = 0
                VerifyClosed = 0
            Case SyncClientLib.State.stateReceiving
                If e.totalBytes > 0 Then FileProgressBar.Value = CInt((e.bytesTransferred / e.totalBytes) * 100)
                If bWroteFile = False Then
                    bWroteFile = True
                End If
            Case SyncClientLib.State.stateError
                rsyncError = True
                If e.progressMessage = "The Username and/or Password is invalid." Then
                    BadPasswordOrLogin = 1
                End If

                ' Any of these texts counts as a dropped connection. The checks are independent,
                ' so one message can set more than one flag.
                If (InStr(e.progressMessage, "Connect method failed") > 0) Or (InStr(e.progressMessage, "The connection has been dropped") > 0) Or (InStr(e.progressMessage, "The socket is not connected") > 0) Then
                    ' Or this could be a time where the firm drive has no room
                    TransferDisconnected = 1
                End If
                ' This happens as the system is closing up
                If InStr(e.progressMessage, "Error receiving file checksums. The virtual circuit was reset") > 0 Then
                    TransferDisconnected = 1
                End If
                ' This happens if the file is locked
                If InStr(e.progressMessage, "Unable to open file for checksum creation") > 0 Then
                    VerifyClosed = 1
                End If
                If InStr(e.progressMessage, "Error opening file for reading") > 0 Then
                    VerifyClosed = 1
                End If
            Case SyncClientLib.State.stateComplete
                TotalProgressBar.Value = 0
                FileProgressBar.Value = 0
                rsyncProcessing = False
                ' Processing has completed
        End Select
    End Sub

End Class
