Imports System.IO
Friend Class frmSetupRemote
	Inherits System.Windows.Forms.Form

	Private Sub btnSetup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSetup.Click
		Command1_Run()

		Me.Hide()
		frmInstalled.Show()
	End Sub
	Private Sub Command1_Run() 'Let's create Config File for Rem acmain in program dir
		Dim cfgfile As String

		UserName = user.Text

		ProgramDir = programdirectory.Text
		If Not Directory.Exists(ProgramDir) Then MakeFolder((ProgramDir))

		ProgramDir2 = ProgramDir
		ProgramDir = ProgramDir & "\"

		'first open up the config file
		cfgfile = ProgramDir & "bzremote.cfg"

		' The lines are client ID, work folder, files to send, then 9000. getConfig reads the
		' first three back in that order.
		Using astreamwrite As StreamWriter = File.CreateText(cfgfile)
			astreamwrite.WriteLine(UserName)
			astreamwrite.WriteLine(WorkDirectory)
			' An empty gFilesToSend falls back to gFilesToSend2.
			If gFilesToSend = "" Then
				astreamwrite.WriteLine(gFilesToSend2)
			Else
				astreamwrite.WriteLine(gFilesToSend)
			End If


			astreamwrite.WriteLine("9000")
		End Using

		'Ok, send this info to frmInstalled
		IconTitle = icontitlebox.Text
		userType = "Remote"
		setupFiles()

	End Sub
	Public Sub showBox()
		programdirectory.Text = MyDrive & "\Program Files\RAS\secondary"
		Me.Show()
	End Sub
	Private Sub getConfig()
		Dim cfgfile As String
		Try
			cfgfile = ""
			' This work folder is kept when no earlier config is found.
			WorkDirectory = MyDrive & "\remote"

			If File.Exists(MyDrive & "\Program Files\RAS\secondary\bzremote.cfg") Or File.Exists("c:\users\public\RAS\secondary\bzremote.cfg") Then
				If File.Exists(MyDrive & "\Program Files\RAS\secondary\bzremote.cfg") Then cfgfile = MyDrive & "\Program Files\RAS\secondary\bzremote.cfg"
				If File.Exists("c:\users\public\RAS\secondary\bzremote.cfg") Then cfgfile = "c:\users\public\RAS\secondary\bzremote.cfg"

				Using aStreamReader As StreamReader = File.OpenText(cfgfile)
					user.Text = aStreamReader.ReadLine
					WorkDirectory = aStreamReader.ReadLine
					gFilesToSend = aStreamReader.ReadLine
				End Using
			End If

		Catch excep As System.Exception

		End Try
	End Sub

    ''' <summary>
    ''' Fills in the client ID, work folder and files to send from an existing config.
    ''' </summary>
    Private Sub frmSetupRemote_Load(sender As Object, e As EventArgs) Handles Me.Load
        getConfig()
    End Sub
End Class
