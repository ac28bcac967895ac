' Settings dialog that reads and writes acremote.cfg beside the executable, a two-line file
' holding "RAS Folder=" plus a folder path, then the chosen port text. ShowBox loads that file, or
' selects the first port entry when the file is absent, and shows the form. Saving rewrites the
' file, sets the shared RASFolder, creates backup, review and work subfolders under it, then
' restarts the application.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Friend Class frmSetupFirm
	Inherits System.Windows.Forms.Form


    Private Sub btnSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSave.Click
        ' Forward slashes become backslashes so the subfolder paths below are joined with a
        ' consistent separator.
        RASFolderField.Text = Replace(RASFolderField.Text, "/", "\")

        Dim wInputFile As String = My.Application.Info.DirectoryPath & "\acremote.cfg"
		'Open RAS Tabs configuration file
		Using wStream As StreamWriter = File.CreateText(wInputFile)
			wStream.WriteLine("RAS Folder=" & RASFolderField.Text)
			' The port line is the list item's own text, which ShowBox later matches against its
			' five literal strings.
			wStream.WriteLine(ListPort.SelectedItem.ToString)
		End Using

		'Set Global Directory path
		RASFolder = RASFolderField.Text

		' A drive root such as "C:\" is trimmed to "C:" so appending "\backup" gives "C:\backup"
		' rather than "C:\\backup".
		If VB.Right(RASFolder, 2) = ":\" Then
			RASFolder = VB.Left(RASFolder, Len(RASFolder) - 1)
		End If
		'Make backup, review, work folders if not exists
		MakeFolder(RASFolder & "\backup")
		MakeFolder(RASFolder & "\review")
		MakeFolder(RASFolder & "\work")
        Application.Restart()
    End Sub

    Private Sub btwCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Public Sub ShowBox()
		Dim wFileName, wFolderPath, wText1, wtextport As String

        'set port and folder path
		With Me
            If File.Exists(My.Application.Info.DirectoryPath & "\acremote.cfg") Then
                Dim wInputFile As String = My.Application.Info.DirectoryPath & "\acremote.cfg"

                'Open RAS Tabs configuration file
                Using wStream As StreamReader = File.OpenText(wInputFile)
                    gDirectory = wStream.ReadLine()
                    ' Drops the prefix by keeping every character after its length, so "RAS
                    ' Folder=D:\RAS" gives "D:\RAS"; gDirectory keeps the whole line.
                    Me.RASFolderField.Text = VB.Right(gDirectory, Len(gDirectory) - Len("RAS Folder="))
                    wtextport = wStream.ReadLine

                    ' Entries 0 to 4 match these strings in list order; any other text leaves
                    ' nothing selected.
                    If wtextport = "9000" Then
                        Me.ListPort.SetSelected(0, True)
                    End If
                    If wtextport = "9001" Then
                        Me.ListPort.SetSelected(1, True)
                    End If
                    If wtextport = "9006" Then
                        Me.ListPort.SetSelected(2, True)
                    End If
                    If wtextport = "9000/9006" Then
                        Me.ListPort.SetSelected(3, True)
                    End If
                    If wtextport = "9001/9006" Then
                        Me.ListPort.SetSelected(4, True)
                    End If
                End Using
            Else
                Me.ListPort.SetSelected(0, True)
            End If


            wFolderPath = Me.RASFolderField.Text


			If VB.Right(wFolderPath, 2) = ":\" Then
                wFolderPath = VB.Left(wFolderPath, Len(wFolderPath) - 1)
            End If

			wFileName = wFolderPath & "\backup"
			wText1 = wFolderPath & "\review"
            wFolderPath = wFolderPath & "\work"

			.Show()
		End With
	End Sub

	Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
		Dim wDir As String

		wDir = Browse
        ' An empty result from Browse leaves the current path unchanged.
        If wDir.Length > 0 Then
            RASFolderField.Text = wDir
        End If
    End Sub
End Class
