Imports System.Windows.Forms
Imports TransferTool

''' <summary>
''' The transfer jobs, each run through the forms' own routines against the server stand-in,
''' checked by the files that land and the flags the code sets.
''' </summary>
Public Class TransferTests
    Inherits Stand

    ' The client sends working data (SWD, confirmed in SWDContinue: ClientTO), which needs ClientFrom.
    Private Function ClientSendsWorkingData() As mainFormClient
        Api.SetFlag("ClientFrom", "1001", 1)
        Dim c = Client()
        Put(gDirectory, "company.qbw", "company.dat")
        ' The confirmation is modal: its OK is pressed once it shows.
        AddHandler Forms.SWDContinue.Shown, Sub() Forms.SWDContinue.btnOK.PerformClick()
        c.SWD()
        Assert.Contains(Message9, c.statusBox.Text)
        Assert.Empty(Names(gDirectory))
        Assert.Equal({"company.dat", "company.qbw"}, Names(BackupDir))
        Assert.Equal({1, 0}, {Flag("ClientTo"), Flag("ClientFrom")})
        Return c
    End Function

    ' The client retrieves what the firm or remote office sent (RWD: ClientFROM).
    Private Sub ClientRetrievesWorkingData(content As String)
        Dim c = Client()
        c.RWD()
        Assert.Contains(Message9, c.statusBox.Text)
        Assert.Equal(content, File.ReadAllText(Path.Combine(gDirectory, "company.qbw")))
        Assert.Equal({0, 1}, {Flag("FirmTo"), Flag("ClientFrom")})
    End Sub

    <Fact>
    Public Sub ClientSendsReviewDataAndFirmRetrievesItIntoReview()
        Dim c = Client()
        Put(gDirectory, "company.qbw", "notes.txt")
        c.SRD()
        Assert.Contains(Message9, c.statusBox.Text)
        Assert.Equal(1, Flag("SendOnly"))

        Click(Firm(), "btnTransferRetrieveData_Click")
        Assert.Equal({"company.qbw", "notes.txt"}, Names(gReviewDirectory & "\1001"))
        Assert.Equal(0, Flag("SendOnly"))
    End Sub

    <Fact>
    Public Sub WorkingDataGoesToTheFirmAndComesBackToTheClient()
        ClientSendsWorkingData()
        Dim f = Firm()
        Click(f, "btnTransferRetrieveData_Click")
        Assert.Equal({"company.dat", "company.qbw"}, Names(gDirectory & "\1001"))
        Assert.Equal({"company.dat", "company.qbw"}, Names(gBackupDirectory & "\1001\fromclient"))
        Assert.Equal({1, 0}, {Flag("FirmFrom"), Flag("ClientTo")})

        File.WriteAllText(gDirectory & "\1001\company.qbw", "worked on by the firm")
        Click(f, "btnTransferSendToClient_Click")
        Assert.Contains(Message9, f.statusBox.Text)
        Assert.False(Directory.Exists(gDirectory & "\1001"))
        Assert.Equal({"company.dat", "company.qbw"}, Names(gBackupDirectory & "\1001\toclient"))
        Assert.Equal({1, 0}, {Flag("FirmTo"), Flag("FirmFrom")})

        ClientRetrievesWorkingData("worked on by the firm")
    End Sub

    <Fact>
    Public Sub WorkingDataGoesToTheRemoteOfficeAndComesBackToTheClient()
        ClientSendsWorkingData()
        Configure("bzremote.cfg", "1001", Path.Combine(Root, "remote"), "All", "9000")
        Dim r = Forms.mainFormRemote
        r.Show()
        r.password.Text = "pw1"
        Member(r, "btnRetrieve_Click", Nothing, EventArgs.Empty)
        Assert.Equal({"company.dat", "company.qbw"}, Names(WorkDir))
        Assert.Equal({"company.dat", "company.qbw"}, Names(BackupDir & "\fromclient"))
        Assert.Equal({1, 0}, {Flag("FirmFrom"), Flag("ClientTo")})

        File.WriteAllText(WorkDir & "\company.qbw", "worked on by the office")
        Member(r, "btnSend_Click", Nothing, EventArgs.Empty)
        Assert.Contains(Message9, r.statusBox.Text)
        Assert.Empty(Names(WorkDir))
        Assert.Equal({1, 0}, {Flag("FirmTo"), Flag("FirmFrom")})

        ClientRetrievesWorkingData("worked on by the office")
    End Sub

    <Fact>
    Public Sub FirmSendsToAnotherOfficeWhichRetrievesIt()
        Api.SetFlag("FirmFrom", "1001", 1)
        Dim f = Firm()
        Put(gDirectory & "\1001", "company.qbw")
        ' The confirmation is modal: its OK is pressed once it shows.
        AddHandler Forms.STOContinue.Shown, Sub() Forms.STOContinue.btnOK.PerformClick()
        Click(f, "btnTransferSendToOffice_Click")
        Assert.Contains(Message9, f.statusBox.Text)
        Assert.Equal({"company.qbw"}, Names(gBackupDirectory & "\1001\tooffice"))
        Assert.Equal({1, 0}, {Flag("FirmToOffice"), Flag("FirmFrom")})

        Click(Firm("office"), "btnTransferRetrieveData_Click")
        Assert.Equal({"company.qbw"}, Names(gDirectory & "\1001"))
        Assert.Equal({"company.qbw"}, Names(gBackupDirectory & "\1001\fromoffice"))
        Assert.Equal({0, 1}, {Flag("FirmToOffice"), Flag("FirmFrom")})
    End Sub

    <Fact>
    Public Sub ErrorsStopTheTransferWithTheirMessage()
        Dim c = Client()
        c.SRD()
        Assert.Contains(Message8, c.statusBox.Text)
        Put(gDirectory, "company.qbw")
        c.password.Text = "wrong"
        c.SRD()
        Assert.Contains("You typed the wrong password", c.statusBox.Text)
        Assert.Equal(0, Flag("SendOnly"))
        c.password.Text = "pw1"
        c.RWD()
        Assert.Contains(Message7, c.statusBox.Text)
        Api.SetFlag("FirmTo", "1001", 1)
        c.SRD()
        Assert.Contains(Message7, c.statusBox.Text)

        Click(Firm(), "btnTransferRetrieveData_Click")
        Assert.Contains(Message7, Forms.mainFormFirm.statusBox.Text)
    End Sub

End Class
