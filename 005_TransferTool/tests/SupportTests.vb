Imports TransferTool

''' <summary>
''' The Support tab: logs and diagnostics sent with SendFile, and the port tests, which reach the
''' local server through the LocalServer setting.
''' </summary>
Public Class SupportTests
    Inherits Stand

    <Fact>
    Public Sub ClientAndFirmSendTheirLogsAndDiagnostics()
        File.AppendAllText(Path.Combine(ExeDir, "ClientTool.log"), "")
        File.AppendAllText(Path.Combine(ExeDir, "FirmTool.log"), "")
        Member(Client(), "btnSupportDiagsLogs_Click", Nothing, EventArgs.Empty)
        Assert.Equal("Diags and logs have been sent", Forms.MyMessageBox.Label1.Text)
        Dim f = Firm()
        f.username.Text = "1001"
        Member(f, "btnSupportDiagsLogs_Click", Nothing, EventArgs.Empty)
        Assert.Equal("Logs have been sent", Forms.MyMessageBox.Label1.Text)
        Dim received = Names(Path.Combine(Data, "received", "1001"))
        For Each sent In {"ClientTool.log", "senddiags.txt", "FirmTool.log", "senddiagsfirm.txt"}
            Assert.Contains(sent, received)
        Next
        Assert.False(File.Exists(Path.Combine(ExeDir, "senddiags.txt")))
    End Sub

    <Fact>
    Public Sub PortTestsAnswerFromTheLocalServer()
        Dim c = Client()
        For Each test In {"btnSupportTransferPort_Click", "btnSupportHostingPort_Click", "btnSupportSecureSendPort_Click"}
            Forms.MyMessageBox.Label1.Text = ""
            Member(c, test, Nothing, EventArgs.Empty)
            Assert.EndsWith("is successful", Forms.MyMessageBox.Label1.Text)
        Next
    End Sub

End Class
