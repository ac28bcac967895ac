' Shows the files of the transfer folder (mGlobals.gDirectory) in FileList1 and of the storage
' folder (mGlobals.StorageDir) in FileList2, and lets the user move or open the selected ones. The
' move buttons pass each selected name to mySafeMoveFile with the same name in the other folder,
' then rebuild both lists. Start fills the lists before the form appears.
Option Strict Off
Option Explicit On
Friend Class moveStorage
	Inherits System.Windows.Forms.Form
	Private Sub btnMoveToStorage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMoveToStorage.Click
		
		Dim x As Integer
		' The lists hold bare file names, so each full path is rebuilt by prefixing the folder.
		For x = 0 To Me.FileList1.SelectedItems.Count - 1
            mySafeMoveFile(mGlobals.gDirectory & "\" & Me.FileList1.SelectedItems(x).ToString, mGlobals.StorageDir & "\" & Me.FileList1.SelectedItems(x).ToString)
		Next x
        ' Both lists are rebuilt so moved files appear on their new side.
        RefreshFileLists()
    End Sub

    Private Sub btnMoveToTransferFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMoveToTransferFolder.Click
		
		Dim x As Integer
		For x = 0 To Me.FileList2.SelectedItems.Count - 1
            mySafeMoveFile(mGlobals.StorageDir & "\" & Me.FileList2.SelectedItems(x).ToString, mGlobals.gDirectory & "\" & Me.FileList2.SelectedItems(x).ToString)
		Next x
        RefreshFileLists()

    End Sub

    Private Sub btnOpenLeftSide_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOpenLeftSide.Click
		
		Dim x As Integer
		' A selection in the left list takes precedence, and any right-side selection is then
		' ignored.
		If FileList1.SelectedItems.Count > 0 Then
			For x = 0 To Me.FileList1.SelectedItems.Count - 1
                ' Process.Start on a file path opens it with its associated application.
                System.Diagnostics.Process.Start(mGlobals.gDirectory & "\" & Me.FileList1.SelectedItems(x).ToString)
			Next x
		Else
			If FileList2.SelectedItems.Count > 0 Then
				For x = 0 To Me.FileList2.SelectedItems.Count - 1
                    System.Diagnostics.Process.Start(mGlobals.StorageDir & "\" & Me.FileList2.SelectedItems(x).ToString)
				Next x
			End If
		End If
		
	End Sub
	
	Private Sub btnExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExit.Click
		Me.Close()
	End Sub
	
    Public Sub RefreshFileLists()
        Dim GetFiles() As String
        Dim StorageFiles() As String
        ' Only this exact string limits both lists to *.qbw; any other value lists every file.
        If mGlobals.gFilesToSend = "QBWs only" Then
            GetFiles = System.IO.Directory.GetFiles(mGlobals.gDirectory, "*.qbw")
            StorageFiles = System.IO.Directory.GetFiles(mGlobals.StorageDir, "*.qbw")
        Else
            GetFiles = System.IO.Directory.GetFiles(mGlobals.gDirectory, "*.*")
            StorageFiles = System.IO.Directory.GetFiles(mGlobals.StorageDir, "*.*")
        End If

        ' Clearing first keeps repeated refreshes from duplicating entries.
        Me.FileList1.Items.Clear()
        Me.FileList2.Items.Clear()

        Dim Name As String

        For Each Name In GetFiles
            Me.FileList1.Items.Add(IO.Path.GetFileName(Name))
        Next Name

        For Each Name In StorageFiles
            Me.FileList2.Items.Add(IO.Path.GetFileName(Name))
        Next Name

    End Sub

    Public Sub Start()
        Call RefreshFileLists()
        Me.Show()
    End Sub
End Class
