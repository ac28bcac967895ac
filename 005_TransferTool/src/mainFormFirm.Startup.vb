' Sets up the firm-side transfer window. On load it checks that the RAS folder exists, centres the
' window, fills the client combo boxes with login prompts, configures the AxRAClient1 sync
' component with fixed server and directory settings, and calls SSInitialize. It then either calls
' Firm_Login or shows FirmLogin, depending on whether up.txt exists. AddMessage writes every
' status line both to the form's own status box and to ShowAllStatusBox. ChooseSyncFolder picks
' whichever of the user's review, fromclient or toclient folders holds the most recently written
' .qbw or .dat file.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports SyncClientLib

Partial Friend Class mainFormFirm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These controls are declared WithEvents so Handles clauses can bind to their events.
    ''' </summary>
    Private WithEvents Panel2 As System.Windows.Forms.Panel
    Private WithEvents TextBox5 As Label
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents TextBox4 As Label
    Private WithEvents txtExploreFolders2 As Label
    Private WithEvents btnTransferExploreFolders2 As System.Windows.Forms.Button
    Private WithEvents groupBoxSS1 As Panel
    Private WithEvents btnFavorites As Button
    Private WithEvents btnAll As Button
    Private WithEvents tvAll As TreeView
    Private WithEvents groupBoxSS2 As Panel
    Private WithEvents lvSecureSend As ListView
    Private WithEvents chName As ColumnHeader
    Private WithEvents chSize As ColumnHeader
    Private WithEvents chModified As ColumnHeader
    Private WithEvents chType As ColumnHeader
    Private WithEvents chLocation As ColumnHeader
    Private WithEvents btnDelete As Button
    Private WithEvents btnClear As Button
    Private WithEvents btnSecureSend As Button
    Private WithEvents iconList As ImageList
    Private WithEvents cbSRClientList As ComboBox
    Private WithEvents btnSelect As Button
    Public WithEvents lblTotalProgress As Label
    Public WithEvents TotalProgressBar As ProgressBar

    ''' <summary>
    ''' Each property is set in order inside one Try, so if any assignment throws, the properties
    ''' after it keep their previous values and only a generic message is shown.
    ''' </summary>
    Private Sub UpdateRAClient()
        Try
            With AxRAClient1
                .ServerName = "rsync.transfer-server.example" 'Server name property
                ' Convert.ToInt32 throws on a non-numeric gPortNumberUp, which jumps straight to
                ' the Catch before the certificate and directories are set.
                .ServerPort = Convert.ToInt32(gPortNumberUp) 'Server port property
                .CertificateName = "SelriNix" 'Certificate to be used property
                .BlockSize = 5000 'Block size property
                .Algorithm = StrongAlgorithm.None 'Security level property (none)
                .ReceiveTimeout = 600000 'timeout value for waiting for requested data to be received
                .SyncDirectory = "C:\Accounting Data" 'Directory that will be used to push
                .PullDirectory = "C:\Accounting Data" 'Directory used to pull & store updates in
                .ArchiveName = "archive.zip" 'Zip file name to be used to archive files before sending
                .FileFilters = "*" 'Filetypes to be synchronized
                .Recurse = False ' Recurse directories, or not
            End With
        Catch ex As Exception
            MyMessageBox.ShowBox("Error with rsync library registration")
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: the placeholders and sync settings are in place before the form is shown
    ''' and before either login path runs.
    ''' </summary>
    Private Sub mainFormFirm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' A missing RAS folder is only reported, and loading continues regardless.
        If Not Directory.Exists(RASFolder) Then
            MyMessageBox.ShowBox("RAS Folder Does Not Exist")
            AddMessage("RAS Folder Does Not Exist")
        End If

        ' Centres the form on the primary screen, e.g. width 1920 and form width 800 give x = 960
        ' - 400 = 560; the fractional result is converted to Integer under Option Strict Off.
        Location = New Point(My.Computer.Screen.Bounds.Size.Width / 2 - Me.Width / 2,
                             My.Computer.Screen.Bounds.Size.Height / 2 - Me.Height / 2)

        ' Each combo box gets one prompt item selected at index 0, so it shows text until login
        ' replaces its contents.
        cbRetrieves.Items.Add("Login to see clients to be retrieved")
        cbRetrieves.SelectedIndex = 0
        cbSends.Items.Add("Login to see clients to send")
        cbSends.SelectedIndex = 0
        cboClients.Items.Add("Login to see clients to be retrieved")
        cboClients.SelectedIndex = 0
        cbSRClientList.Items.Add("Login to see clients to be retrieved")
        cbSRClientList.SelectedIndex = 0
        UpdateRAClient()

        statusBox.Text = "The RAS Folder is " & RASFolder & vbNewLine & _
                         "Double click to expand this text box" & vbNewLine

        SSInitialize()

        'Show Login instead if not logged in
        If System.IO.File.Exists("up.txt") Then
            ' up.txt is looked up relative to the current working directory; when present, login
            ' runs before the form is shown and the login group box is hidden.
            Firm_Login()
            gbLogin.Visible = False
            Me.Show()

        Else
            Me.Show()

            ' The main form is shown first so the login form opens over it.
            FirmLogin.ShowForm()
        End If

    End Sub

    ''' <summary>
    ''' The parameter is untyped, so it is Object. Each message gets a CRLF, and the caret moves to
    ''' the end so the newest line stays visible. ClearMessageBox empties only the local box, not
    ''' the ShowAllStatusBox copy.
    ''' </summary>
    Sub AddMessage(ByRef messageText)
        statusBox.Text = statusBox.Text & messageText & Chr(13) & Chr(10)
        statusBox.SelectionStart = statusBox.Text.Length
        statusBox.ScrollToCaret()
        ShowAllStatusBox.statusBox.AppendText(messageText & Chr(13) & Chr(10))
    End Sub

    Sub ClearMessageBox()
        statusBox.Clear()
    End Sub

    ''' <summary>
    ''' Starts with the review folder and a 1000-day threshold, so files older than that never
    ''' count. A later folder wins only on a strictly smaller age, so ties favour review, then
    ''' fromclient, then toclient. Example: review file 3 days old, fromclient 1 day, toclient 1 day
    ''' gives fromclient.
    ''' </summary>
    Private Function ChooseSyncFolder()
        Try

            Dim icomparedates As Object = 1000

            Dim scheduleFolder As Object = gReviewDirectory & "\" & gUser


            Dim datLastBackupDate As Date
            Dim datValue As Date = Date.Today
            Dim icometric As Object

            Dim files() As String
            Dim file As String
            If Directory.Exists(gReviewDirectory & "\" & gUser) Then
                files = GlobalFunctions.GetFilesMultipleExt(gReviewDirectory & "\" & gUser, "*.qbw|*.dat")
                For Each file In files
                    datLastBackupDate = System.IO.File.GetLastWriteTime(file)
                    ' DateDiff with a Day interval counts calendar-day boundaries crossed, so a
                    ' file written today scores 0 and a future-dated file scores negative.
                    icometric = DateDiff(DateInterval.Day, datLastBackupDate, datValue, FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
                    ' Review-folder files never change scheduleFolder; they only lower the
                    ' threshold the backup folders must beat.
                    If icometric < icomparedates Then
                        icomparedates = icometric
                    End If

                Next file
            End If

            If Directory.Exists(gBackupDirectory & "\" & gUser & "\fromclient\") Then
                files = GlobalFunctions.GetFilesMultipleExt(gBackupDirectory & "\" & gUser & "\fromclient\", "*.qbw|*.dat")
                For Each file In files
                    datLastBackupDate = System.IO.File.GetLastWriteTime(file)
                    icometric = DateDiff(DateInterval.Day, datLastBackupDate, datValue, FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
                    If icometric < icomparedates Then
                        icomparedates = icometric
                        scheduleFolder = gBackupDirectory & "\" & gUser & "\fromclient\"
                    End If

                Next file
            End If

            If Directory.Exists(gBackupDirectory & "\" & gUser & "\toclient\") Then
                files = GlobalFunctions.GetFilesMultipleExt(gBackupDirectory & "\" & gUser & "\toclient\", "*.qbw|*.dat")
                For Each file In files
                    datLastBackupDate = System.IO.File.GetLastWriteTime(file)
                    icometric = DateDiff(DateInterval.Day, datLastBackupDate, datValue, FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
                    If icometric < icomparedates Then
                        icomparedates = icometric
                        scheduleFolder = gBackupDirectory & "\" & gUser & "\toclient\"
                    End If

                Next file
            End If

            ' With no As clause the function returns Object, here always a path string.
            ChooseSyncFolder = scheduleFolder
        Catch ex As Exception
            ' Any failure, such as an unreadable folder, falls back to the review folder.
            ChooseSyncFolder = gReviewDirectory & "\" & gUser
        End Try

    End Function
End Class
