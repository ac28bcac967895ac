Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Each test runs a setup form's own Command1_Run as the Setup button does, with its folders in a
''' temp folder: MyDrive points there, the tool's files are copied from a source folder made the
''' current folder, and XDG_DESKTOP_DIR is the desktop. The setup keeps its state in mGlobals, so
''' these run one at a time.
''' </summary>
Public Class SetupTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "setuptest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Source As String = Path.Combine(Root, "source")
    Private ReadOnly Desktop As String = Path.Combine(Root, "desktop")
    Private ReadOnly OldDir As String = Directory.GetCurrentDirectory()

    Public Sub New()
        Directory.CreateDirectory(Source)
        Directory.CreateDirectory(Desktop)
        For Each f In {"Tool.exe", "LORVIROTabs.dll", "reg_dart.bat", "Extra.dll", "demo.qbw", "SelronoSOS.exe",
                       "Selrono_Business_Win_INSTALLER.exe", "netviewerB_o2o$vtnr=26837.exe", "nvClient.exe",
                       "STPrinter.exe", "LORVIROLibrary.dll", "LORVIROLibrary.dll.config", "Sample.docx", "Sample.pdf", "Sample.txt"}
            File.WriteAllText(Path.Combine(Source, f), f)
        Next
        Directory.SetCurrentDirectory(Source)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Desktop)
        mGlobals.MyDrive = Root
        mGlobals.ProgramDir = Nothing
        mGlobals.ConfigFileName = Nothing
        mGlobals.gFilesToSend = Nothing
        mGlobals.gFilesToSend2 = "QBWs only"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(OldDir)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
        Directory.Delete(Root, True)
    End Sub

    Private Shared Sub RunSetup(ByVal form As System.Windows.Forms.Form)
        form.GetType().GetMethod("Command1_Run", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(form, Nothing)
    End Sub

    Private Sub AssertInstalled(ByVal prog As String, ByVal iconTitle As String, ParamArray files() As String)
        For Each f In files
            Assert.True(File.Exists(Path.Combine(prog, f)), f & " not copied")
        Next
        Dim link = File.ReadAllLines(Path.Combine(Desktop, iconTitle & ".lnk"))
        Assert.Contains("Exec=""" & prog & "\Tool.exe""", link)
        Assert.Contains("Path=" & prog, link)
    End Sub

    <Fact>
    Public Sub ClientSetupWritesItsConfigAndInstallsTheTool()
        mGlobals.ConfigFileName = "clremote.cfg"
        Dim prog = Path.Combine(Root, "client")
        Using f As New frmSetupAcctClient
            f.Show()
            f.user.Text = "42"
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Dim work = Root & "\Accounting Data"
        Assert.Equal({"42", work, "QBWs only", "9000"}, File.ReadAllLines(Path.Combine(prog, "clremote.cfg")))
        AssertInstalled(prog, "RAS Client Tool", "Tool.exe", "LORVIROTabs.dll", "reg_dart.bat", "Extra.dll", "SelronoSOS.exe",
                        "STPrinter.exe", "nvClient.exe", "LORVIROLibrary.dll", "LORVIROLibrary.dll.config")
        Assert.True(File.Exists(work & "\LORVIRO Secure Send Samples\Sample.txt"))
    End Sub

    <Fact>
    Public Sub PrimarySetupWritesItsConfigAndInstallsTheTool()
        mGlobals.ConfigFileName = "bzmainremote.cfg"
        Dim prog = Path.Combine(Root, "primary")
        Using f As New frmSetupAcctClient
            f.Show()
            Assert.Equal("RAS Primary Setup", f.Text)
            f.user.Text = "77"
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Assert.Equal({"77", Root & "\Accounting Data", "QBWs only", "9000"}, File.ReadAllLines(Path.Combine(prog, "bzmainremote.cfg")))
        AssertInstalled(prog, "RAS Primary Tool", "Tool.exe", "STPrinter.exe", "nvClient.exe")
    End Sub

    <Fact>
    Public Sub FirmSetupWritesTheDataRootLineAndMakesItsFolders()
        Dim prog = Path.Combine(Root, "firm")
        Using f As New frmSetupAcctFirm
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Dim data = Root & "\remote"
        Assert.Equal({"RAS Folder=" & data, "9000"}, File.ReadAllLines(Path.Combine(prog, "acremote.cfg")))
        For Each d In {"\backup", "\review", "\work"}
            Assert.True(Directory.Exists(data & d), d)
        Next
        AssertInstalled(prog, "RAS Firm Tool", "Tool.exe", "Extra.dll", "demo.qbw", "SelronoSOS.exe", "Selrono_Business_Win_INSTALLER.exe",
                        "netviewerB_o2o$vtnr=26837.exe", "nvClient.exe", "LORVIROLibrary.dll.config")
    End Sub

    <Fact>
    Public Sub FirmSetupKeepsTheDataRootOfAnEarlierSetup()
        Directory.CreateDirectory(Root & "\Program Files\RAS\firm")
        File.WriteAllLines(Root & "\Program Files\RAS\firm\acremote.cfg", {"RAS Folder=" & Root & "\data", "9000"})
        Dim prog = Path.Combine(Root, "firm")
        Using f As New frmSetupAcctFirm
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Assert.Equal("RAS Folder=" & Root & "\data", File.ReadAllLines(Path.Combine(prog, "acremote.cfg"))(0))
        Assert.True(Directory.Exists(Root & "\data\review"))
    End Sub

    <Fact>
    Public Sub SecondarySetupWritesItsConfigAndInstallsTheTool()
        Dim prog = Path.Combine(Root, "secondary")
        Using f As New frmSetupRemote
            f.Show()
            f.user.Text = "88"
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Assert.Equal({"88", Root & "\remote", "QBWs only", "9000"}, File.ReadAllLines(Path.Combine(prog, "bzremote.cfg")))
        Assert.True(Directory.Exists(Root & "\remote"))
        AssertInstalled(prog, "RAS Secondary Tool", "Tool.exe", "LORVIROTabs.dll", "SelronoSOS.exe", "nvClient.exe")
    End Sub

    <Fact>
    Public Sub AMissingFileIsSkippedAndTheRestIsInstalled()
        File.Delete(Path.Combine(Source, "Tool.exe"))
        Dim prog = Path.Combine(Root, "secondary")
        ' The failed copy is told in a message box, which the timer answers.
        Dim boxes As Integer = 0
        Using f As New frmSetupRemote, answer As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler answer.Tick, Sub()
                                        For Each box In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Where(Function(b) b IsNot f).ToList()
                                            box.Close()
                                            boxes += 1
                                        Next
                                    End Sub
            answer.Start()
            f.Show()
            f.user.Text = "88"
            f.programdirectory.Text = prog
            RunSetup(f)
        End Using
        Assert.Equal(1, boxes)
        Assert.False(File.Exists(Path.Combine(prog, "Tool.exe")))
        Assert.True(File.Exists(Path.Combine(prog, "bzremote.cfg")))
        AssertInstalled(prog, "RAS Secondary Tool", "LORVIROTabs.dll", "SelronoSOS.exe", "nvClient.exe")
    End Sub

End Class
