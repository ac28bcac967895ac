' Moves accounting files between this machine and a remote sync server through the AxRAClient1
' control. Retrieve runs FirmFROM to pull client data into the review or work folder, and Send
' runs FirmTO to push the work folder back. Each of these sets the control's password, port and
' folders, starts a Pull or Push, then spins on Application.DoEvents until the Progress handler
' clears the shared rsyncProcessing flag on a Complete event. The Progress handler also sets
' rsyncError and the BadPasswordOrLogin, TransferDisconnected and VerifyClosed flags, which the
' callers turn into a status message. Server-side flags read and written through RASAPIInteract
' enforce the order Retrieve then Send, and the NoClick flag blocks the transfer buttons while one
' is running.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Microsoft.VisualBasic.ControlChars
Friend Class mainFormRemote
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set to True on the first SendingCopy or Receiving event of a file and cleared on Generating
    ''' and UpdatesSent; only the Progress handler reads or writes it.
    ''' </summary>
    Dim bWroteFile As Boolean = False

    ''' <summary>
    ''' Applies the starting control settings once at load. FirmFROM and FirmTO later override
    ''' ServerPort, Password, SyncDirectory and PullDirectory for their own transfer, so the values
    ''' set here only hold until the first transfer.
    ''' </summary>
    Private Sub UpdateRAClient()
        'These settings are set when the form loads.
        'They will not change and remain the same unless the settings file was updated.
        Try

            AxRAClient1.ServerName = "rsync.transferhost.example" ' 2021.1.13

            ' Convert.ToInt32 throws if gPortNumberUp is not numeric text. That lands in the Catch
            ' below, and the remaining settings in this block are never applied.
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp) 'transfer port #, qbupdate=8765 rsync=9000

            AxRAClient1.CertificateName = "SelriNix"
            AxRAClient1.Username = gUser
            AxRAClient1.BlockSize = 5000 ' maybe speeds up transfer for large files
            AxRAClient1.Algorithm = SyncClientLib.StrongAlgorithm.MD4
            AxRAClient1.ReceiveTimeout = 600000 ' 10 minutes
            AxRAClient1.SyncDirectory = "C:\Accounting Data" ' Set this to some empty dir before doing a push
            AxRAClient1.PullDirectory = "C:\Accounting Data"
            AxRAClient1.ArchiveName = "archive.zip" 'This is the temp archive that gets created on the firm side.
            'Client and Firm both need to know this name so that the archive does not get sent over twice.
            AxRAClient1.FileFilters = "*"  ' pushes & pulls all files 
            ' With the "QBWs only" setting only *.qbw files are pushed or pulled; any other value
            ' keeps the "*" filter set just above.
            If gFilesToSend = "QBWs only" Then
                AxRAClient1.FileFilters = "*.qbw"
            End If
            AxRAClient1.Recurse = False  ' no need for recursion since there are no subfolders
        Catch ex As Exception
            ' Any failure while setting the properties ends up here, so this box appears for a bad
            ' port value as well as for a control that failed to register.
            MyMessageBox.ShowBox("Error with rsync library registration")
        End Try
    End Sub
    Private Sub mainFormRemote_Load( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles MyBase.Load

        ' UpdateRAClient, called at the end of this handler, sets the same filter again, so the
        ' result does not depend on this block.
        If gFilesToSend = "QBWs only" Then
            AxRAClient1.FileFilters = "*.qbw"

        End If
        ' A missing folder is only reported in the status box; the form still loads and the
        ' control is still configured.
        If Not Directory.Exists(gDirectory) Then
            AddMessage("RAS Folder Does Not Exist")
        End If
        UpdateRAClient()

    End Sub

    ''' <summary>
    ''' Appends one line ending in CR LF to the status box. Refresh repaints at once because
    ''' transfers run on the UI thread, and otherwise the box would only redraw when messages are
    ''' next pumped.
    ''' </summary>
    Public Sub AddMessage( _
          ByRef messageText As Object)
        statusBox.Text = statusBox.Text & messageText & CR & LF
        statusBox.Refresh()
    End Sub

    Public Sub ClearMessageBox()
        statusBox.Text = ""
        statusBox.Refresh()
    End Sub
    Public Sub Explore_RAS_Folders_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Explore_RAS_Folders.Click
        RunThis(gDirectory)
    End Sub
    Public Sub Explore_Temp_Folder_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Explore_Temp_Folder.Click
        ' Opens the FileSyncClient subfolder of the user's TEMP folder, as read from the
        ' environment.
        RunThis(Environ("TEMP") & "\FileSyncClient")
    End Sub

    Private Sub mainFormRemote_FormClosed( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) _
          Handles Me.FormClosed

    End Sub
    ''' <summary>
    ''' NoClick guards against re-entry, because the DoEvents loops inside FirmFROM let this and
    ''' other buttons fire while a transfer is running. FirmFROM wraps its whole body in a Try that
    ''' catches every exception, so the reset to 0 below is reached.
    ''' </summary>
    Private Sub btnRetrieve_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles btnRetrieve.Click
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If
        ClearMessageBox()
        ' The password is copied from the box at click time; FirmFROM passes it to the control
        ' before any transfer.
        gPassword = password.Text
        NoClick = 1
        FirmFROM()
        NoClick = 0
    End Sub
    Public Sub Internet_Speed_Test_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Internet_Speed_Test.Click
        OpenWebPage("http://www.speedtest.net")
    End Sub

    Public Sub Login_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Login.Click
        OpenWebPage("https://clients.transferhost.example/ClientsAndFirms/Clients/LoginPage/" & gUser)
    End Sub

    Private Sub Internet_Speed_Tests_Click()
        OpenWebPage("http://www.transferhost.example/speedtests")
    End Sub

    Public Sub NV_Client_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles NV_Client.Click

        RunThis("nvClient.exe")

    End Sub
    Private Sub OST_Button_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles OST_Button.Click
        OpenWebPage("https://clients.transferhost.example/ClientsAndFirms/Clients/OpenTicket/" & gUser)
    End Sub
    ''' <summary>
    ''' Same guards and busy flag as Retrieve, running FirmTO instead.
    ''' </summary>
    Private Sub btnSend_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles btnSend.Click
        If (password.Text = "") Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If
        If (NoClick = 1) Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If
        ClearMessageBox()
        gPassword = password.Text
        NoClick = 1
        FirmTO()
        NoClick = 0
    End Sub
    ''' <summary>
    ''' Picks the local folder that the work-data pull compares against. It finds the smallest age
    ''' in days of the files GetFilesMultipleExt returns for *.qbw|*.dat in ReviewDir, then scans
    ''' Backup\fromclient. The backup folder is returned only when one of its files is strictly
    ''' younger than every file seen before it; otherwise the result is gReviewDirectory\gUser.
    ''' Example: the newest review file is 3 days old, so X becomes 3, and a backup file 1 day old
    ''' gives 1 &lt; 3, which selects the backup folder. A 3-day backup file ties and keeps the
    ''' review path.
    ''' </summary>
    Private Function ChooseSyncFolder()
        Dim X As Integer = 1000
        Dim NowDate As Date
        Dim ModDate As Date
        Dim DaysOld As Object
        ' This ReviewDir value is replaced inside the Try before any return, so the function never
        ' returns ReviewDir itself.
        Dim ChosenFolder As String = ReviewDir
        Try
            NowDate = Date.Today

            ChosenFolder = gReviewDirectory & "\" & gUser

            Dim RevFolder As String
            Dim BkupFolder As String

            Dim FileList() As String

            If Directory.Exists(ReviewDir) Then
                RevFolder = ReviewDir
                FileList = GetFilesMultipleExt(RevFolder, "*.qbw|*.dat")
                For Each myfile As String In FileList
                    ModDate = File.GetLastWriteTime(myfile)
                    ' DaysOld is the day count from the file's last write to today, so a smaller
                    ' number means a more recent file. X starts at 1000, so with no review files
                    ' any backup file under 1000 days wins.
                    DaysOld = DateAndTime.DateDiff(DateInterval.Day, ModDate, NowDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    If DaysOld < X Then
                        X = DaysOld
                    End If
                Next
            End If


            If Directory.Exists(BackupDir & "\fromclient\") Then
                BkupFolder = BackupDir & "\fromclient\"
                FileList = GetFilesMultipleExt(BkupFolder, "*.qbw|*.dat")
                For Each myfile As String In FileList
                    ModDate = File.GetLastWriteTime(myfile)
                    DaysOld = DateAndTime.DateDiff(DateInterval.Day, ModDate, NowDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    If DaysOld < X Then
                        X = DaysOld
                        ChosenFolder = BackupDir & "\fromclient\"
                    End If
                Next
            End If

            Return ChosenFolder
        Catch ex As Exception
            ' Any exception during the scan falls back to the same review path that the normal
            ' path defaults to.
            Return gReviewDirectory & "\" & gUser
        End Try

    End Function

    ''' <summary>
    ''' Retrieve path. Unless the server SendOnly flag for this user is 1, the pull only goes ahead
    ''' when the ClientTo flag is 1. The SendOnly branch pulls into ReviewDir with "FRRD". The other
    ''' branch pulls into WorkDir with "FRWD", copies the result to Backup\fromclient, and sets
    ''' FirmFrom to 1 and ClientTo to 0. FirmTO later requires FirmFrom to be 1.
    ''' </summary>
    Public Sub FirmFROM()
        Try

            Dim ra As New RASAPIInteract
            AddMessage(Message1)
            WriteFileLog("FirmFROM 1")
            AxRAClient1.Password = gPassword
            ' The pull uses the down port. FirmTO switches the shared control back to the up port
            ' before pushing.
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberDown) 'down transfer port # qbupdate=8765 rsync=9000

            rsyncError = False
            WriteFileLog("FirmFROM 2")
            Dim SendOnly, ClientTo As Object
            SendOnly = 0
            ClientTo = 0
            WriteFileLog("FirmFROM 3")
            If ra.GetFlag("SendOnly", gUser) = 1 Then
                'only use this with the addon Firm to Firm
                WriteFileLog("FirmFROM 4")
                SendOnly = 1 'if fromclient was not cleared, then only retrieve review data
            Else
                ' ClientTo starts at 1 and drops to 0 only when the server flag reads 1. Any other
                ' flag value therefore reaches the Exit Sub below with Message7.
                ClientTo = 1
                If ra.GetFlag("ClientTo", gUser) = 1 Then
                    WriteFileLog("FirmFROM 5")
                    ClientTo = 0
                End If
                ' Set the ClientTo flag.  set this flag to zero later when ClientTo is success.  ClientTo must complete before using Retrieve 
                ' button becasue AutoRun may be doing FirmTo.
                If (ClientTo) Then
                    AddMessage(Message7)
                    Exit Sub
                End If
            End If

            ' DisplayMessage is preset to Message4, so the Catch block shows that text if
            ' something throws before a transfer result replaces it.
            DisplayMessage = Message4
            ' The report upload goes through the same control and waits on rsyncProcessing itself.
            ' It therefore finishes before the pull below starts, and it uses the password and
            ' port just set.
            PutFirmInfoTxt("firminfo.txt")
            ClearTransferErrors()
            If SendOnly = 1 Then 'only use this with the addon Firm to Firm
                AddMessage("Receiving Review Data")
                AddMessage("Downloading to " & ReviewDir)
                UnMarkReadOnly(ReviewDir)
                ' UseEmptyDir is set only by the Skip Compare menu item, and nothing in this form
                ' resets it. Once chosen, every later pull in the session uses the Empty subfolder
                ' of ReviewDir as its sync directory.
                If UseEmptyDir = 1 Then
                    EmptyDir = ReviewDir & "\Empty\"
                    MakeFolder(EmptyDir)
                    WriteFileLog("SyncDirectory = " & EmptyDir)
                    AxRAClient1.SyncDirectory = EmptyDir 'delete old files in Work folder
                Else
                    WriteFileLog("SyncDirectory = " & ReviewDir)
                    AxRAClient1.SyncDirectory = ReviewDir 'delete old files in Work folder
                End If
                WriteFileLog("PullDirectory = " & ReviewDir)
                AxRAClient1.PullDirectory = ReviewDir 'put files in Work folder from client
                AxRAClient1.Pull("FRRD")
                ' The flag is set after Pull returns, and the Progress handler clears it only on a
                ' Complete event. This loop therefore keeps pumping UI messages, including button
                ' clicks, until the library reports completion.
                rsyncProcessing = True
                While (rsyncProcessing)
                    System.Windows.Forms.Application.DoEvents()
                End While
                ' Message choice starts at Message6 and becomes Message3 for a bad login
                ' (Message3B when IsCAPSOn returns True). A dropped connection then overrides it
                ' with Message4, and a file-open failure overrides it with Message5. Later checks
                ' win, so VerifyClosed decides the text when several flags are set.
                If rsyncError = True Then
                    DisplayMessage = Message6
                    If BadPasswordOrLogin = 1 Then
                        DisplayMessage = Message3
                        If IsCAPSOn() Then DisplayMessage = Message3B
                    End If

                    If TransferDisconnected = 1 Then
                        DisplayMessage = Message4
                    End If
                    If VerifyClosed = 1 Then
                        DisplayMessage = Message5
                    End If

                    AddMessage(DisplayMessage)

                    ' Leaving here skips the flag updates and the closing report, so the server
                    ' flags stay as they were for the next Retrieve.
                    Exit Sub
                End If

                UnMarkReadOnly(ReviewDir)
            Else
                AddMessage("Receiving Working Data")
                AddMessage("Downloading to " & WorkDir)
                UnMarkReadOnly(WorkDir)

                Dim ChosenFolder
                ' ChooseSyncFolder runs even when UseEmptyDir is 1; in that case its result is not
                ' used.
                ChosenFolder = ChooseSyncFolder() ' use the folder with the most current review or backup files



                If UseEmptyDir = 1 Then
                    EmptyDir = ReviewDir & "\Empty\"
                    MakeFolder(EmptyDir)
                    WriteFileLog("SyncDirectory = " & EmptyDir)
                    AxRAClient1.SyncDirectory = EmptyDir 'delete old files
                Else
                    WriteFileLog("SyncDirectory = " & ChosenFolder) ' compare agains latest work or backup file
                    AxRAClient1.SyncDirectory = ChosenFolder ' compare against latest folder if not empty folder
                End If
                WriteFileLog("PullDirectory = " & WorkDir)
                AxRAClient1.PullDirectory = WorkDir 'put files in Work folder from client
                AxRAClient1.Pull("FRWD")
                rsyncProcessing = True
                While (rsyncProcessing)
                    System.Windows.Forms.Application.DoEvents()
                End While
                ' Same message selection as the review branch above.
                If rsyncError = True Then
                    DisplayMessage = Message6
                    If BadPasswordOrLogin = 1 Then
                        DisplayMessage = Message3
                        If IsCAPSOn() Then DisplayMessage = Message3B
                    End If

                    If TransferDisconnected = 1 Then
                        DisplayMessage = Message4
                    End If
                    If VerifyClosed = 1 Then
                        DisplayMessage = Message5
                    End If

                    AddMessage(DisplayMessage)

                    Exit Sub
                End If
                UnMarkReadOnly(WorkDir)
            End If
            WriteFileLog("FirmFROM 6")

            ' After a SendOnly pull the SendOnly flag is cleared. If ClientTo is already 1, the
            ' user is asked to click Retrieve again, and that click takes the work-data branch.
            If SendOnly = 1 Then 'only use this with the addon Firm to Firm
                WriteFileLog("FirmFROM 7")
                ra.SetFlag("SendOnly", gUser, 0)
                WriteFileLog("FirmFROM 8")
                If ra.GetFlag("ClientTo", gUser) = 1 Then
                    MyMessageBox.ShowBox("Working Data available" & vbLf & "Please click Retrieve again")
                End If
                WriteFileLog("FirmFROM 9")
            Else
                WriteFileLog("FirmFROM 10")
                ' The fresh working data is copied into Backup\fromclient, which ChooseSyncFolder
                ' considers as the sync directory on the next Retrieve.
                CopyFilesWithWildCard(WorkDir, BackupDir & "\fromclient", "*.*")
                WriteFileLog("FirmFROM 11")
                ' FirmFrom = 1 is the precondition FirmTO checks before pushing. Clearing ClientTo
                ' makes a repeated Retrieve stop with Message7 until ClientTo reads 1 again.
                ra.SetFlag("FirmFrom", gUser, 1)
                ra.SetFlag("ClientTo", gUser, 0)
                WriteFileLog("FirmFROM 12")
            End If
            WriteFileLog("FirmFROM 13")
            ' A second report records the folder contents after the pull.
            PutFirmInfoTxt("firminfo.txt")
            AddMessage(Message9)
        Catch ex As Exception
            ' Shows whatever DisplayMessage held when the exception occurred and logs the VB Err
            ' number and description for it. rsyncError is set so that the run reads as failed.
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True 'function UnMarkReadOnly encountered an error
        End Try
    End Sub
    ''' <summary>
    ''' Send path. It closes any qbw32 processes, then requires WorkDir to exist and hold at least
    ''' one file (only .qbw files count under "QBWs only"), and requires the server FirmFrom flag
    ''' not to be 0. It pushes with "FSTC", moves WorkDir into Backup\toclient, and waits for the
    ''' .qbw files to disappear. Only then does it set FirmTo to 1 and FirmFrom to 0.
    ''' </summary>
    Public Sub FirmTO()

        Dim ra As RASAPIInteract
        Dim NumFiles As Integer
        Dim Iterations As Integer
        Try
            ra = New RASAPIInteract

            'close QB in case the accountant decides not to close it before FirmTo
            Dim processes As System.Diagnostics.Process() = Process.GetProcessesByName("qbw32")

            Try
                ' Each qbw32 process is killed and awaited in turn. The first failure, such as
                ' access denied, ends the loop, and the send continues anyway.
                For Each pProcess As Process In processes
                    pProcess.Kill()
                    pProcess.WaitForExit()
                Next pProcess
            Catch ex As Exception

            End Try


            AddMessage(Message1)
            AxRAClient1.Password = gPassword
            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp) 'upload port # qbupdate=8766 rsync=9001
            rsyncError = False
            WriteFileLog("FirmTo1")
            If System.IO.Directory.Exists(WorkDir) = False Then
                AddMessage(Message8)
                Exit Sub
            End If
            ' This count uses the same filter that UpdateRAClient applied. Under "QBWs only", a
            ' folder holding only non-.qbw files counts as empty and exits with Message8.
            If gFilesToSend = "QBWs only" Then
                NumFiles = System.IO.Directory.GetFiles(WorkDir, "*.qbw").Length
            Else
                NumFiles = System.IO.Directory.GetFiles(WorkDir).Length
            End If

            If NumFiles = 0 Then
                AddMessage(Message8)
                Exit Sub
            End If
            WriteFileLog("FirmTo2")
            ' FirmFrom = 0 means no work-data Retrieve has succeeded since the last Send, so the
            ' push is refused with Message7.
            If ra.GetFlag("FirmFrom", gUser) = 0 Then
                AddMessage(Message7) 'stops "FirmFrom" from being reset to zero before its value is checked during the Retrieve process.
                Exit Sub
            End If
            WriteFileLog("FirmTo3")
            PutFirmInfoTxt("firminfo2.txt")
            ClearTransferErrors()
            WriteFileLog("FirmTo4")

            UnMarkReadOnly(WorkDir)

            UnMarkReadOnly(BackupDir & "\toclient\")


            DisplayMessage = Message4

            WriteFileLog("SyncDirectory = " & WorkDir)
            WriteFileLog("PullDirectory = " & WorkDir)

            AxRAClient1.SyncDirectory = WorkDir 'delete old files
            AxRAClient1.PullDirectory = WorkDir 'put in Work folder
            AxRAClient1.Push("FSTC")
            WriteFileLog("FirmTo5")
            ' Waits for the Progress handler to report Complete, as in FirmFROM.
            rsyncProcessing = True
            While (rsyncProcessing)
                System.Windows.Forms.Application.DoEvents()
            End While
            ' Same message priority as FirmFROM: VerifyClosed beats TransferDisconnected, which
            ' beats a bad login.
            If rsyncError = True Then
                DisplayMessage = Message6
                If BadPasswordOrLogin = 1 Then

                    DisplayMessage = Message3
                    If IsCAPSOn() Then DisplayMessage = Message3B
                End If

                If TransferDisconnected = 1 Then
                    DisplayMessage = Message4
                End If
                If VerifyClosed = 1 Then
                    DisplayMessage = Message5
                End If

                AddMessage(DisplayMessage)

                Exit Sub
            End If

            ' From here on, an exception makes the Catch print Message6.
            DisplayMessage = Message6 'send completed successfully
            WriteFileLog("FirmTo6")
            'move Work folder to Backup\toclient folder
            If Not MoveFolderWithSubfolders(WorkDir, BackupDir & "\toclient\") Then
                AddMessage(Message12)
                Exit Sub
            End If

            ' Any .qbw left in WorkDir is rechecked every 3 seconds. The loop gives up on the
            ' tenth pass, after 10 delays of 3 s (about 30 s), without setting flags. If WorkDir
            ' no longer exists, the loop ends at once.
            NumFiles = System.IO.Directory.GetFiles(WorkDir, "*.qbw").Length
            If NumFiles > 0 Then
                Iterations = 0
                While NumFiles > 0
                    If System.IO.Directory.Exists(WorkDir) Then
                        NumFiles = System.IO.Directory.GetFiles(WorkDir, "*.qbw").Length
                        If NumFiles > 0 Then
                            myDelay(3) 'wait 3 seconds for foreign program to release file handles/transfer DB file to client
                        End If
                        Iterations = Iterations + 1
                        If Iterations = 10 Then
                            AddMessage("ERROR: Files still exist in work folder" & Message0)
                            Exit Sub
                        End If
                    Else
                        NumFiles = 0
                    End If
                End While
            End If
            WriteFileLog("FirmTo7")
            ' FirmTo = 1 and FirmFrom = 0 close the cycle: the next Send is refused until another
            ' Retrieve sets FirmFrom again.
            ra.SetFlag("FirmTo", gUser, 1)
            ra.SetFlag("FirmFrom", gUser, 0)
            WriteFileLog("FirmTo8")
            AddMessage(Message9)
        Catch ex As Exception
            AddMessage(DisplayMessage)
            WriteFileLog(Err.Number)
            WriteFileLog(Err.Description)
            rsyncError = True 'function UnMarkReadOnly encountered an error
        End Try
    End Sub

    Public Sub Reconfigure_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Reconfigure.Click

        ' The setup dialog is blocked while a transfer's DoEvents loop is running, as the transfer
        ' buttons are.
        If NoClick = 0 Then
            frmSetupRemote.ShowBox()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")

        End If

    End Sub

    Public Sub Review_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Review.Click
        MyMessageBox.ShowBox("These files are only for Review" & vbLf & "Do not make any changes")

        openfileReviewDir.Start()
    End Sub

    ''' <summary>
    ''' Uploads RemoteTool.log, the file WriteFileLog appends to, and waits for Complete like a
    ''' transfer. The "Logs have been sent" box appears even when the log file does not exist. An
    ''' exception clears the wait flag and shows no box.
    ''' </summary>
    Public Sub Send_Log_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Send_Log.Click
        Try

            If File.Exists(My.Application.Info.DirectoryPath & "\RemoteTool.log") Then
                rsyncProcessing = True
                AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\RemoteTool.log")
                While (rsyncProcessing)
                    System.Windows.Forms.Application.DoEvents()
                End While
            End If
            MyMessageBox.ShowBox("Logs have been sent")
        Catch ex As Exception
            rsyncProcessing = False
        End Try
    End Sub

    Public Sub Splash_Client_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Splash_Client.Click

        ' Single and double quotes are stripped from gUser so it cannot end the quoted note='...'
        ' value; for example, a'b"c becomes abc.
        RunThisWithArgs("SelronoSOS.exe", "/s /i note='" & Replace(Replace(gUser, "'", ""), """", "") & "'")

    End Sub
    Public Sub TaskMgr_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles TaskMgr.Click

        RunThis("taskmgr.exe")

    End Sub

    Public Sub Test_Hosting_Port_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Test_Hosting_Port.Click

        ' Each port test button passes a fixed host and port to TestPort and only reports whether
        ' it returned True.
        If TestPort("hosting.transferhost.example", "10003") Then
            MyMessageBox.ShowBox("Tool can reach Hosting port")
        Else
            MyMessageBox.ShowBox("Tool CAN NOT reach Hosting port")
        End If

    End Sub
    Public Sub Test_NV_Port_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Test_NV_Port.Click

        If TestPort("netviewer1.transferhost.example", "8088") Then
            MyMessageBox.ShowBox("Tool can reach Netviewer port")
        Else
            MyMessageBox.ShowBox("Tool CAN NOT reach Netviewer port")
        End If

    End Sub
    Public Sub Test_Transfer_Port_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Test_Transfer_Port.Click

        If TestPort("rsync.transferhost.example", "9000") Then
            MyMessageBox.ShowBox("Tool can reach Transfer port")
        Else
            MyMessageBox.ShowBox("Tool CAN NOT reach Transfer port")
        End If

    End Sub
    Public Sub Tool_Version_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Tool_Version.Click

        MyMessageBox.ShowBox("Build: " & BuildDate & vbLf & "Compile Date: " & CompileDate)
    End Sub

    ''' <summary>
    ''' Writes one section of the report. If jrnlrow.dat exists, only that file is listed. Otherwise
    ''' every file, or only *.qbw under "QBWs only", is listed with its name, size in bytes and last
    ''' write time. A missing folder writes nothing, and an exception ends the section early without
    ''' any message. StreamRef is the writer owned by PutFirmInfoTxt's Using block.
    ''' </summary>
    Private Sub PutFolderInfo(TheFolder As String, TheFolderName As String, ByRef StreamRef As StreamWriter)
        Dim wfi As FileInfo
        Try
            If Directory.Exists(TheFolder) Then
                StreamRef.WriteLine("Files in " & TheFolderName & ": ")
                If File.Exists(TheFolder & "\jrnlrow.dat") Then
                    wfi = New FileInfo(TheFolder & "\jrnlrow.dat")
                    StreamRef.WriteLine(wfi.Name & " " & wfi.Length & " " & wfi.LastWriteTime)
                Else
                    Dim FilesPresent As String()
                    If gFilesToSend = "QBWs only" Then
                        FilesPresent = System.IO.Directory.GetFiles(TheFolder, "*.qbw")
                    Else
                        FilesPresent = System.IO.Directory.GetFiles(TheFolder)
                    End If

                    For Each filename As String In FilesPresent
                        Dim FileToTransfer = filename.Substring(TheFolder.Length + 1)
                        wfi = New FileInfo(filename)
                        StreamRef.WriteLine(wfi.Name & " " & wfi.Length & " " & wfi.LastWriteTime)
                    Next
                End If
                StreamRef.WriteLine()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report in the tool folder and closes it at End Using, so the whole file is on
    ''' disk before SendFile. It then waits for Complete and deletes the file. Every error is
    ''' swallowed, so a failed report never stops the transfer that called it. If the send throws,
    ''' the file is left in place.
    ''' </summary>
    Private Sub PutFirmInfoTxt(ByRef TextName As String)
        Try
            Dim fileName As String = My.Application.Info.DirectoryPath & "\" & TextName

            Using sw As StreamWriter = File.CreateText(fileName)
                sw.WriteLine("Build: " & BuildDate)
                sw.WriteLine("Compiled on " & CompileDate)
                sw.WriteLine()
                sw.WriteLine("Date and Time:")
                sw.WriteLine(GetTheDate())
                sw.WriteLine(GetTheTime())
                sw.WriteLine("Computer Name: " & Environ("COMPUTERNAME"))
                sw.WriteLine("User Name: " & Environ("USERNAME"))
                sw.WriteLine("Backup Folder: " & BackupDir)
                sw.WriteLine("Review Folder: " & ReviewDir)
                sw.WriteLine("Work Folder: " & WorkDir)
                sw.WriteLine("Tool Folder: " & My.Application.Info.DirectoryPath)
                sw.WriteLine("OS Folder: " & Environ("SYSTEMROOT"))
                sw.WriteLine("Desktop Folder: " & gDesktopDir)
                sw.WriteLine("Windows Version: " & Environment.OSVersion.ToString())
                sw.WriteLine("Port Up: " & gPortNumberUp)
                sw.WriteLine("Port Down: " & gPortNumberDown)
                sw.WriteLine()
                sw.WriteLine("Available space on Transfer Folder Drive" & ": " & GetAvailableDriveSpace(gDirectory))
                sw.WriteLine("Available space on Tool Folder Drive" & ": " & GetAvailableDriveSpace(My.Application.Info.DirectoryPath))
                sw.WriteLine()
                PutFolderInfo(WorkDir, "Working Folder", sw)
                PutFolderInfo(ReviewDir, "Review Folder", sw)
                PutFolderInfo(BackupDir & "\fromclient", "FromClient Backup Folder", sw)
                PutFolderInfo(BackupDir & "\toclient", "ToClient Backup Folder", sw)
            End Using
            AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\" & TextName)
            rsyncProcessing = True
            While (rsyncProcessing)
                System.Windows.Forms.Application.DoEvents()
            End While
            File.Delete(My.Application.Info.DirectoryPath & "\" & TextName)
        Catch Ex As Exception
        End Try
    End Sub

    Public Sub Update_Renamed_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Update_Renamed.Click

        OpenWebPage("http://www.transferhost.example/downloadfiles/SyncSecondarySetup.exe")
    End Sub


    Public Sub Working_Click( _
          ByVal eventSender As System.Object, _
          ByVal eventArgs As System.EventArgs) _
          Handles Working.Click
        MyMessageBox.ShowBox("Do not update files from a previous version")
        openfileTransferDir.Start()

    End Sub
    ''' <summary>
    ''' Turns each library progress event into a log line, progress bar updates and the shared flags
    ''' that the transfer methods read after their wait loops.
    ''' </summary>
    Private Sub AxRAClient1_Progress(ByVal sender As Object, ByVal e As AxSyncClientLib._IRAClientEvents_ProgressEvent) Handles AxRAClient1.Progress

        Dim state As String

        Select Case e.state

            Case SyncClientLib.State.stateComplete
                state = "Complete"
            Case SyncClientLib.State.stateError
                state = "Error"
            Case SyncClientLib.State.stateGenerating
                state = "Generating"
            Case SyncClientLib.State.stateReceiving
                state = "Receiving"
            Case SyncClientLib.State.stateSendingCopy
                state = "SendingCopy"
            Case SyncClientLib.State.stateSendingUpdates
                state = "SendingUpdates"
            Case SyncClientLib.State.stateStart
                state = "Start"
            Case SyncClientLib.State.stateUpdatesSent
                state = "UpdatesSent"
            Case SyncClientLib.State.stateWarning
                state = "Warning"

            Case Else
                state = "Unknown state: " & e.state.ToString()

        End Select

        ' SendingCopy events are the only state not logged.
        If state = "SendingCopy" Then
            'do not write out to log.  Too many progress messages will you disk space for a client on a slow mobile connection.
        Else
            WriteFileLog(DateTime.Now.ToString & " (" & state & ") File: " & e.filename & " Message: " & e.progressMessage & " Bytes: " & e.bytesTransferred.ToString)
        End If

        If e.state = SyncClientLib.State.stateComplete Then
            WriteFileLog("--------------- END ---------------")
            WriteFileLog("")
        End If
        ' At Generating, the code treats totalBytes as the number of files. It uses that as
        ' ProgressBar1's maximum, and UpdatesSent then steps the bar by one per file.
        If e.state = SyncClientLib.State.stateGenerating Then
            If e.totalBytes > 0 Then ProgressBar1.Maximum = e.totalBytes
            bWroteFile = False
            AddMessage("Total number of files = " & e.totalBytes) 'print total number of files
            AddMessage(Message2)
        Else
            If e.state = SyncClientLib.State.stateSendingCopy Then
                ' ProgressBar2 shows the percentage of the current file; for example, 2500 of
                ' 10000 bytes gives 25. The totalBytes > 0 check avoids dividing by zero.
                If e.totalBytes > 0 Then ProgressBar2.Value = CInt(CDbl(e.bytesTransferred) / CDbl(e.totalBytes) * CDbl(100))
                If bWroteFile = False Then
                    bWroteFile = True
                End If
            Else
                ' UpdatesSent fills ProgressBar2 and resets the three error classes. rsyncError is
                ' not reset here, so an earlier error in the same run still counts.
                If e.state = SyncClientLib.State.stateUpdatesSent Then
                    ProgressBar1.Value = ProgressBar1.Value + 1
                    ProgressBar2.Value = 100
                    bWroteFile = False
                    BadPasswordOrLogin = 0
                    TransferDisconnected = 0
                    VerifyClosed = 0
                Else
                    If e.state = SyncClientLib.State.stateReceiving Then
                        If e.totalBytes > 0 Then ProgressBar2.Value = CInt(CDbl(e.bytesTransferred) / CDbl(e.totalBytes) * CDbl(100))
                        If bWroteFile = False Then
                            bWroteFile = True
                        End If
                    Else
                        ' Every error event sets rsyncError. The text is then classified: an exact
                        ' match flags a bad login, and substring matches flag a dropped connection
                        ' or a file that could not be opened.
                        If e.state = SyncClientLib.State.stateError Then
                            rsyncError = True
                            If e.progressMessage = "The Username and/or Password is invalid." Then
                                BadPasswordOrLogin = 1
                            End If

                            If (InStr(e.progressMessage, "Connect method failed") > 0) Or (InStr(e.progressMessage, "The connection has been dropped") > 0) Or (InStr(e.progressMessage, "The socket is not connected") > 0) Then
                                TransferDisconnected = 1

                            End If
                            ' check Netviewer message below to see if it returns similar error
                            If (InStr(e.progressMessage, "Error receiving file checksums. The virtual circuit was reset") > 0) Then
                                TransferDisconnected = 1

                            End If
                            If (InStr(e.progressMessage, "Unable to open file for checksum creation") > 0) Then
                                VerifyClosed = 1

                            End If
                            If (InStr(e.progressMessage, "Error opening file for reading") > 0) Then
                                VerifyClosed = 1

                            End If

                        Else
                            ' Complete matches none of the earlier states, so it reaches this
                            ' branch after the END lines were logged above. This is the only place
                            ' in the handler that clears rsyncProcessing, which is what releases
                            ' every wait loop.
                            If e.state = SyncClientLib.State.stateComplete Then
                                ProgressBar1.Value = 0
                                ProgressBar2.Value = 0
                                rsyncProcessing = False
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Appends one line prefixed with Now, opening and closing the log on each call so every line
    ''' is on disk straight away. It uses file number 1, and any error is ignored so logging never
    ''' interrupts a transfer.
    ''' </summary>
    Private Sub WriteFileLog(ByRef msg As String)
        Try
            FileOpen(1, My.Application.Info.DirectoryPath & "\RemoteTool.log", OpenMode.Append)
            PrintLine(1, Now & " " & msg)
            FileClose(1)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sets UseEmptyDir for the rest of the session; nothing in this form sets it back to 0.
    ''' </summary>
    Private Sub SkipCompareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SkipCompareToolStripMenuItem.Click
        UseEmptyDir = 1
    End Sub
End Class
