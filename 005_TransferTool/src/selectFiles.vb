' Lets the user pick a drive and folder, lists the .qbw files found there, and then moves the
' selected files into gDirectory or archives them into ArchiveDir under a numbered name. Changing
' the drive sets Dir2.Path, which raises Dir2.Change, which rebuilds FileList1. On load, the form
' starts at the root of MyDrive. Both actions close the form when done.
Option Strict Off
Option Explicit On
Friend Class selectFiles
	Inherits System.Windows.Forms.Form
	Dim InitialFolder As String
	Public WithEvents RAClient1 As SyncClientLib.RAClient

	Private Sub btnArchive_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnArchive.Click
        Dim i As Integer

        For i = 0 To FileList1.SelectedItems.Count - 1
            Dim n As Integer = 0
            Dim broke As Integer = 1
            Dim FileName As String = FileList1.SelectedItems(i).ToString
            ' Tries prefixes 0, 1, 2 and so on until a name is free. For example, if 0_a.qbw and
            ' 1_a.qbw already exist, the file goes to 2_a.qbw. broke is an Integer treated as a
            ' Boolean, so any nonzero value keeps looping.
            Do While broke           ' loop until break from the code
                If Not System.IO.File.Exists(ArchiveDir & "\" & n & "_" & FileName) Then
                    Call GlobalFunctions.mySafeMoveFile(Dir2.Path & "\" & FileName, ArchiveDir & "\" & n & "_" & FileName)
                    broke = 0
                End If
                n = n + 1
            Loop
        Next
		MarkReadOnly(ArchiveDir)
		Me.Close()
    End Sub

	Private Sub btnMove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMove.Click
        Dim i As Integer

        For i = 0 To FileList1.SelectedItems.Count - 1
            ' The file keeps its name and is moved from the folder shown in Dir2.
            Call GlobalFunctions.mySafeMoveFile(Dir2.Path & "\" & FileList1.SelectedItems(i).ToString, gDirectory & "\" & FileList1.SelectedItems(i).ToString)
        Next
		Me.Close()
    End Sub

	Private Sub btnExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnExit.Click
		Me.Close()
	End Sub

    Private Sub Drive1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Drive1.SelectedIndexChanged
        Try
            ChDrive(Drive1.Drive)
            Dir2.Path = Drive1.Drive
        Catch ex As Exception
            ' If the drive can't be read, the choice reverts to MyDrive.
            MyMessageBox.ShowBox("Drive not available")
            Drive1.Drive = MyDrive
            Exit Sub
        End Try
    End Sub

	Private Sub Dir2_Change(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Dir2.Change
		RefreshFileLists(Dir2.Path)
    End Sub

    Public Sub RefreshFileLists(ByVal TheFolder As String)
        Dim FileList As String()
        Dim Filename As String
        ' The list holds bare file names, which the move handlers join back onto Dir2.Path.
        FileList = System.IO.Directory.GetFiles(TheFolder, "*.qbw")
        FileList1.Items.Clear()
        For Each Filename In FileList
            FileList1.Items.Add(System.IO.Path.GetFileName(Filename))
        Next
    End Sub

	Private Sub selectFiles_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Drive1.Drive = MyDrive
        Dir2.Path = MyDrive & "\"
        RefreshFileLists(MyDrive & "\")
    End Sub

End Class
