Imports System.Windows.Forms
Imports TransferTool

''' <summary>
''' The client's local data jobs: the move forms, selectFiles and the favourite folders of Secure
''' Send, each through its own buttons.
''' </summary>
Public Class LocalDataTests
    Inherits Stand

    Public Sub New()
        AsClient()
        Put(gDirectory, "a.qbw", "b.qbw")
    End Sub

    Private Shared Sub Pick(list As ListBox, name As String)
        list.SelectedItem = name
    End Sub

    <Fact>
    Public Sub MoveStorageMovesSelectedFilesToStorageAndBack()
        Dim f = Forms.moveStorage
        f.Start()
        Pick(f.FileList1, "a.qbw")
        f.btnMoveToStorage.PerformClick()
        Assert.Equal({"a.qbw"}, Names(StorageDir))
        Assert.Equal({"b.qbw"}, f.FileList1.Items.Cast(Of String))
        Pick(f.FileList2, "a.qbw")
        f.btnMoveToTransferFolder.PerformClick()
        Assert.Empty(Names(StorageDir))
        Assert.Equal({"a.qbw", "b.qbw"}, Names(gDirectory))
    End Sub

    <Fact>
    Public Sub MoveArchiveNumbersArchivedFilesAndMovesThemBack()
        Put(ArchiveDir, "0_a.qbw")
        Dim f = Forms.moveArchive
        f.Start()
        Pick(f.FileList1, "a.qbw")
        f.btnArchiveSelected.PerformClick()
        Assert.Equal({"0_a.qbw", "1_a.qbw"}, Names(ArchiveDir))
        Assert.True(File.GetAttributes(ArchiveDir & "\1_a.qbw").HasFlag(FileAttributes.ReadOnly))
        Pick(f.FileList2, "1_a.qbw")
        f.btnMoveBack.PerformClick()
        Assert.Equal({"a.qbw", "b.qbw"}, Names(gDirectory))
    End Sub

    <Fact>
    Public Sub MoveStorageToArchiveArchivesStorageFilesAndMovesThemBack()
        Put(StorageDir, "old.qbw")
        Dim f = Forms.moveStorageToArchive
        f.Start()
        Pick(f.FileList1, "old.qbw")
        f.btnArchiveSelected.PerformClick()
        Assert.Equal({"0_old.qbw"}, Names(ArchiveDir))
        Assert.Empty(Names(StorageDir))
        Pick(f.FileList2, "0_old.qbw")
        f.btnMoveBack.PerformClick()
        Assert.Equal({"old.qbw"}, Names(StorageDir))
    End Sub

    <Fact>
    Public Sub MoveBackupRestoresMissingFilesAndArchivesTheBackup()
        Put(BackupDir, "a.qbw", "c.qbw")
        File.WriteAllText(gDirectory & "\a.qbw", "live")
        Dim f = Forms.moveBackup
        f.Start()
        f.btnAll.PerformClick()
        Assert.Equal({"a.qbw", "b.qbw", "c.qbw"}, Names(gDirectory))
        Assert.Equal("live", File.ReadAllText(gDirectory & "\a.qbw"))
        f.btnArchiveAll.PerformClick()
        Assert.Empty(Names(BackupDir))
        Assert.Equal({"0_a.qbw", "0_c.qbw"}, Names(ArchiveDir))
    End Sub

    <Fact>
    Public Sub SelectFilesMovesOrArchivesQbwFilesOfAnotherFolder()
        MyDrive = ""
        Dim other = Path.Combine(Root, "other")
        Put(other, "x.qbw", "y.qbw", "z.txt")
        Dim f = Forms.selectFiles
        f.Show()
        f.Dir2.Path = other
        Assert.Equal({"x.qbw", "y.qbw"}, f.FileList1.Items.Cast(Of String).OrderBy(Function(n) n))
        Pick(f.FileList1, "x.qbw")
        f.btnMove.PerformClick()
        Assert.Equal({"a.qbw", "b.qbw", "x.qbw"}, Names(gDirectory))
        f = Forms.selectFiles
        f.Show()
        f.Dir2.Path = other
        Pick(f.FileList1, "y.qbw")
        f.btnArchive.PerformClick()
        Assert.Equal({"0_y.qbw"}, Names(ArchiveDir))
    End Sub

    <Fact>
    Public Sub FavouriteFoldersAreListedSavedAndShownInTheTree()
        Dim keep = Path.Combine(Root, "keep")
        Dim drop = Path.Combine(Root, "drop")
        Directory.CreateDirectory(keep)
        File.WriteAllLines(Path.Combine(ExeDir, "folders.txt"), {drop, keep})
        Try
            Dim f = Forms.SSFavFolders
            Dim list As ListBox = Member(f, "listBox1")
            Assert.Equal({drop, keep}, list.Items.Cast(Of String))
            list.SelectedItem = drop
            Member(f, "btnRemove_Click", Nothing, EventArgs.Empty)
            Member(f, "btnSave_Click", Nothing, EventArgs.Empty)
            Assert.Equal({keep}, File.ReadAllLines(Path.Combine(ExeDir, "folders.txt")))
            Dim roots = Forms.mainFormClient.tvFavorites.Nodes.Cast(Of TreeNode).Select(Function(n) n.Tag.ToString)
            Assert.Contains(keep, roots)
            Assert.DoesNotContain(drop, roots)
        Finally
            File.Delete(Path.Combine(ExeDir, "folders.txt"))
        End Try
    End Sub

End Class
