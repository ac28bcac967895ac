''' <summary>
''' Lists the files of StorageDir and ArchiveDir side by side, moves storage files into the archive
''' and moves archived files back. Files going to the archive get a numeric prefix such as "0_" that
''' is unique in ArchiveDir. Files coming back have that prefix removed. Every move goes through
''' mySafeMoveFile. After each batch the read-only marks are reset and both lists are rebuilt from
''' disk. Start fills the lists before the form is shown.
''' </summary>
Friend Class moveStorageToArchive
	Inherits System.Windows.Forms.Form
	
    Private Sub btnArchiveSelected_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnArchiveSelected.Click

        Dim i, j, didntFindUniqueName As Integer
        Dim fileNameAndExt As String

        ' j counts up from 0 until no "j_name" file is in ArchiveDir; with 0_a.qbw and 1_a.qbw
        ' present, a.qbw goes to 2_a.qbw.
        For i = 0 To FileList1.SelectedItems.Count - 1
            j = 0
            didntFindUniqueName = 1
            fileNameAndExt = FileList1.SelectedItems.Item(i).ToString
            While didntFindUniqueName <> 0
                If Not System.IO.File.Exists(ArchiveDir & "\" & CStr(j) & "_" & fileNameAndExt) Then
                    mySafeMoveFile(StorageDir & "\" & fileNameAndExt, ArchiveDir & "\" & CStr(j) & "_" & fileNameAndExt)
                    didntFindUniqueName = 0
                End If
                j = j + 1
            End While
        Next

        ' Archive files are made read-only after moving, and storage files are made writable.
        Call MarkReadOnly(ArchiveDir)
        Call UnMarkReadOnly(StorageDir)

        Call RefreshFileLists()

    End Sub

    Private Sub btnMoveBack_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMoveBack.Click

        Dim i As Integer
        Dim index, trimmedFileName
        Dim fileNameAndExt As String

        For i = 0 To FileList2.SelectedItems.Count - 1
            fileNameAndExt = FileList2.SelectedItems.Item(i).ToString
            ' The first underscore ends the added prefix, so underscores inside the original name
            ' survive; with no underscore, index is 0 and the whole name is kept.
            index = InStr(1, fileNameAndExt, "_", CompareMethod.Text)
            ' For "2_a.qbw": index 2, length 7, Right(7 - 2) gives "a.qbw".
            trimmedFileName = Strings.Right(fileNameAndExt, fileNameAndExt.Length - index)
            If System.IO.File.Exists(StorageDir & "\" & trimmedFileName) Then
                ' When storage already holds the trimmed name, only the storage folder path is
                ' passed as the target.
                mySafeMoveFile(ArchiveDir & "\" & fileNameAndExt, StorageDir & "\")
            Else
                mySafeMoveFile(ArchiveDir & "\" & fileNameAndExt, StorageDir & "\" & trimmedFileName)
            End If
        Next

        Call UnMarkReadOnly(StorageDir)

        Call RefreshFileLists()

    End Sub

    Sub btnArchiveAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Dim i, j, didntFindUniqueName As Integer
        Dim fileNameAndExt As String

        ' Same prefix search as the selected-items handler, applied to every listed storage file.
        For i = 0 To FileList1.Items.Count - 1
            j = 0
            didntFindUniqueName = 1
            fileNameAndExt = FileList1.Items.Item(i).ToString
            While didntFindUniqueName <> 0
                If Not System.IO.File.Exists(ArchiveDir & "\" & CStr(j) & "_" & fileNameAndExt) Then
                    mySafeMoveFile(StorageDir & "\" & fileNameAndExt, ArchiveDir & "\" & CStr(j) & "_" & fileNameAndExt)
                    didntFindUniqueName = 0
                End If
                j = j + 1
            End While
        Next

        Call MarkReadOnly(ArchiveDir)
        Call UnMarkReadOnly(StorageDir)

        Call RefreshFileLists()

    End Sub

    Private Sub btnExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Public Sub RefreshFileLists()

        Dim sFiles1() As String
        Dim sFiles2() As String


        If gFilesToSend = "QBWs only" Then
            sFiles1 = System.IO.Directory.GetFiles(StorageDir, "*.qbw")
            sFiles2 = System.IO.Directory.GetFiles(ArchiveDir, "*.qbw")
        Else
            sFiles1 = System.IO.Directory.GetFiles(StorageDir, "*.*")
            sFiles2 = System.IO.Directory.GetFiles(ArchiveDir, "*.*")
        End If

        ' The lists hold bare file names, which the move handlers join back onto StorageDir or
        ' ArchiveDir.
        FileList1.Items.Clear()
        FileList2.Items.Clear()

        Dim val As String


        For Each val In sFiles1
            FileList1.Items.Add(System.IO.Path.GetFileName(val))
        Next

        For Each val In sFiles2
            FileList2.Items.Add(System.IO.Path.GetFileName(val))
        Next

    End Sub

    ''' <summary>
    ''' The lists are filled before the form appears, so it never shows empty lists.
    ''' </summary>
    Public Sub Start()

        Call RefreshFileLists()
        Me.Show()

    End Sub

End Class
