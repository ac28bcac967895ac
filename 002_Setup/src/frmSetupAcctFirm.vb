Imports VB = Microsoft.VisualBasic

Friend Class frmSetupAcctFirm
	Inherits System.Windows.Forms.Form

	Private Sub btnSetup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSetup.Click
		Command1_Run()
		Me.Hide()
		frmInstalled.Show()
	End Sub
	Sub Command1_Run()
		Try

			Dim AFile As Object
			Dim cfgfile As String
			Dim acfg As String

			acfg = ""
			RASFolder = MyDrive & "\remote"
			BackupDirectory = RASFolder & "\backup"
			ReviewDirectory = RASFolder & "\review"
			WorkDirectory = RASFolder & "\work"
			If System.IO.File.Exists(MyDrive & "\Program Files\RAS\firm\acremote.cfg") Or System.IO.File.Exists("c:\users\public\RAS\firm\acremote.cfg") Then
				If System.IO.File.Exists(MyDrive & "\Program Files\RAS\firm\acremote.cfg") Then acfg = MyDrive & "\Program Files\RAS\firm\acremote.cfg"
				If System.IO.File.Exists("c:\users\public\RAS\firm\acremote.cfg") Then acfg = "c:\users\public\RAS\firm\acremote.cfg"

				cfgfile = acfg

				Using aStreamReader As System.IO.StreamReader = System.IO.File.OpenText(cfgfile)

					AFile = aStreamReader.ReadLine

					'check for drive change
					If VB.Left(AFile, Len("RAS Folder=")) = "RAS Folder=" Then
						' A first line of "RAS Folder=D:\remote" gives "D:\remote". Any other
						' first line loses its last five characters.
						RASFolder = VB.Right(AFile, Len(AFile) - Len("RAS Folder="))
					Else
						RASFolder = VB.Left(AFile, Len(AFile) - 5)
					End If
					' A drive root such as "D:\" becomes "D:" so the folders below get one
					' backslash, as in "D:\backup".
					If VB.Right(RASFolder, 2) = ":\" Then RASFolder = VB.Left(RASFolder, Len(RASFolder) - 1)
					BackupDirectory = RASFolder & "\backup"
					ReviewDirectory = RASFolder & "\review"
					WorkDirectory = RASFolder & "\work"
				End Using
			End If

			ProgramDir = programdirectory.Text
			If Not System.IO.Directory.Exists(ProgramDir) Then MakeFolder((ProgramDir))

			ProgramDir2 = ProgramDir
			ProgramDir = ProgramDir & "\"

			'first open up the config file
			cfgfile = ProgramDir & "acremote.cfg"

			'now create new file
			Using astreamwrite As System.IO.StreamWriter = System.IO.File.CreateText(cfgfile)
				' This uses the "RAS Folder=" form that the read above expects when setup runs
				' again.
				astreamwrite.WriteLine("RAS Folder=" & RASFolder)
				astreamwrite.WriteLine("9000")
			End Using

		Catch excep As System.Exception
		End Try
		' These still run if reading or writing the config threw, because the catch ignores every
		' exception.
		IconTitle = icontitlebox.Text
		userType = "AcctFirm"
		'Ok, send this info to frmInstalled

		setupFiles()
	End Sub
End Class
