Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TransferTool

''' <summary>
''' The stand every job test runs on: the server stand-in on the port App.config names, its users
''' (client 1001 of firm 5001), the tool's folders under a temp folder, and the tool's current
''' directory set to its own folder, as its shortcut starts it.
''' </summary>
Public MustInherit Class Stand
    Implements IDisposable

    Public Const Port As Integer = 18085
    Protected ReadOnly ExeDir As String = Global.TransferTool.My.MyProject.Application.Info.DirectoryPath
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "tt-" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly Data As String = Path.Combine(Root, "server")
    Protected ReadOnly Api As New RASAPIInteract
    Private ReadOnly Server As New TransferServer.LocalServer()

    Public Sub New()
        Directory.CreateDirectory(Data)
        File.WriteAllLines(Path.Combine(Data, "users.txt"), {"1001" & vbTab & "pw1" & vbTab & "Client One" & vbTab & "5001", "5001" & vbTab & "fpw" & vbTab & "The Firm"})
        Server.Start(Data, Port)
        Environment.SetEnvironmentVariable("USERPROFILE", Root)
        Environment.SetEnvironmentVariable("TEMP", Root)
        Environment.CurrentDirectory = ExeDir
        ' As Application.Run does, so that Progress reaches the forms' wait loops (DoEvents) on this thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        NoClick = 0
        UseEmptyDir = 0
        LoginToken = ""
    End Sub

    ''' <summary>The tool's default form instances (My.Forms).</summary>
    Friend Shared ReadOnly Property Forms As Global.TransferTool.My.MyProject.MyForms
        Get
            Return Global.TransferTool.My.MyProject.Forms
        End Get
    End Property

    ''' <summary>Reads a setup file as the tool does at start (getConfig) and makes the folders it names.</summary>
    Protected Sub Configure(name As String, ParamArray lines As String())
        Dim file = Path.Combine(ExeDir, name)
        IO.File.WriteAllLines(file, lines)
        mGlobals.getConfig()
        IO.File.Delete(file)
    End Sub

    Protected Sub AsClient()
        Configure("clremote.cfg", "1001", Path.Combine(Root, "client"), "All", "9000")
    End Sub

    ''' <summary>A firm office: RAS folder with work, backup and review, as frmSetupFirm makes them.</summary>
    Protected Sub AsFirm(Optional office As String = "firm")
        Dim folder = Path.Combine(Root, office)
        For Each d In {"work", "backup", "review"}
            Directory.CreateDirectory(Path.Combine(folder, d))
        Next
        Configure("acremote.cfg", "RAS Folder=" & folder, "9000")
    End Sub

    Friend Function Client() As mainFormClient
        AsClient()
        Dim f = Forms.mainFormClient
        f.Show()
        f.password.Text = "pw1"
        Return f
    End Function

    Friend Function Firm(Optional office As String = "firm") As mainFormFirm
        AsFirm(office)
        Forms.mainFormFirm = Nothing
        Dim f = Forms.mainFormFirm
        f.Show()
        Return f
    End Function

    ' Typed into the Transfer tab, then the button's own handler runs.
    Friend Sub Click(firm As mainFormFirm, handler As String)
        firm.username.Text = "1001"
        firm.password.Text = "pw1"
        Member(firm, handler, Nothing, EventArgs.Empty)
    End Sub

    ' Picks a file or folder in the form's Favorites tree (under the user's Downloads folder) and queues it with Select.
    Protected Sub Queue(form As Form, name As String)
        Dim tv As TreeView = Member(form, "tvFavorites")
        Dim folder = tv.Nodes.Cast(Of TreeNode).First(Function(n) n.Tag.ToString = Root & "\Downloads")
        folder.Expand()
        tv.SelectedNode = folder.Nodes.Cast(Of TreeNode).First(Function(n) n.Text = name)
        Member(form, "btnSelect_Click", Nothing, EventArgs.Empty)
    End Sub

    Protected Sub Put(folder As String, ParamArray names As String())
        Directory.CreateDirectory(folder)
        For Each n In names
            File.WriteAllText(Path.Combine(folder, n), "data of " & n)
        Next
    End Sub

    Protected Function Names(folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    Protected Function Flag(name As String) As Integer
        Return Api.GetFlag(name, "1001")
    End Function

    ''' <summary>A private member of a form: a control field, or a method run with its arguments.</summary>
    Protected Shared Function Member(target As Object, name As String, ParamArray args As Object()) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim field = target.GetType().GetField(name, flags)
        If field IsNot Nothing Then Return field.GetValue(target)
        Dim prop = target.GetType().GetProperty(name, flags)
        If prop IsNot Nothing Then Return prop.GetValue(target)
        Return target.GetType().GetMethod(name, flags).Invoke(target, args)
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        With Forms
            .mainFormClient = Nothing
            .mainFormFirm = Nothing
            .mainFormRemote = Nothing
            .SWDContinue = Nothing
            .STOContinue = Nothing
        End With
        Server.Stop()
        File.Delete(Path.Combine(ExeDir, "up.txt"))
        For Each f In Directory.GetFiles(Root, "*", SearchOption.AllDirectories)
            File.SetAttributes(f, FileAttributes.Normal)
        Next
        Directory.Delete(Root, True)
    End Sub

End Class
