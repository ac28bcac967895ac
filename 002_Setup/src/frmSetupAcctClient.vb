Partial Friend Class frmSetupAcctClient
	Inherits System.Windows.Forms.Form
	
	Public Sub btnSetup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSetup.Click
		Command1_Run()
		Me.Hide()
		frmInstalled.Show()
	End Sub
	
	' *************************************************
	' Add the appropriate files to the Startup Directory
	' *************************************************
	Sub Command1_Run()
		
		'first build the config file in the program directory
		UserName = user.Text
		ProgramDir = programdirectory.Text
		If Not System.IO.Directory.Exists(ProgramDir) Then
			MakeFolder(ProgramDir)
		End If
		ProgramDir2 = ProgramDir
		ProgramDir = ProgramDir & "\"
		
		
		Dim tmpBuf As String = ProgramDir & ConfigFileName
		
		' An existing config file is left as it is, so a changed client ID is not saved to it.
		If System.IO.File.Exists(tmpBuf) Then
			'if you add the same thing to the registry and startup folder,
			' it will be run twice...
		Else 
			Using outfile As System.IO.StreamWriter = System.IO.File.CreateText(tmpBuf)
                ' need a line feed because
                ' readline in the getConfig looks for one
                outfile.WriteLine(UserName)
                outfile.WriteLine(WorkDirectory)
                If gFilesToSend = "" Then
                    outfile.WriteLine(gFilesToSend2)
                Else
                    outfile.WriteLine(gFilesToSend)
                End If

                ' getConfig reads back only the first three lines, so this fourth line is never
                ' read on this screen.
                outfile.WriteLine("9000")
            End Using
		End If
		
		IconTitle = icontitlebox.Text
		userType = "AcctClient"
		setupFiles()
	End Sub
	
	Sub showBox()
		If ConfigFileName = "bzmainremote.cfg" Then
			Me.Text = "RAS Primary Setup"
			programdirectory.Text = "c:\users\public\RAS\primary"
            icontitlebox.Text = "RAS Primary Tool"
		End If
		Me.Show()
	End Sub
	
	Private Sub getConfig()
        Try
            Dim tmpstr As String = ""

            mGlobals.WorkDirectory = mGlobals.MyDrive & "\Accounting Data"

            Dim tmpBuf As String = mGlobals.ProgramDir & mGlobals.ConfigFileName
            If System.IO.File.Exists(tmpBuf) Then
                Using sr As System.IO.StreamReader = System.IO.File.OpenText(tmpBuf)
                    'read the three lines in this file
                    user.Text = sr.ReadLine()
                    mGlobals.WorkDirectory = sr.ReadLine()
                    mGlobals.gFilesToSend = sr.ReadLine()
                End Using
            End If
        Catch e As Exception
        End Try
    End Sub
	
	Private Sub frmSetupAcctClient_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		getConfig()
		showBox()
	End Sub
	
	Private Sub user_Changed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles user.TextChanged
		If ConfigFileName = "bzmainremote.cfg" Then
		Else
			programdirectory.Text = "c:\users\public\RAS\client" & user.Text
		End If
	End Sub
End Class
