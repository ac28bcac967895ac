Imports TransferTool

''' <summary>
''' getConfig reads the first setup file found beside the exe; Main runs the form gRunType names.
''' Each test writes one file there and removes it afterwards.
''' </summary>
Public Class GetConfigTests
    Implements IDisposable

    Private ReadOnly ExeDir As String = Global.TransferTool.My.MyProject.Application.Info.DirectoryPath
    Private ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "tt-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Written As New List(Of String)

    Public Sub New()
        mGlobals.gRunType = 0
        mGlobals.ConfigFileName = Nothing
        mGlobals.gPortNumber = Nothing
    End Sub

    Private Sub WriteConfig(name As String, ParamArray lines As String())
        Dim file = Path.Combine(ExeDir, name)
        IO.File.WriteAllLines(file, lines)
        Written.Add(file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each file In Written
            IO.File.Delete(file)
        Next
        If Directory.Exists(DataDir) Then Directory.Delete(DataDir, True)
    End Sub

    <Fact>
    Public Sub ClientFileRunsClientFormMakesItsFoldersAndSplitsThePort()
        WriteConfig("clremote.cfg", "1234", DataDir, "All", "9000/9006")
        mGlobals.getConfig()
        Assert.Equal(1, mGlobals.gRunType)
        Assert.Equal("clremote.cfg", mGlobals.ConfigFileName)
        Assert.Equal("1234", mGlobals.gUser)
        Assert.Equal(DataDir & "\archive", mGlobals.ArchiveDir)
        Assert.True(Directory.Exists(Path.Combine(DataDir, "archive")))
        Assert.True(Directory.Exists(Path.Combine(DataDir, "backup")))
        Assert.True(Directory.Exists(Path.Combine(DataDir, "storage")))
        Assert.Equal("9000", mGlobals.gPortNumberUp)
        Assert.Equal("9006", mGlobals.gPortNumberDown)
    End Sub

    <Fact>
    Public Sub FirmFileReadsRasFolderAtADriveRootAndOnePort()
        WriteConfig("acremote.cfg", "RAS Folder=E:\", "9001")
        mGlobals.getConfig()
        Assert.Equal(2, mGlobals.gRunType)
        Assert.Equal("E:", mGlobals.RASFolder)
        Assert.Equal("E:\work", mGlobals.gDirectory)
        Assert.Equal("E:\backup", mGlobals.gBackupDirectory)
        Assert.Equal("E:\review", mGlobals.gReviewDirectory)
        Assert.Equal("9001", mGlobals.gPortNumberUp)
        Assert.Equal("9001", mGlobals.gPortNumberDown)
    End Sub

    <Fact>
    Public Sub RemoteFileRunsRemoteFormAndMakesItsFolders()
        WriteConfig("bzremote.cfg", "1234", DataDir, "QBWs only", "9000")
        mGlobals.getConfig()
        Assert.Equal(3, mGlobals.gRunType)
        Assert.True(Directory.Exists(Path.Combine(DataDir, "backup", "fromclient")))
        Assert.True(Directory.Exists(Path.Combine(DataDir, "backup", "toclient")))
        Assert.True(Directory.Exists(Path.Combine(DataDir, "review")))
        Assert.Equal(DataDir & "\work", mGlobals.WorkDir)
    End Sub

    <Fact>
    Public Sub PrimaryFileRunsClientFormUnderItsOwnName()
        WriteConfig("bzmainremote.cfg", "1234", DataDir, "All", "9000")
        mGlobals.getConfig()
        Assert.Equal(1, mGlobals.gRunType)
        Assert.Equal("bzmainremote.cfg", mGlobals.ConfigFileName)
    End Sub

    <Fact>
    Public Sub ClientFileComesBeforeTheFirmFile()
        WriteConfig("acremote.cfg", "RAS Folder=E:\", "9001")
        WriteConfig("clremote.cfg", "1234", DataDir, "All", "9000")
        mGlobals.getConfig()
        Assert.Equal(1, mGlobals.gRunType)
    End Sub

    <Fact>
    Public Sub NoFileLeavesRunTypeZeroForTheStartupError()
        mGlobals.getConfig()
        Assert.Equal(0, mGlobals.gRunType)
        Assert.Null(mGlobals.ConfigFileName)
        Assert.Null(mGlobals.gPortNumberUp)
    End Sub

End Class
