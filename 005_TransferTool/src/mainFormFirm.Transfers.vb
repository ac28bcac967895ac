' Runs the firm side of a per-user data exchange. FirmFROM pulls data down, FirmTO pushes the
' finished working data under the "FSTC" code, and FirmTO2 pushes it under the "FSTO" code. Each
' transfer sets the user, password and port on AxRAClient1, checks the folders, starts a Pull or
' Push, then pumps the message loop until rsyncProcessing is cleared and reads rsyncError to pick
' a message. Per-user flags read and written through RASAPIInteract set the order: a receive must
' set FirmFrom before either push will run, and each push clears it again. After a push, the
' working folder under gDirectory is moved into a backup subfolder that buildBackupDirs creates.
Imports System.IO

Partial Friend Class mainFormFirm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Chooses between two pulls from per-user flags. With SendOnly it pulls "FRRD" into the review
    ''' folder and then deletes the working folder. Otherwise it pulls "FRWD" into the working
    ''' folder and copies that folder into the fromclient or fromoffice backup. Only the working
    ''' pull sets FirmFrom, which FirmTO and FirmTO2 require.
    ''' </summary>
    Public Sub FirmFROM()
        Try
            Dim locator As New RASAPIInteract
            AddMessage(Message1)
            AxRAClient1.Username = gUser
            AxRAClient1.Password = gPassword
            ' Pulls use the down port, while both pushes use gPortNumberUp. A non-numeric port
            ' string throws here and lands in the Catch.
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberDown)
            ' Reset before each transfer, because the wait loop and the Catch both leave it True
            ' on failure.
            rsyncError = False

            WriteFileLog("FirmFROM 1")
            If Not Directory.Exists(RASFolder) Then
                MyMessageBox.ShowBox("RAS Folder Does Not Exist")
                AddMessage("RAS Folder Does Not Exist")

                Exit Sub
            End If

            ' Every file in TempFolder is deleted first. Any .qbw, .dat or .qdf file still found
            ' afterwards was not removed, so the receive stops rather than mix old data with new.
            DeleteFilesWithWildCard(TempFolder, "*.*")
            If Directory.Exists(TempFolder) Then
                Dim tempFiles() As String = GetFilesMultipleExt(TempFolder, "*.qbw|*.dat|*.qdf")
                If tempFiles.Length > 0 Then
                    AddMessage("ERROR: Temp folder needs to be cleared" & Message0)
                    Exit Sub
                End If
            End If


            Dim TheDirectory As String

            Dim SendOnly As Integer = 0
            Dim NormalXfer As Integer = 1
            Dim FirmToOffice As Integer = 0

            ' SendOnly is checked first and wins over the other flags. Among the rest, ClientTo is
            ' checked before FirmToOffice. If neither is set, NormalXfer stays 1 and the method
            ' ends with Message7. Example: ClientTo=1 and FirmToOffice=1 gives NormalXfer=0 and
            ' FirmToOffice=0, so the data is later copied to fromclient.
            If locator.GetFlag("SendOnly", gUser) = 1 Then
                WriteFileLog("FirmFROM 2")
                SendOnly = 1
            Else
                If locator.GetFlag("ClientTo", gUser) = 1 Then
                    WriteFileLog("FirmFROM 3")
                    NormalXfer = 0
                ElseIf locator.GetFlag("FirmToOffice", gUser) = 1 Then
                    WriteFileLog("FirmFROM 4")
                    FirmToOffice = 1
                    NormalXfer = 0
                End If

                WriteFileLog("FirmFROM 5")

                If NormalXfer = 1 Then
                    AddMessage(Message7)
                    Exit Sub
                End If
            End If

            ' Preset so that an exception thrown during the transfer is reported with Message4 by
            ' the Catch.
            DisplayMessage = Message4

            ' Also written again after a successful receive, so the file reflects the state both
            ' before and after the transfer.
            PutFirmInfoTxt("firminfo.txt")
            ClearTransferErrors()

            WriteFileLog("FirmFROM 6")

            If SendOnly = 1 Then

                AddMessage("Receiving Review Data")
                ' Read-only attributes are cleared and old .TLG files removed so the pull can
                ' overwrite files in the review folder.
                MakeFolder(gReviewDirectory & "\" & gUser)
                AddMessage("Downloading to " & gReviewDirectory & "\" & gUser)
                UnMarkReadOnly(gReviewDirectory & "\" & gUser)
                DeleteFilesWithWildCard(gReviewDirectory & "\" & gUser, "*.TLG")

                ' The folder returned here is used only when UseEmptyDir is not 1. Otherwise an
                ' Empty folder under gReviewDirectory is created and used as the sync directory.
                TheDirectory = ChooseSyncFolder()
                If UseEmptyDir = 1 Then
                    EmptyDir = gReviewDirectory & "\Empty\"
                    MakeFolder(EmptyDir)
                    WriteFileLog("SyncDirectory = " & EmptyDir)
                    AxRAClient1.SyncDirectory = EmptyDir
                Else
                    WriteFileLog("SyncDirectory = " & TheDirectory)
                    AxRAClient1.SyncDirectory = TheDirectory
                End If

                'SyncDirectory is seen as an absolute download directory from RRS to the Firm

                WriteFileLog("PullDirectory = " & gReviewDirectory & "\" & gUser)
                AxRAClient1.PullDirectory = gReviewDirectory & "\" & gUser
                ' The pull only starts here. Completion is signalled through rsyncProcessing,
                ' which the loop below waits on.
                AxRAClient1.Pull("FRRD")

                WriteFileLog("FirmFROM 7")

                ' Set True just before waiting. The loop only does DoEvents, so it ends only when
                ' something run during message pumping sets rsyncProcessing back to False. The
                ' form stays responsive but this method does not return until then.
                rsyncProcessing = True
                While rsyncProcessing
                    Application.DoEvents()
                End While

                ' Later checks override earlier ones. The default is Message6; a bad login gives
                ' Message3, or Message3B when Caps Lock is on; a disconnect then gives Message4,
                ' and VerifyClosed gives Message5 last. Example: bad login plus disconnect ends on
                ' Message4.
                If rsyncError = True Then
                    DisplayMessage = Message6
                    If BadPasswordOrLogin = 1 Then
                        DisplayMessage = Message3
                        If IsCAPSOn() = True Then DisplayMessage = Message3B
                    End If
                    If TransferDisconnected = 1 Then DisplayMessage = Message4
                    If VerifyClosed = 1 Then DisplayMessage = Message5
                    AddMessage(DisplayMessage)
                    Exit Sub
                End If
                UnMarkReadOnly(gReviewDirectory & "\" & gUser)

            Else

                ' A working folder that still holds .qbw, .dat or .qdf files stops the receive, so
                ' unsent work is not overwritten by the pull.
                If Directory.Exists(gDirectory & "\" & gUser) Then
                    Dim tempFiles() As String = GetFilesMultipleExt(gDirectory & "\" & gUser, "*.qbw|*.dat|*.qdf")
                    If tempFiles.Length > 0 Then
                        AddMessage("WARNING: A work folder exists" & Message0)
                        Exit Sub
                    End If
                End If


                AddMessage("Receiving Working Data")

                AddMessage("Downloading to " & gDirectory & "\" & gUser)

                MakeFolder(gDirectory & "\" & gUser)
                UnMarkReadOnly(gDirectory & "\" & gUser)

                ' The fromclient backup is made writable and checked by CheckForLiveFiles before
                ' the new data is pulled in and copied over it.
                UnMarkReadOnly(gBackupDirectory & "\" & gUser & "\fromclient\")

                CheckForLiveFiles(gBackupDirectory & "\" & gUser & "\fromclient\", "FirmTo")

                WriteFileLog("FirmFROM 8")

                TheDirectory = ChooseSyncFolder()

                WriteFileLog("FirmFROM 9")

                If UseEmptyDir = 1 Then
                    EmptyDir = gReviewDirectory & "\Empty\"
                    MakeFolder(EmptyDir)
                    WriteFileLog("SyncDirectory = " & EmptyDir)
                    AxRAClient1.SyncDirectory = EmptyDir
                Else
                    WriteFileLog("SyncDirectory = " & TheDirectory)
                    AxRAClient1.SyncDirectory = TheDirectory
                End If
                'SyncDirectory is seen as an absolute download directory from RRS to the Firm
                'PullDirectory is seen as a global upload directory
                WriteFileLog("PullDirectory = " & gDirectory & "\" & gUser)
                AxRAClient1.PullDirectory = gDirectory & "\" & gUser
                AxRAClient1.Pull("FRWD")

                WriteFileLog("FirmFROM 10")

                rsyncProcessing = True
                While rsyncProcessing
                    Application.DoEvents()
                End While

                If rsyncError = True Then
                    DisplayMessage = Message6
                    If BadPasswordOrLogin = 1 Then
                        DisplayMessage = Message3
                        If IsCAPSOn() = True Then DisplayMessage = Message3B
                    End If
                    If TransferDisconnected = 1 Then DisplayMessage = Message4
                    If VerifyClosed = 1 Then DisplayMessage = Message5
                    AddMessage(DisplayMessage)
                    Exit Sub
                End If
                UnMarkReadOnly(gDirectory & "\" & gUser)
            End If

            If SendOnly = 1 Then
                WriteFileLog("FirmFROM 11")

                ' Clearing SendOnly means the next Retrieve takes the working-data path. The box
                ' tells the user when ClientTo or FirmToOffice shows that working data is also
                ' waiting.
                locator.SetFlag("SendOnly", gUser, 0)
                If locator.GetFlag("ClientTo", gUser) = 1 Then
                    MyMessageBox.ShowBox("Working Data available" & vbLf & "Please click Retrieve again")
                ElseIf locator.GetFlag("FirmToOffice", gUser) = 1 Then
                    MyMessageBox.ShowBox("Working Data available" & vbLf & "Please click Retrieve again")
                End If
                ' The review pull leaves no working folder behind, so FirmTO finds none and stops
                ' with Message10.
                DeleteFolder(gDirectory & "\" & gUser)

                WriteFileLog("FirmFROM 12")

            Else

                WriteFileLog("FirmFROM 13")

                ' Ensures the fromclient and fromoffice targets exist. buildBackupDirs ignores its
                ' own errors, so a folder it failed to make surfaces in the copy below.
                buildBackupDirs(gUser)


                WriteFileLog("FirmFROM 14")

                ' FirmToOffice came from the flags read at the start, so data received for the
                ' office goes to fromoffice and everything else to fromclient.
                If FirmToOffice = 0 Then
                    CopyFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\fromclient\", "*.*")
                Else
                    CopyFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\fromoffice\", "*.*")
                End If


                WriteFileLog("FirmFROM 15")


                'i think these following lines are needed
                'they allow the send button to be clicked
                locator.SetFlag("FirmFrom", gUser, 1)
                ' After the working data is received, ClientTo and FirmToOffice are cleared so the
                ' same data is not offered again, while FirmFrom=1 is the condition both push
                ' methods check.
                locator.SetFlag("ClientTo", gUser, 0)
                locator.SetFlag("FirmToOffice", gUser, 0)

                WriteFileLog("FirmFROM 16")
            End If

            WriteFileLog("FirmFROM 17")

            PutFirmInfoTxt("firminfo.txt")
            AddMessage(Message9)
            ' Runs only after a full success; every early Exit Sub skips the refresh.
            RefreshcbSends()

        Catch ex As Exception
            ' DisplayMessage holds whatever was last assigned, which is Message4 once a transfer
            ' has been prepared.
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try

    End Sub

    ''' <summary>
    ''' Pushes the working folder under "FSTC". Cleanup and checks run before the push; on success
    ''' the flags move from FirmFrom to FirmTo and the working folder is moved into the toclient
    ''' backup.
    ''' </summary>
    Public Sub FirmTO()
        Try
            AddMessage(Message1)
            AxRAClient1.Username = gUser
            AxRAClient1.Password = gPassword
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp)
            rsyncError = False

            WriteFileLog("FirmTO 1")
            If Not Directory.Exists(RASFolder) Then
                MyMessageBox.ShowBox("RAS Folder Does Not Exist")
                AddMessage("RAS Folder Does Not Exist")

                Exit Sub
            End If

            If Not Directory.Exists(gDirectory & "\" & gUser) Then
                AddMessage(Message10)

                Exit Sub
            End If

            WriteFileLog("FirmTO 2")

            ' .nd, .DSN and .TLG files are removed, and .ptb and .qbb files are moved into the
            ' toclient backup, so none of them are pushed.
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.nd")
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.DSN")
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.TLG")

            'a precautionary, ensure final PTB and QBB files are in the toclient folder
            MoveFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\toclient", "*.ptb")
            MoveFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\toclient", "*.qbb")

            ' Checked after the cleanup, so a folder that held only the removed or moved types
            ' counts as empty and gives Message8.
            If Directory.GetFiles(gDirectory & "\" & gUser).Length = 0 Then
                AddMessage(Message8)

                Exit Sub
            End If

            ' Stops with Message11 when CheckFileLocks reports a lock on any file in the working
            ' folder.
            If CheckFileLocks(gDirectory & "\" & gUser, "*.*") Then
                AddMessage(Message11)

                Exit Sub
            End If

            AddMessage("Backing up the data")

            buildBackupDirs(gUser)
            UnMarkReadOnly(gDirectory & "\" & gUser)
            UnMarkReadOnly(gBackupDirectory & "\" & gUser & "\toclient\")

            CheckForLiveFiles(gBackupDirectory & "\" & gUser & "\toclient\", "FirmTo")

            WriteFileLog("FirmTO 3")
            Dim locator As New RASAPIInteract
            ' FirmFrom=0 means no working data has been received since the last push, so the push
            ' is refused with Message7.
            If locator.GetFlag("FirmFrom", gUser) = 0 Then
                AddMessage(Message7)

                Exit Sub
            Else

                WriteFileLog("FirmTO 4")

                PutFirmInfoTxt("firminfo2.txt")
                ClearTransferErrors()

                WriteFileLog("FirmTO 5")

                DisplayMessage = Message4
                WriteFileLog("SyncDirectory = " & gDirectory & "\" & gUser)
                WriteFileLog("PullDirectory = " & gDirectory & "\" & gUser)
                AxRAClient1.SyncDirectory = gDirectory & "\" & gUser
                AxRAClient1.PullDirectory = gDirectory & "\" & gUser
                ' The working folder serves as both sync and pull directory, so the push sends its
                ' current contents.
                AxRAClient1.Push("FSTC")

                WriteFileLog("FirmTO 6")

                rsyncProcessing = True
                While rsyncProcessing
                    Application.DoEvents()
                End While

                If rsyncError = True Then
                    DisplayMessage = Message6
                    If BadPasswordOrLogin = 1 Then
                        DisplayMessage = Message3
                        If IsCAPSOn() = True Then DisplayMessage = Message3B
                    End If
                    If TransferDisconnected = 1 Then DisplayMessage = Message4
                    If VerifyClosed = 1 Then DisplayMessage = Message5
                    AddMessage(DisplayMessage)

                    Exit Sub
                Else

                    DisplayMessage = Message6
                    WriteFileLog("FirmTO 7")
                    ' On success FirmTo is set and FirmFrom cleared. If FirmSendOnly is set,
                    ' FirmFrom is set again, which leaves a later push allowed without a new
                    ' receive.
                    locator.SetFlag("FirmTo", gUser, 1)
                    locator.SetFlag("FirmFrom", gUser, 0)
                    If locator.GetFlag("FirmSendOnly", gUser) = 1 Then
                        WriteFileLog("ClientFROM FSO")
                        locator.SetFlag("FirmFrom", gUser, 1)
                    End If
                End If

                WriteFileLog("FirmTO 8")

                ' Happens only after a successful push. A failed move stops with Message12, the
                ' folder is not deleted, and the flags above are already updated.
                If MoveFolderWithSubfolders(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\toclient\") = False Then
                    AddMessage(Message12)
                    Exit Sub
                End If

                WriteFileLog("FirmTO 9")

                DeleteFolder(gDirectory & "\" & gUser)

                WriteFileLog("FirmTO 10")

                ' After deleting the folder, retries while .qbw, .dat or .qdf files remain. Each
                ' pass waits myDelay(3) when files are found and counts a try. On the tenth
                ' counted pass it warns and exits without Message9. If the folder is gone or holds
                ' none of those types, the loop ends.
                If Directory.Exists(gDirectory & "\" & gUser) Then
                    Dim tries As Integer = 0
                    Dim tempFilesLen As Integer = 99
                    Do While tempFilesLen > 0
                        If Directory.Exists(gDirectory & "\" & gUser) Then
                            Dim tempFiles() As String = GetFilesMultipleExt(gDirectory & "\" & gUser, "*.qbw|*.dat|*.qdf")
                            tempFilesLen = tempFiles.Length
                            If tempFilesLen > 0 Then
                                myDelay(3)
                            End If
                            tries = tries + 1
                            If tries = 10 Then
                                AddMessage("WARNING: A work folder exists" & Message0)
                                Exit Sub
                            End If
                        Else
                            tempFilesLen = 0
                        End If
                    Loop
                End If

            End If

            AddMessage(Message9)

        Catch ex As Exception
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try
    End Sub

    ''' <summary>
    ''' Creates the user's backup folder and its toclient, fromoffice, fromclient and tooffice
    ''' subfolders. Errors are ignored, so callers continue either way.
    ''' </summary>
    Sub buildBackupDirs(user As String)
        Try
            MakeFolder(gBackupDirectory & "\" & user)
            MakeFolder(gBackupDirectory & "\" & user & "\toclient")
            MakeFolder(gBackupDirectory & "\" & user & "\fromoffice")
            MakeFolder(gBackupDirectory & "\" & user & "\fromclient")
            MakeFolder(gBackupDirectory & "\" & user & "\tooffice")
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Pushes the working folder under "FSTO". It follows FirmTO's checks and cleanup, but moves
    ''' the folder into tooffice instead of toclient. It sets FirmToOffice in place of FirmTo and
    ''' has no FirmSendOnly exception. Unlike FirmTO, it does not call CheckForLiveFiles.
    ''' </summary>
    Public Sub FirmTO2()
        Try
            AddMessage(Message1)
            AxRAClient1.Username = gUser
            AxRAClient1.Password = gPassword
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp)
            rsyncError = False

            If Not Directory.Exists(RASFolder) Then
                MyMessageBox.ShowBox("RAS Folder Does Not Exist")
                AddMessage("RAS Folder Does Not Exist")

                Exit Sub
            End If

            If Not Directory.Exists(gDirectory & "\" & gUser) Then
                AddMessage(Message10)

                Exit Sub
            End If

            'get rid of any extraneous files
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.nd")
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.DSN")
            DeleteFilesWithWildCard(gDirectory & "\" & gUser, "*.TLG")

            'a precautionary, ensure final PTB and QBB files are in the toclient folder
            MoveFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\toclient", "*.ptb")
            MoveFilesWithWildCard(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\toclient", "*.qbb")

            If Directory.GetFiles(gDirectory & "\" & gUser).Length = 0 Then
                AddMessage(Message8)

                Exit Sub
            End If

            If CheckFileLocks(gDirectory & "\" & gUser, "*.*") Then
                AddMessage(Message11)

                Exit Sub
            End If

            AddMessage("Backing up the data")

            buildBackupDirs(gUser)
            UnMarkReadOnly(gDirectory & "\" & gUser)
            UnMarkReadOnly(gBackupDirectory & "\" & gUser & "\tooffice\")

            Dim locator As New RASAPIInteract
            ' Refused with Message7 unless a working-data receive has set FirmFrom.
            If locator.GetFlag("FirmFrom", gUser) = 0 Then
                AddMessage(Message7)

                Exit Sub
            End If

            PutFirmInfoTxt("firminfo2.txt")
            ClearTransferErrors()

            DisplayMessage = Message4
            WriteFileLog("SyncDirectory = " & gDirectory & "\" & gUser)
            WriteFileLog("PullDirectory = " & gDirectory & "\" & gUser)
            AxRAClient1.SyncDirectory = gDirectory & "\" & gUser
            AxRAClient1.PullDirectory = gDirectory & "\" & gUser
            AxRAClient1.Push("FSTO")

            rsyncProcessing = True
            While rsyncProcessing
                Application.DoEvents()
            End While

            If rsyncError = True Then
                DisplayMessage = Message6
                If BadPasswordOrLogin = 1 Then
                    DisplayMessage = Message3
                    If IsCAPSOn() = True Then DisplayMessage = Message3B
                End If
                If TransferDisconnected = 1 Then DisplayMessage = Message4
                If VerifyClosed = 1 Then DisplayMessage = Message5
                AddMessage(DisplayMessage)

                Exit Sub
            Else
                DisplayMessage = Message6
                ' FirmToOffice=1 is one of the flags FirmFROM checks, so the firm's next Retrieve
                ' takes the working-data path and copies into fromoffice.
                locator.SetFlag("FirmToOffice", gUser, 1)
                locator.SetFlag("FirmFrom", gUser, 0)
            End If

            If MoveFolderWithSubfolders(gDirectory & "\" & gUser, gBackupDirectory & "\" & gUser & "\tooffice\") = False Then
                AddMessage(Message12)
                Exit Sub
            End If

            DeleteFolder(gDirectory & "\" & gUser)

            ' Same bounded retry as FirmTO: up to ten checks for leftover .qbw, .dat or .qdf
            ' files, each found set followed by myDelay(3).
            If Directory.Exists(gDirectory & "\" & gUser) Then
                Dim tries As Integer = 0
                Dim tempFilesLen As Integer = 99
                Do While tempFilesLen > 0
                    If Directory.Exists(gDirectory & "\" & gUser) Then
                        Dim tempFiles() As String = GetFilesMultipleExt(gDirectory & "\" & gUser, "*.qbw|*.dat|*.qdf")
                        tempFilesLen = tempFiles.Length
                        If tempFilesLen > 0 Then
                            myDelay(3)
                        End If
                        tries = tries + 1
                        If tries = 10 Then
                            AddMessage("WARNING: A work folder exists" & Message0)
                            Exit Sub
                        End If
                    Else
                        tempFilesLen = 0
                    End If
                Loop
            End If

            AddMessage(Message9)

            ' Runs only when the move and the folder check both got through; the address ends with
            ' gUser.
            OpenWebPage("https://portal.example/ClientsAndFirms/Firms/Emails/SendToOfficeEmail/" & gUser)

        Catch ex As Exception
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try

    End Sub

    ''' <summary>
    ''' Writes a heading, one line per file (name, size in bytes, last write time), then a blank
    ''' line. A missing folder writes nothing, and any exception is ignored.
    ''' </summary>
    Private Sub PutFolderInfo(TheFolder As String, TheFolderName As String, ByRef StreamRef As StreamWriter)
        Try
            If Directory.Exists(TheFolder) Then
                StreamRef.WriteLine("Files in " & TheFolderName & ": ")
                Dim myFile As FileInfo
                ' When jrnlrow.dat exists, only that file is listed. Otherwise the list covers
                ' every file, or only *.qbw when gFilesToSend is "QBWs only".
                If File.Exists(TheFolder & "\jrnlrow.dat") Then
                    myFile = New FileInfo(TheFolder & "\jrnlrow.dat")
                    StreamRef.WriteLine(myFile.Name & " " & myFile.Length & " " & myFile.LastWriteTime)
                Else
                    Dim theDirectories() As String
                    If gFilesToSend = "QBWs only" Then
                        theDirectories = System.IO.Directory.GetFiles(TheFolder, "*.qbw")
                    Else
                        theDirectories = System.IO.Directory.GetFiles(TheFolder)
                    End If
                    For Each aDirectory In theDirectories
                        Dim remainingName As String = aDirectory.Substring(TheFolder.Length + 1)
                        myFile = New FileInfo(aDirectory)
                        StreamRef.WriteLine(myFile.Name & " " & myFile.Length & " " & myFile.LastWriteTime)
                    Next
                End If
                StreamRef.WriteLine()
            End If
        Catch
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clears DiagsHeader first so repeated calls do not stack duplicate headers, then adds build,
    ''' date, machine, user, OS and folder details in a fixed order.
    ''' </summary>
    Private Sub MakeDiagsHeader()
        DiagsHeader.Clear()
        DiagsHeader.Add("Build: " & BuildDate)
        DiagsHeader.Add("Compiled on " & CompileDate)
        ' The empty entry separates the build lines from the date and time block.
        DiagsHeader.Add("")
        DiagsHeader.Add("Date and Time:")
        DiagsHeader.Add(GetTheDate())
        DiagsHeader.Add(GetTheTime())
        ' Environ returns an empty string when a variable is not set, so the line still appears
        ' with nothing after the label.
        DiagsHeader.Add("Computer Name: " & Environ("COMPUTERNAME"))
        DiagsHeader.Add("User Name: " & Environ("USERNAME"))
        DiagsHeader.Add("Windows Version: " & Environment.OSVersion.ToString)
        DiagsHeader.Add("OS Folder: " & Environ("SYSTEMROOT"))
        DiagsHeader.Add("Desktop Folder: " & gDesktopDir)
    End Sub

End Class
