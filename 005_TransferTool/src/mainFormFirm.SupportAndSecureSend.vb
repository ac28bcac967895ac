Imports System.IO

Partial Class mainFormFirm
    Inherits System.Windows.Forms.Form

    Private Sub btnSupportDiagsLogs_Click(sender As Object, e As EventArgs) Handles btnSupportDiagsLogs.Click
        If username.Text = "" Then
            MyMessageBox.ShowBox("Please indicate ID in Transfer Accounting Data tab")
            Exit Sub
        End If
        Try
            If File.Exists(My.Application.Info.DirectoryPath & "\FirmTool.log") Then
                If username.Text <> "" Then
                    rsyncProcessing = True
                    AxRAClient1.Username = username.Text
                    AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\FirmTool.log")

                    Do While rsyncProcessing
                        Application.DoEvents()
                    Loop
                End If
            End If
            myDelay(2)
            If File.Exists(My.Application.Info.DirectoryPath & "\receiver.log") Then
                If username.Text <> "" Then
                    rsyncProcessing = True
                    AxRAClient1.Username = username.Text
                    AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\receiver.log")

                    Do While rsyncProcessing
                        Application.DoEvents()
                    Loop
                End If
            End If
            gUser = RemoveLeadingZeros(username.Text)
            PutFirmInfoTxt("senddiagsfirm.txt")

            MyMessageBox.ShowBox("Logs have been sent")
        Catch ex As Exception
            rsyncProcessing = False
            MyMessageBox.ShowBox("Logs could not be sent" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub btnSupportTransferPort_Click(sender As Object, e As EventArgs) Handles btnSupportTransferPort.Click
        If TestPort("rsync.vendorhost.example", "9000") Then
            MyMessageBox.ShowBox("Connectivity to Transfer service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Transfer service FAILED contact support")
        End If
    End Sub

    Private Sub btnSupportSecureSendPort_Click(sender As Object, e As EventArgs) Handles btnSupportSecureSendPort.Click
        If TestPort("ssapi.vendorhost.example", "443") Then
            MyMessageBox.ShowBox("Connectivity to Secure Send service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Secure Send service FAILED contact support")
        End If
    End Sub

    Private Sub btnSupportHostingPort_Click(sender As Object, e As EventArgs) Handles btnSupportHostingPort.Click
        If TestPort("hosting2.vendorhost.example", "443") Then
            MyMessageBox.ShowBox("Connectivity to Hosting service is successful")
        Else
            MyMessageBox.ShowBox("Connectivity to Hosting service FAILED contact support")
        End If
    End Sub

    Private Sub btnLORVIROMgmt_Click(sender As Object, e As EventArgs) Handles btnRASMgmt.Click
        If RASAPI_LoggedIn Then
            Process.Start("https://firms.vendorhost.example/ClientsAndFirms/Firms/LoginPage/" & Uri.EscapeDataString(_strUsername) & "/" & Uri.EscapeDataString(_strPassword) & "/Home")
        Else
            MyMessageBox.ShowBox("Click Login button above")
        End If
    End Sub

    Private Sub btnSelrono_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSelrono.Click
        If File.Exists("C:\Program Files (x86)\Selrono\Selrono Remote\Client for STB\clientoobe.exe") Then
            RunThis("C:\Program Files (x86)\Selrono\Selrono Remote\Client for STB\clientoobe.exe")
        Else
            RunThis("Selrono_Business_Win_INSTALLER.exe")
        End If
    End Sub

    Private Sub btnNV_Click(sender As Object, e As EventArgs) Handles btnNV.Click
        RunThis("netviewerB_o2o$vtnr=26837.exe")
    End Sub

    Private Sub btnSplashClient_Click(sender As Object, e As EventArgs) Handles btnSplashClient.Click
        RunThisWithArgs("SelronoSOS.exe", "/s /i")
    End Sub

    Private Sub btnNVClient_Click(sender As Object, e As EventArgs) Handles btnNVClient.Click
        RunThis("nvClient.exe")
    End Sub

    Sub Explore_Temp_Folder_Click(eventSender As Object, eventArgs As EventArgs) Handles Explore_Temp_Folder.Click
        RunThis(TempFolder)
    End Sub

    Sub Explore_Tool_Folder_Click(eventSender As Object, eventArgs As EventArgs) Handles Explore_Tool_Folder.Click
        RunThis(My.Application.Info.DirectoryPath)
    End Sub

    Sub Instructions_Click(eventSender As Object, eventArgs As EventArgs) Handles Instructions.Click
        OpenWebPage("https://www.vendorhost.example/HomePage/FirmTool")
    End Sub

    Sub Reconfigure_Click(eventSender As Object, eventArgs As EventArgs) Handles Reconfigure.Click
        If NoClick = 0 Then
            frmSetupFirm.ShowBox()
        Else
            MyMessageBox.ShowBox("You can not use this utility" & vbLf & "while a transfer is in progress")
        End If
    End Sub

    Sub Remove_Encrypted_Passwords_Click(eventSender As Object, eventArgs As EventArgs) Handles Remove_Encrypted_Passwords.Click
        File.Delete("up.txt")
        gbLogin.Visible = True
    End Sub

    Sub TaskMgr_Click(eventSender As Object, eventArgs As EventArgs) Handles TaskMgr.Click
        RunThis("taskmgr.exe")
    End Sub

    Sub Tool_Version_Click(eventSender As Object, eventArgs As EventArgs) Handles Tool_Version.Click
        MyMessageBox.ShowBox("Build: " & BuildDate & vbLf & "Compile Date: " & CompileDate)
    End Sub

    Sub Update_Renamed_Click(eventSender As Object, eventArgs As EventArgs) Handles Update_Renamed.Click
        OpenWebPage("https://www.vendorhost.example/downloadfiles/SyncFirmSetup.exe")
    End Sub

    Sub ShowIDPassword_Click(eventSender As Object, eventArgs As EventArgs) Handles ShowClientIDPasswordEntry.Click
        lblClientID.Visible = True
        lblClientPwd.Visible = True
        username.Visible = True
        password.Visible = True
    End Sub

    Private Sub RASAPI_Login()
        Dim ra As RASAPIInteract
        Dim l As RASAPIData.loginDta

        Try
            ra = New RASAPIInteract
            If LoginToken = "" Then
                l = New RASAPIData.loginDta
                l = ra.APILogin(_strUsername, _strPassword)
                LoginToken = l.tokenString
                RASAPI_LoggedIn = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RefreshcbRetrieves()
        Dim ra As RASAPIInteract

        Try
            Cursor.Current = Cursors.WaitCursor
            ra = New RASAPIInteract

            RetrieveList = ra.ClientRetrieves(LoginToken)
            cbRetrieves.Items.Clear()
            If RetrieveList.Count = 0 Then
                cbRetrieves.Items.Add("No Pending Clients")
            Else
                cbRetrieves.Items.Add("Select a Pending Client ...")
                For Each client In RetrieveList
                    cbRetrieves.Items.Add(client.id & " - " & client.companyName)
                Next
            End If
            cbRetrieves.SelectedIndex = 0
        Catch ex As Exception
            ' A firm that has not signed in to the portal has no list to fetch: a transfer still
            ' runs this after the ID and password were typed in.
            If LoginToken <> "" Then MyMessageBox.ShowBox("Pending clients could not be retrieved" & vbCrLf & ex.Message)
        End Try
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub btnRefreshcbRetrieves_Click(sender As Object, e As EventArgs) Handles btnRefreshcbRetrieves.Click, btnRefreshcbRetrieves.DoubleClick
        If Not RASAPI_LoggedIn Then
            Exit Sub
        End If

        RefreshcbRetrieves()
    End Sub

    Private Sub cbRetrieves_Change(sender As Object, e As EventArgs) Handles cbRetrieves.SelectedIndexChanged
        Dim SelectedClient As String

        If cbRetrieves.SelectedItem Is Nothing Then
            Exit Sub
        End If
        SelectedClient = cbRetrieves.SelectedItem.ToString
        For Each client In RetrieveList
            If SelectedClient = client.id & " - " & client.companyName Then
                username.Text = client.id
                password.Text = client.password
            End If
        Next
    End Sub


    Private Sub btnTransferExploreFolders2_Click(sender As Object, e As EventArgs) Handles btnTransferExploreFolders2.Click
        RunThis(RASFolder & "\documents")
    End Sub

    Public Sub Firm_Login()
        PleaseWait.Show()
        Application.DoEvents()
        Try
            Dim enc As New PasswordEncoder.pwdEncode
            Dim up As String

            If File.Exists("up.txt") Then
                Using sr As StreamReader = File.OpenText("up.txt")
                    up = sr.ReadLine
                    _strUsername = enc.DecryptWithByteArray(up)
                    up = sr.ReadLine
                    _strPassword = enc.DecryptWithByteArray(up)
                End Using
            Else
            End If

            SS_Login()
            RASAPI_Login()
            If LoginToken = "" Then
                Throw New Exception
            End If

            RefreshcbRetrieves()
            RefreshcbSends()

            If File.Exists("up.txt") Then
            Else
                Dim u As String = enc.EncryptWithByteArray(_strUsername)
                Dim p As String = enc.EncryptWithByteArray(_strPassword)

                Using outputFile As New StreamWriter("up.txt")
                    outputFile.WriteLine(u)
                    outputFile.WriteLine(p)
                End Using
            End If

            gbLogin.Visible = False

        Catch ex As Exception
            MyMessageBox.ShowBox("Firm username/password was not correct" & vbCrLf & "Or connection to LORVIRO database is down")
        End Try
        PleaseWait.Hide()

    End Sub

    Private Sub btnFirmLogin_Click(sender As Object, e As EventArgs)
        Firm_Login()
    End Sub

    Private Sub RefreshcbSends()
        Dim ra As RASAPIInteract
        Dim l As RASAPIData.loginDta

        Try
            Cursor.Current = Cursors.WaitCursor
            ra = New RASAPIInteract
            If LoginToken = "" Then
                l = New RASAPIData.loginDta
                l = ra.APILogin(_strUsername, _strPassword)
                LoginToken = l.tokenString
            End If

            SendList = ra.ClientSends(LoginToken)
            cbSends.Items.Clear()
            If SendList.Count = 0 Then
                cbSends.Items.Add("No Pending Clients")
            Else
                cbSends.Items.Add("Select a Pending Client ...")
                For Each client In SendList
                    cbSends.Items.Add(client.id & " - " & client.companyName)
                Next
            End If
            cbSends.SelectedIndex = 0
        Catch ex As Exception

        End Try
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub btnRefreshcbSends_Click(sender As Object, e As EventArgs) Handles btnRefreshcbSends.Click, btnRefreshcbSends.DoubleClick
        If Not RASAPI_LoggedIn Then
            Exit Sub
        End If

        RefreshcbSends()
    End Sub

    Private Sub cbSends_Change(sender As Object, e As EventArgs) Handles cbSends.SelectedIndexChanged
        Dim SelectedClient As String

        If cbSends.SelectedItem Is Nothing Then
            Exit Sub
        End If
        SelectedClient = cbSends.SelectedItem.ToString
        For Each client In SendList
            If SelectedClient = client.id & " - " & client.companyName Then
                username.Text = client.id
                password.Text = client.password
            End If
        Next
    End Sub


    Private Sub LoginToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If File.Exists("up.txt") Then
            Firm_Login()
        Else
            tabGlobalLORVIROControl.SelectedIndex = 2
        End If
    End Sub

    Private Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        FirmLogin.ShowForm()
    End Sub


    Private Sub ShowFullStatusBox(sender As Object, e As EventArgs) Handles statusBox.DoubleClick
        ShowAllStatusBox.ShowBox(statusBox.Text)
    End Sub

    Private Sub HostedToolStripDown()
        Instructions.Visible = False
        btnLORVIROMgmt.Visible = False
        txtLORVIROMgmt.Visible = False
        btnSupportTicket.Visible = False
        txtSupportTicket.Visible = False
        tabGlobalDesktopSharing.Visible = False
        tabGlobalLORVIROControl.Controls.Remove(tabGlobalDesktopSharing)
        TaskMgr.Visible = False
        Explore_Tool_Folder.Visible = False
        Update_Renamed.Visible = False
    End Sub

    Private Sub btnSecureSend_Click(sender As Object, e As EventArgs) Handles btnSecureSend.Click
        If Not cbSRClientList.Text = "Select a Pending Client ..." Then
            ClearMessageBox()
            SendFiles()
        Else
            MyMessageBox.ShowBox("Select a client from the drop down menu")
        End If

    End Sub

    Private Sub SendFiles()
        Dim outputFile As StreamWriter
        Dim outputFilelast As StreamWriter
        Dim up_ResultDetails As String = ""
        Dim fileCount As Integer = 0

        If lvSecureSend.Items.Count > 0 Then

            Try
                outputFile = File.AppendText(My.Application.Info.DirectoryPath & "\sender.SR.log")
                outputFilelast = File.AppendText(My.Application.Info.DirectoryPath & "\sender.SR.last.log")

                MakeDiagsHeader()

                For Each x In DiagsHeader
                    outputFile.WriteLine(x)
                Next

                outputFile.WriteLine("")
                outputFile.WriteLine("ID: " & SRusername)
                outputFile.WriteLine("")

                For Each x In DiagsHeader
                    outputFilelast.WriteLine(x)
                Next

                outputFilelast.WriteLine("")
                outputFilelast.WriteLine("ID: " & SRusername)
                outputFilelast.WriteLine("")

                Cursor = Cursors.WaitCursor

                outputFile.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " SendLogin()")
                AddMessage(Message2)

                Dim rootFolder As String = "Secure Send " & DateTime.Now.ToString("yyyy-MM-dd hh-mm tt") & "/"

                Dim allPaths As New List(Of String)()
                For Each objListViewItem As ListViewItem In lvSecureSend.Items
                    allPaths.Add(objListViewItem.Text.Replace("\", "/"))
                Next

                outputFile.WriteLine(DateTime.Now.ToString("MM/dd/yyyy  HH:mm:ss") & " objDocuments.secureUploadUrlsSR()")
                outputFile.WriteLine("")

                outputFilelast.WriteLine("Files sent:")

                Dim objDocuments = New LORVIROLibrary.Documents
                Dim objUploadFilesData As List(Of LORVIROLibrary.uploadFilesData) = objDocuments.SR_secureUploadUrls(strToken, allPaths.ToArray, SRusername)

                For Each obj As LORVIROLibrary.uploadFilesData In objUploadFilesData

                    Dim objListViewItem As ListViewItem = FindSecureSendItem(lvSecureSend, obj.s3path.Replace("/", "\"))
                    If objListViewItem Is Nothing Then
                        outputFile.WriteLine("No list item found for: " & obj.s3path)
                        Continue For
                    End If

                    Try
                        outputFile.WriteLine("Calling objDocuments.upload() for file: " & objListViewItem.Tag.ToString)
                        up_ResultDetails = objDocuments.upload(obj.s3url, objListViewItem.Tag.ToString)

                        AddMessage("Uploaded: " & objListViewItem.Tag.ToString)
                        outputFile.WriteLine(" Upload() Response: " & objListViewItem.Tag.ToString)
                        outputFilelast.WriteLine(objListViewItem.Tag.ToString)
                        fileCount = fileCount + 1
                    Catch ex As Exception
                        outputFile.WriteLine(CObj(ex))
                        outputFilelast.WriteLine(CObj(ex))
                    End Try

                    objListViewItem.Remove()
                    lvSecureSend.Refresh()

                Next


            Catch ex As Exception
                outputFile.WriteLine(CObj(ex))
            Finally
                Cursor = Cursors.Default

                outputFile.WriteLine("Number of Files=" & fileCount)
                outputFile.WriteLine("")
                outputFile.Close()

                outputFilelast.WriteLine("Number of Files=" & fileCount)
                outputFilelast.WriteLine("")
                outputFilelast.Close()

                If fileCount > 0 Then
                    AddMessage("Upload(s) Complete")
                    AddMessage("Number of Files=" & fileCount)
                    Dim objDocuments = New LORVIROLibrary.Documents
                    objDocuments.SR_sendLorviroNotification(SRusername)

                    AxRAClient1.Username = SRusername
                    AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\sender.SR.log")
                    rsyncProcessing = True
                    Do While rsyncProcessing
                        Application.DoEvents()
                    Loop

                    AxRAClient1.SendFile(My.Application.Info.DirectoryPath & "\sender.SR.last.log")
                    rsyncProcessing = True
                    Do While rsyncProcessing
                        Application.DoEvents()
                    Loop

                    File.Delete(My.Application.Info.DirectoryPath & "\sender.SR.last.log")

                Else
                    AddMessage("Upload Issue")
                    AddMessage("Number of Files=0")
                End If
            End Try

        End If

    End Sub

    Private Sub FillSRClientList()
        Dim clientdata As String

        Try
            Dim objDocuments = New LORVIROLibrary.Documents

            FullClientList = objDocuments.SR_ListofClients(strToken)

            If FullClientList.Count = 0 Then
                Exit Sub
            End If

            cbSRClientList.Items.Clear()
            cbSRClientList.Items.Add("Select a Pending Client ...")
            For Each client As LORVIROLibrary.Client In FullClientList
                clientdata = client.ID.ToString & " - " & client.CompanyName
                cbSRClientList.Items.Add(clientdata)
            Next
            cbSRClientList.SelectedIndex = 0

        Catch ex As Exception
        End Try
    End Sub

    Private Sub cbSRClientList_Change(sender As Object, e As EventArgs) Handles cbSRClientList.SelectedIndexChanged
        Dim SelectedClient As String

        If cbSRClientList.SelectedItem Is Nothing Then
            Exit Sub
        End If
        SelectedClient = cbSRClientList.SelectedItem.ToString
        Try
            For Each client In FullClientList
                If SelectedClient = client.ID.ToString & " - " & client.CompanyName Then
                    SRusername = client.ID.ToString
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Dim tn As TreeNode

        If tvSelected = "Favorites" Then
            tn = tvFavorites.SelectedNode
        Else
            tn = tvAll.SelectedNode
        End If

        SSModule.AddTreeNodeToSecureSend(tn, lvSecureSend, iconList)
    End Sub

    Public Sub CheckForLiveFiles(ByVal TheFolder As String, ByVal FlagName As String)
        Dim Difference As Object
        Dim lastDateTimeofDirection As DateTime
        Dim lastWriteTime As DateTime
        Dim ra As RASAPIInteract

        ra = New RASAPIInteract

        ' A client's first transfer has no backup folder yet, so there is nothing to back up.
        If Not Directory.Exists(TheFolder) Then Exit Sub

        Try
            lastDateTimeofDirection = ra.LastDateTimeofDirection(FlagName, gUser)

            Dim d As Object
            Dim dir_To_Compare As String
            d = Date.Now.ToString("yyyy_MM_dd_HHmm")
            dir_To_Compare = Path.Combine(TheFolder, d)

            Dim qbw_file As String
            Dim t As String
            Dim qbwFiles As String() = Directory.GetFiles(TheFolder, "*.qbw")
            For Each qbw_file In qbwFiles
                t = Path.GetFileName(qbw_file)
                lastWriteTime = File.GetLastWriteTime(qbw_file)

                Difference = DateDiff(DateInterval.Hour, lastDateTimeofDirection, lastWriteTime)
                If Difference > 0 Then
                    If Not Directory.Exists(dir_To_Compare) Then
                        MakeFolder(dir_To_Compare)
                    End If

                    CopyFileIfNotExists(qbw_file, Path.Combine(dir_To_Compare, t))
                End If
            Next

        Catch ex As Exception
            MyMessageBox.ShowBox("Live files could not be backed up" & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub NoComparesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NoComparesToolStripMenuItem.Click
        UseEmptyDir = 1
    End Sub

End Class
