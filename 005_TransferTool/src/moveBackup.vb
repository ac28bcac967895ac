''' <summary>
''' Lists the files in gDirectory (FileList1) and BackupDir (FileList2), and copies chosen backup
''' files back into gDirectory or moves every backup file into ArchiveDir. After copying, read-only
''' is cleared on gDirectory and .lnk shortcuts are moved from the application folder to
''' gDesktopDir. Every action ends by reloading both lists, and Start fills them before the form is
''' shown.
''' </summary>
Friend Class moveBackup
	Inherits System.Windows.Forms.Form
    Private Sub btnAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnAll.Click
        Dim I As Integer
        Dim str As String
        ' The list holds bare file names, so each path is rebuilt by joining the name with
        ' BackupDir and gDirectory.
        For I = 0 To FileList2.Items.Count - 1
            str = FileList2.Items(I).ToString
            CopyFileIfNotExists(BackupDir & "\" & str, gDirectory & "\" & str)
        Next
        UnMarkReadOnly(gDirectory)
        MoveFilesWithWildCard(My.Application.Info.DirectoryPath, gDesktopDir, "*.lnk")
        RefreshFileLists()
    End Sub

    Private Sub btnSelected_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSelected.Click
        Dim I As Integer
        Dim str As String
        ' Unlike btnAll, only the highlighted backup entries are copied.
        For I = 0 To FileList2.SelectedItems.Count - 1
            str = FileList2.SelectedItems(I).ToString
            CopyFileIfNotExists(BackupDir & "\" & str, gDirectory & "\" & str)
        Next
        UnMarkReadOnly(gDirectory)
        MoveFilesWithWildCard(My.Application.Info.DirectoryPath, gDesktopDir, "*.lnk")
        RefreshFileLists()
    End Sub

    Public Sub ArchiveAll()
		
		Dim I, J As Integer
        Dim str As String
        Dim flag As Integer
        For I = 0 To FileList2.Items.Count - 1
            ' J is the numeric prefix tried first for each file, starting again at 0.
            J = 0
            flag = 1
            str = FileList2.Items(I).ToString
            ' The loop tries prefixes 0, 1, 2 and so on until no archived file has that name. For
            ' example, if 0_a.qbw and 1_a.qbw exist, the file is moved to 2_a.qbw.
            Do While flag
                If Not System.IO.File.Exists(ArchiveDir & "\" & J & "_" & str) Then
                    mySafeMoveFile(BackupDir & "\" & str, ArchiveDir & "\" & J & "_" & str)
                    flag = 0
                End If
                J = J + 1
            Loop
        Next
        MarkReadOnly(ArchiveDir)
        RefreshFileLists()
    End Sub
    Public Sub btnArchiveAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnArchiveAll.Click
		ArchiveAll()
	End Sub

    Private Sub btnExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Public Sub RefreshFileLists()
        Dim Files1, Files2 As String()
        ' This is an exact text match, so any other value lists every file.
        If gFilesToSend = "QBWs only" Then
            Files1 = System.IO.Directory.GetFiles(gDirectory, "*.qbw")
            Files2 = System.IO.Directory.GetFiles(BackupDir, "*.qbw")
        Else
            Files1 = System.IO.Directory.GetFiles(gDirectory, "*.*")
            Files2 = System.IO.Directory.GetFiles(BackupDir, "*.*")
        End If
        ' Both lists are cleared first so that repeated refreshes don't leave duplicate entries.
        FileList1.Items.Clear()
        FileList2.Items.Clear()

        Dim file As String
        For Each file In Files1
            FileList1.Items.Add(System.IO.Path.GetFileName(file))
        Next
        For Each file In Files2
            FileList2.Items.Add(System.IO.Path.GetFileName(file))
        Next
    End Sub

    Public Sub Start()
        RefreshFileLists()
        Me.Show()
    End Sub
End Class
