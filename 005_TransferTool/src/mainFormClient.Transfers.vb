' Runs the client side of a file sync. On load, the form sets up the sync component with fixed
' settings and hides or shows controls depending on the config file name. The SRD, RWD and SWD
' entry points check the password box and the shared NoClick busy flag before starting a transfer.
' SendDataOnly runs several checks, archives and copies the data, then calls Push. It pumps
' messages until rsyncProcessing is cleared and then turns the outcome flags into a status
' message. Results are written through AddMessage to both status boxes.
Imports System.ComponentModel

Imports System.IO
Imports System.Runtime.InteropServices

Imports System.Diagnostics
Imports Newtonsoft.Json


Partial Friend Class mainFormClient
    Inherits System.Windows.Forms.Form


    Private WithEvents tvAll As TreeView


    Private WithEvents gbReconfigure As System.Windows.Forms.Panel
    Private WithEvents txtReconfigure As System.Windows.Forms.Label
    Private WithEvents btnReconfigure As System.Windows.Forms.Button
    ''' <summary>
    ''' Public, so code outside this form can update the per-file progress display during a
    ''' transfer.
    ''' </summary>
    Public WithEvents FileProgressBar As System.Windows.Forms.ProgressBar
    Public WithEvents lblFileProgress As System.Windows.Forms.Label
    Private WithEvents imgList32x32 As System.Windows.Forms.ImageList
    Private WithEvents Label1 As Label
    Private WithEvents btnSecureRetrieve As Button
    Public WithEvents btnOpenLeftSide As Button
    Private WithEvents btnMyDocuments As Button
    Private WithEvents iconList As ImageList
    Public WithEvents lblTotalProgress As Label
    Public WithEvents TotalProgressBar As ProgressBar



    Private Sub UpdateRAClient()

        ' Applies fixed connection and sync settings to the component. Any exception raised while
        ' setting them is shown as a single message box instead of stopping form load.
        Try
            Me.AxRAClient1.ServerName = "rsync.sync-host.example"
            Me.AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp)
            Me.AxRAClient1.CertificateName = "SyncServer"
            Me.AxRAClient1.Username = gUser
            Me.AxRAClient1.BlockSize = 5000
            Me.AxRAClient1.Algorithm = SyncClientLib.StrongAlgorithm.MD4
            Me.AxRAClient1.ReceiveTimeout = 600000
            Me.AxRAClient1.SyncDirectory = "C:\Accounting Data"
            Me.AxRAClient1.PullDirectory = "C:\Accounting Data"
            Me.AxRAClient1.ArchiveName = "archive.zip"
            Me.AxRAClient1.FileFilters = "*"
            ' The file filter is "*" unless the send mode is "QBWs only", in which case only *.qbw
            ' files are synced.
            If gFilesToSend = "QBWs only" Then
                Me.AxRAClient1.FileFilters = "*.qbw"
            End If
            Me.AxRAClient1.Recurse = False
        Catch ex As Exception
            MyMessageBox.ShowBox("Error with rsync library registration")
        End Try
    End Sub

    Private Sub mainFormClient_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load

        ' With the config file "clremote.cfg" every control stays visible. Any other config name
        ' retitles the form and hides the secure-share controls.
        If ConfigFileName = "clremote.cfg" Then
        Else
            Me.Text = "Sync Primary Tool"
            groupBoxSS1.Visible = False
            groupBoxSS2.Visible = False
            btnFavFolders.Visible = False
            btnSelect.Visible = False
            SSProgressBar.Visible = False
            Label10.Visible = False
            Panel1.Visible = False
            btnSecureRetrieve.Visible = False
            btnOpenLeftSide.Visible = False
        End If

        ' Centres the form on the screen. For example, a 1920x1080 screen and an 800x600 form give
        ' the location (560, 240).
        Location = New Point((My.Computer.Screen.Bounds.Size.Width / 2) - (Me.Width / 2), (My.Computer.Screen.Bounds.Size.Height / 2) - (Me.Height / 2))
        ' If either printer-driver catalog file exists, the install button is hidden.
        If System.IO.File.Exists("C:\Program Files (x86)\Selrono\Selrono Remote\Server\Driver\STPrinter\stprinter.cat") Then
            btnInstallSplashPrinter.Visible = False
        End If
        If System.IO.File.Exists("C:\Windows\System32\DriverStore\FileRepository\stprinter.inf_amd64_6614690b0487d38a\stprinter.cat") Then
            btnInstallSplashPrinter.Visible = False
        End If

        ' The component is configured before the status text and SSInitialize run, so later code
        ' sees these settings.
        UpdateRAClient()
        statusBox.Text = "My Client ID is " & gUser & vbNewLine & "Double click to expand this text box" & vbNewLine

        If Not Directory.Exists(gDirectory) Then
            AddMessage(Message10)
        End If

        SSInitialize()

        ' If the server update flag is 1, the update page opens. Any failure is swallowed so
        ' loading still completes.
        Try
            Dim ra As New RASAPIInteract
            If ra.GetFlag("UpdateFlag", gUser) = 1 Then
                GlobalFunctions.OpenWebPage("https://clients.sync-host.example/ClientsAndFirms/Clients/UpdateTool/" & gUser)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' The text is joined with &amp; and a CR LF, then added to both statusBox and
    ''' ShowAllStatusBox. The caret is moved to the end so the newest line scrolls into view.
    ''' </summary>
    Public Sub AddMessage(ByRef messageText As Object)

        statusBox.Text = statusBox.Text & messageText & vbCr & vbLf
        statusBox.SelectionStart = statusBox.Text.Length
        statusBox.ScrollToCaret()
        ShowAllStatusBox.statusBox.AppendText(messageText & vbCr & vbLf)

    End Sub

    ''' <summary>
    ''' Clears only statusBox. ShowAllStatusBox keeps the full history.
    ''' </summary>
    Public Sub ClearMessageBox()
        statusBox.Clear()
    End Sub

    Public Sub SRD()
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If

        ' Guards against reentry. The transfer loop calls DoEvents, so buttons can still be
        ' clicked while a send is running.
        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If

        ClearMessageBox()

        gPassword = password.Text

        ' NoClick stays 1 for the whole send. The FormClosing handler checks it to block closing
        ' the form.
        NoClick = 1

        SendDataOnly()

        NoClick = 0

    End Sub

    Private Sub SendDataOnly()

        Try

            Dim ra As New RASAPIInteract

            Try
                ' Ends every process named qbw32 and waits for each to exit, so its files are
                ' released before the lock check. Errors here are ignored.
                Dim mqb As Process() = System.Diagnostics.Process.GetProcessesByName("qbw32")
                For Each p As Process In mqb
                    p.Kill()
                    p.WaitForExit()
                Next
            Catch ex As Exception

            End Try

            ReviewOrWorking = "Review"

            AddMessage(Message1)

            ' The password and port are set again on each send, because gPassword is read from the
            ' text box at click time.
            AxRAClient1.Password = gPassword

            AxRAClient1.ServerPort = Convert.ToInt32(gPortNumberUp)

            rsyncError = False
            WriteFileLog("Sendonly 1")

            ' Each early Exit Sub returns to SRD, which resets NoClick to 0.
            If Not Directory.Exists(gDirectory) Then
                AddMessage(Message10)
                Exit Sub
            End If

            Dim lFiles As Integer
            ' GetFiles only counts the top level of gDirectory, which matches Recurse = False on
            ' the component.
            If gFilesToSend = "QBWs only" Then
                lFiles = Directory.GetFiles(gDirectory, "*.qbw").Length
            Else
                lFiles = Directory.GetFiles(gDirectory).Length
            End If

            Dim paternF As String
            If gFilesToSend = "QBWs only" Then
                paternF = "*.qbw"
            Else
                paternF = "*.*"
            End If

            ' Any locked file matching the pattern stops the send with Message5.
            If GlobalFunctions.CheckFileLocks(gDirectory, paternF) Then
                AddMessage(Message5)
                Exit Sub
            End If

            ' If either server flag, ClientTo or FirmTo, is 1, the send stops with Message7.
            If ra.GetFlag("ClientTo", gUser) = 1 Then
                AddMessage(Message7)
                Exit Sub
            End If

            If ra.GetFlag("FirmTo", gUser) = 1 Then
                AddMessage(Message7)
                Exit Sub
            End If
            WriteFileLog("Sendonly 2")

            If lFiles = 0 Then
                AddMessage(Message8)
                Exit Sub
            End If

            CheckForLiveFiles()

            ' Moves *.ptb and *.qbb files out of the data folder into ArchiveDir before the backup
            ' copy is made.
            GlobalFunctions.MoveFilesWithWildCard(gDirectory, ArchiveDir, "*.ptb")
            GlobalFunctions.MoveFilesWithWildCard(gDirectory, ArchiveDir, "*.qbb")

            WriteFileLog("Sendonly 3")

            PutInfoTxt("clientinfo.txt")
            WriteFileLog("Sendonly 4")

            DisplayMessage = Message5

            AddMessage("Backing up the data")

            GlobalFunctions.UnMarkReadOnly(BackupDir)
            GlobalFunctions.UnMarkReadOnly(gDirectory)

            SendFromBackup = 0
            ' When the server flag SendFromBackup is 1, the backup folder is archived and
            ' refreshed, and that folder becomes the sync source.
            SendFromBackup = ra.GetFlag("SendFromBackup", gUser)
            If SendFromBackup = 1 Then
                moveBackup.RefreshFileLists()
                moveBackup.ArchiveAll()
                PutInfoTxt("clientinfo.txt")

            End If

            If gFilesToSend = "QBWs only" Then
                ' Copies to BackupDir only when NeedsCopyToBackupFolder says it is needed. A
                ' failed copy stops the send with Message12.
                If NeedsCopyToBackupFolder("*.qbw") Then
                    If Not GlobalFunctions.CopyFilesWithWildCard(gDirectory, BackupDir & "\", "*.qbw") Then
                        AddMessage(Message12)
                        Exit Sub
                    End If
                End If
            Else
                If NeedsCopyToBackupFolder("*.*") Then
                    If Not GlobalFunctions.CopyFilesWithWildCard(gDirectory, BackupDir & "\", "*.*") Then
                        AddMessage(Message12)
                        Exit Sub
                    End If
                End If
            End If

            GlobalFunctions.MarkReadOnly(BackupDir)

            WriteFileLog("Sendonly 5")

            PutInfoTxt("clientinfo.txt")
            ClearTransferErrors()

            WriteFileLog("Sendonly 6")

            ' DisplayMessage is what the outer Catch shows. Failures before this line show
            ' Message5, and failures after it show Message4.
            DisplayMessage = Message4

            WriteFileLog("Sendonly 7")


            ' Syncing from BackupDir leaves the live folder free, which is why the user may open
            ' the program in this branch but not in the other.
            If SendFromBackup = 1 Then
                AddMessage("You may now open your accounting program...Do not close the Tool but you may minimize it")

                WriteFileLog("SyncDirectory = " & BackupDir)
                WriteFileLog("PullDirectory = " & BackupDir)
                AxRAClient1.SyncDirectory = BackupDir
                AxRAClient1.PullDirectory = BackupDir

            Else
                AddMessage("Do not open accounting program till transfer completes")

                WriteFileLog("SyncDirectory = " & gDirectory)
                WriteFileLog("PullDirectory = " & gDirectory)
                AxRAClient1.SyncDirectory = gDirectory
                AxRAClient1.PullDirectory = gDirectory

            End If


            WriteFileLog("Sendonly 8")

            AxRAClient1.Push("SRD")

            WriteFileLog("Sendonly 9")

            rsyncProcessing = True

            ' This loop never changes rsyncProcessing itself, so the flag must be cleared by code
            ' that runs while DoEvents processes messages.
            While rsyncProcessing = True
                System.Windows.Forms.Application.DoEvents()
            End While

            ' Later checks override earlier ones. For example, if BadPasswordOrLogin and
            ' VerifyClosed are both 1, Message5 is shown. Message3B replaces Message3 when Caps
            ' Lock is on.
            If rsyncError = True Then

                DisplayMessage = Message6

                If BadPasswordOrLogin = 1 Then
                    DisplayMessage = Message3
                    If GlobalFunctions.IsCAPSOn() = True Then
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

            Else

                WriteFileLog("Sendonly 10")

                ' On success, the server is told a send-only transfer finished. SendFromBackup is
                ' reset so the next send uses the live folder unless the server sets the flag
                ' again.
                ra.SetFlag("SendOnly", gUser, 1)

                WriteFileLog("Sendonly 14")

                If SendFromBackup = 1 Then
                    ra.SetFlag("SendFromBackup", gUser, 0)
                End If


                ClearMessageBox()

                AddMessage(Message9)

            End If

        Catch ex As Exception
            ' Shows the last assigned DisplayMessage, logs the error number and description, and
            ' marks the run as failed.
            AddMessage(DisplayMessage)
            WriteFileLog(CStr(Err.Number))
            WriteFileLog(Err.Description)
            rsyncError = True
        End Try
    End Sub

    Private Sub btnFavFolders_Click(eventSender As Object, eventArgs As EventArgs) Handles btnFavFolders.Click
        SSFavFolders.Show()
    End Sub

    Private Sub mainFormClient_FormClosing(eventSender As Object, eventArgs As FormClosingEventArgs) Handles Me.FormClosing

        ' While a transfer is running, closing the form is cancelled and the ExitContinue box is
        ' shown.
        If NoClick = 1 Then
            eventArgs.Cancel = True
            ExitContinue.ShowBox()
        End If

    End Sub

    Public Sub RWD()
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If


        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If

        ClearMessageBox()

        gPassword = password.Text

        ' Same guard pattern as SRD, but it runs ClientFROM to receive data.
        NoClick = 1

        ClientFROM()

        NoClick = 0

    End Sub

    Public Sub SWD()
        If password.Text = "" Then
            MyMessageBox.ShowBox("Please enter a password")
            Exit Sub
        End If


        If NoClick = 1 Then
            MyMessageBox.ShowBox("You can not use this button" & vbLf & "while a transfer is in progress")
            Exit Sub
        End If

        ClearMessageBox()

        gPassword = password.Text

        ' Stores the password but does not set NoClick. The modal SWDContinue dialog takes over
        ' from here.
        SWDContinue.ShowDialog()

    End Sub

End Class
