Imports System.Windows.Forms
Imports TransferTool

''' <summary>
''' Secure Send and Secure Retrieve through the document service stand-in, and the firm's login.
''' </summary>
Public Class DocumentsTests
    Inherits Stand

    ' The firm signs in to the document service (SS_Login) with its own user.
    Private Function FirmSignedIn() As mainFormFirm
        Dim f = Firm()
        _strUsername = "5001"
        _strPassword = "fpw"
        Member(f, "SS_Login")
        Return f
    End Function

    <Fact>
    Public Sub ClientSecureSendsAndFirmDownloads()
        Put(Path.Combine(Root, "Downloads", "Tax"), "return.pdf")
        Dim c = Client()
        Queue(c, "Tax")
        Member(c, "SendFiles")
        Assert.Contains("Number of Files=1", c.statusBox.Text)
        Assert.Contains(vbTab & "SS" & vbTab & "1001", File.ReadAllText(Path.Combine(Data, "notifications.txt")))
        Assert.True(File.Exists(Path.Combine(Data, "received", "1001", "sender.log")))

        Dim f = FirmSignedIn()
        Dim clients As ComboBox = Member(f, "cboClients")
        clients.SelectedIndex = 1
        Member(f, "btnDownload_Click", Nothing, EventArgs.Empty)
        Assert.Equal("data of return.pdf", File.ReadAllText(RASFolder & "\documents\1001 - Client One\Tax\return.pdf"))
        Assert.Empty(Directory.GetFiles(Path.Combine(Data, "docs", "ss", "1001"), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AWrongPasswordStopsALaterSecureSend()
        Put(Path.Combine(Root, "Downloads"), "a.pdf", "b.pdf")
        Dim c = Client()
        Queue(c, "a.pdf")
        Member(c, "SendFiles")
        c.password.Text = "wrong"
        Queue(c, "b.pdf")
        Member(c, "SendFiles")
        Assert.Contains(Message3, c.statusBox.Text)
        Assert.False(File.Exists(Path.Combine(Data, "docs", "ss", "1001", "b.pdf")))
    End Sub

    <Fact>
    Public Sub FirmSecureSendsAndClientRetrieves()
        Put(Path.Combine(Root, "Downloads"), "letter.pdf")
        Dim f = FirmSignedIn()
        Dim clients As ComboBox = Member(f, "cbSRClientList")
        clients.SelectedIndex = 1
        Queue(f, "letter.pdf")
        Member(f, "SendFiles")
        Assert.Contains("Number of Files=1", f.statusBox.Text)

        Dim c = Client()
        Member(c, "ReceiveFiles")
        Assert.Contains("Download(s) complete.", c.statusBox.Text)
        Assert.Equal("data of letter.pdf", File.ReadAllText(Root & "\My Documents\RAS Secure Documents\letter.pdf"))
        Member(c, "ReceiveFiles")
        Assert.Contains("Data not ready", c.statusBox.Text)
    End Sub

    <Fact>
    Public Sub FirmLoginSavesItsPasswordEncryptedAndSignsInFromIt()
        Firm()
        Forms.FirmLogin.txtUsername.Text = "5001"
        Forms.FirmLogin.txtPassword.Text = "fpw"
        Forms.FirmLogin.btnLogin.PerformClick()
        Dim saved = File.ReadAllText(Path.Combine(ExeDir, "up.txt"))
        Assert.DoesNotContain("fpw", saved)
        Assert.NotEqual("", LoginToken)

        LoginToken = ""
        _strUsername = ""
        _strPassword = ""
        Dim f = Firm()
        Assert.Equal({"5001", "fpw"}, {_strUsername, _strPassword})
        Assert.NotEqual("", LoginToken)
        Assert.False(CType(Member(f, "gbLogin"), Control).Visible)
    End Sub

End Class
