' Lets the user move files between the working folder gDirectory and ArchiveDir, each shown in its
' own list box. Start fills both lists and shows the form. Each button moves the selected names
' and then refreshes the lists. Archiving adds a numeric prefix and an underscore so repeated
' copies of one name never collide, and moving back removes that prefix.
Imports System.IO

Friend Class moveArchive
    Inherits System.Windows.Forms.Form

    Private Sub btnArchiveSelected_Click(eventSender As Object, eventArgs As EventArgs) Handles btnArchiveSelected.Click
        Dim Counter As Integer
        Dim number As Integer
        Dim NotDone As Integer
        Dim TempStr As String

        For Counter = 0 To FileList1.SelectedItems.Count - 1
            number = 0
            NotDone = 1

            TempStr = FileList1.SelectedItems(Counter).ToString()
            ' Tries prefixes 0, 1, 2 and so on until a name is free. If 0_a.qbw and 1_a.qbw exist,
            ' a.qbw is archived as 2_a.qbw.
            Do While NotDone <> 0
                Dim FullArchivePath As String
                FullArchivePath = ArchiveDir & "\" & number & "_" & TempStr
                If Not (IO.File.Exists(FullArchivePath)) Then
                    Call mySafeMoveFile(gDirectory & "\" & TempStr, ArchiveDir & "\" & number & "_" & TempStr)
                    NotDone = 0
                End If
                number = number + 1
            Loop
        Next Counter
        Call MarkReadOnly(ArchiveDir)
        Call UnMarkReadOnly(gDirectory)
        Call RefreshFileLists()
    End Sub

    Private Sub btnMoveBack_Click(eventSender As Object, eventArgs As EventArgs) Handles btnMoveBack.Click
        Dim Counter As Integer
        Dim TempStr As String
        Dim Part1 As Object
        Dim Part2 As Object
        For Counter = 0 To FileList2.SelectedItems.Count - 1

            TempStr = FileList2.SelectedItems(Counter).ToString()
            ' InStr gives the 1-based position of the first underscore, and Part2 keeps what
            ' follows it, so "12_a_b.qbw" becomes "a_b.qbw". With no underscore, InStr returns 0
            ' and the whole name is kept.
            Part1 = InStr(1, TempStr, "_", vbTextCompare)
            Part2 = Strings.Right(TempStr, TempStr.Length - Part1)
            If IO.File.Exists(gDirectory & "\" & Part2) Then
                Call mySafeMoveFile(ArchiveDir & "\" & TempStr, gDirectory & "\")
            Else
                Call mySafeMoveFile(ArchiveDir & "\" & TempStr, gDirectory & "\" & Part2)
            End If
        Next Counter
        Call UnMarkReadOnly(gDirectory)
        Call RefreshFileLists()
    End Sub

    Private Sub btnExit_Click(eventSender As Object, eventArgs As EventArgs) Handles btnExit.Click
        Call Me.Close()
    End Sub

    Public Sub RefreshFileLists()
        Dim Files As String()
        Dim Files2 As String()

        ' Only the exact setting text "QBWs only" narrows both lists to .qbw files; any other
        ' value, including Nothing, lists every file.
        If gFilesToSend = "QBWs only" Then
            Files = Directory.GetFiles(gDirectory, "*.qbw")
            Files2 = Directory.GetFiles(ArchiveDir, "*.qbw")
        Else
            Files = Directory.GetFiles(gDirectory, "*.*")
            Files2 = Directory.GetFiles(ArchiveDir, "*.*")
        End If
        ' The lists hold bare file names without folders, because both buttons add gDirectory or
        ' ArchiveDir themselves.
        FileList1.Items.Clear()
        FileList2.Items.Clear()
        Dim CurrentEntry As String
        For Each CurrentEntry In Files
            FileList1.Items.Add(Path.GetFileName(CurrentEntry))
        Next CurrentEntry
        For Each CurrentEntry In Files2
            FileList2.Items.Add(Path.GetFileName(CurrentEntry))
        Next CurrentEntry
    End Sub

    ''' <summary>
    ''' Fills the lists before showing the form, so it never opens with stale or empty entries.
    ''' </summary>
    Public Sub Start()
        Call RefreshFileLists()
        Me.Show()
    End Sub
    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click

    End Sub
End Class
