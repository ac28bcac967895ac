' Holds the shared settings the setup modules read, and the entry point that picks a setup form.
' Main closes running Tool processes, stops a Windows service, records the drive and picks the
' form from the first argument.
Imports System.Windows.Forms
Imports System.Reflection
Imports System.ServiceProcess
Module mGlobals

    Public UserName As String
    Public userType As String
    Public DesktopDir As String
    Public OSDir As String
    Public DLLDir32 As String
    Public DLLDir64 As String
    Public ReviewDirectory As String
    Public BackupDirectory As String
    Public WorkDirectory As String
    Public ProgramDir As String
    Public ProgramDir2 As String
    Public IconTitle As String

    Public ConfigFileName As String

    Public MyDrive As String

    Public RASFolder As String

    Public gFilesToSend As String
    Public gFilesToSend2 As String

    Sub Main(ByVal args() As String)

        Try
            For Each p As Process In Process.GetProcessesByName("Tool") 'close the main tool, it mignt be open
                p.Kill()
            Next
        Catch ex As Exception

        End Try

        Try

            Dim serviceController As ServiceController
            serviceController = New ServiceController("Program Compatibility Assistant Service")
            serviceController.Stop()

        Catch ex As Exception

        End Try

        ' For an app folder "D:\Apps" this gives "D:".
        MyDrive = Left(My.Application.Info.DirectoryPath, 2)

        gFilesToSend2 = "QBWs only"

        Try

            ' Each check is independent, and Application.Run blocks until its form closes. With no
            ' arguments, args(0) throws and the catch runs the client form. An unknown argument
            ' runs no form, and "-firm" leaves ConfigFileName unset.
            If args(0) = "-client" Then
                ConfigFileName = "clremote.cfg"
                Application.Run(frmSetupAcctClient)
            End If

            If args(0) = "-firm" Then
                Application.Run(frmSetupAcctFirm)
            End If

            If args(0) = "-primary" Then
                ConfigFileName = "bzmainremote.cfg"
                Application.Run(frmSetupAcctClient)
            End If

            If args(0) = "-secondary" Then
                Application.Run(frmSetupRemote)
            End If

        Catch ex As Exception

            ConfigFileName = "clremote.cfg"
            Application.Run(frmSetupAcctClient)

        End Try

    End Sub

End Module
