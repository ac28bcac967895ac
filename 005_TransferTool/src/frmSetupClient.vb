' Keeps the client settings in a four-line config file in the application's folder: user ID, data
' directory, the chosen files-to-send item and the chosen port item. ShowBox loads these into the
' form before showing it. btnSave_Click writes them back in the same line order, so the two
' methods must change together. Saving then creates the directory and restarts the application.
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.IO

Friend Class frmSetupClient
    Inherits System.Windows.Forms.Form
    
    Private Sub btnSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSave.Click
       If user.Text = "" Then
          MyMessageBox.ShowBox("You must put in the User ID")
          Exit Sub
       End If
       ' Forward slashes become backslashes, so "C:/Data" is saved as "C:\Data".
       directory.Text = Replace(directory.Text, "/", "\")
       user.Text = RemoveLeadingZeros(user.Text)
       Dim filename As String = My.Application.Info.DirectoryPath & "\" & ConfigFileName
       ' File.CreateText overwrites any existing file.
       Using sw As StreamWriter = File.CreateText(filename)
          sw.WriteLine(user.Text)
          sw.WriteLine(directory.Text)
          sw.WriteLine(ListFilesToSend.SelectedItem.ToString)
          sw.WriteLine(ListPort.SelectedItem.ToString)
       End Using
       MakeFolder(directory.Text)
       Application.Restart()

    End Sub

    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Close() 
    End Sub

	Public Sub ShowBox()
      If ConfigFileName = "bzmainremote.cfg" Then
         Text = "RAS Primary Setup"
      End If
      If File.Exists(My.Application.Info.DirectoryPath & "\" & ConfigFileName) = True Then
         Dim filename As String = My.Application.Info.DirectoryPath & "\" & ConfigFileName
         Dim sr As StreamReader = File.OpenText(filename)
         Try
            user.Text = sr.ReadLine()
            directory.Text = sr.ReadLine()
            Dim temp As String = sr.ReadLine
            ' Any other text, including a missing line, selects the first item.
            If temp = "QBWs only" Then
               ListFilesToSend.SetSelected(1, True)
            Else
               ListFilesToSend.SetSelected(0, True)
            End If
            temp = sr.ReadLine
            ' Each port string maps to a fixed list index from 0 to 4, and an unrecognised value
            ' leaves the selection unchanged.
            If temp = "9000" Then
               ListPort.SetSelected(0, True)
            End If
            If temp = "9001" Then
               ListPort.SetSelected(1, True)
            End If
            If temp = "9006" Then
               ListPort.SetSelected(2, True)
            End If
            If temp = "9000/9006" Then
               ListPort.SetSelected(3, True)
            End If
            If temp = "9001/9006" Then
               ListPort.SetSelected(4, True)
            End If

         Finally
            If sr IsNot Nothing Then
               DirectCast(sr, IDisposable).Dispose()
            End If
         End Try
      Else
         ' With no file yet, the first port and the first files option are selected.
         ListPort.SetSelected(0, True)
         ListFilesToSend.SetSelected(0, True)
      End If
      Show()
   End Sub

   Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
      Dim x As String = Browse()
      ' An empty result means no folder was chosen, so the current text is kept.
      If x.Length > 0 Then
         directory.Text = x
      End If
   End Sub

   Private Sub btnMakeSubfolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMakeSubfolder.Click
      ' Disabling the button stops the subfolder name being appended twice.
      btnMakeSubfolder.Enabled = False
      ' A drive root such as "D:\" already ends in a backslash, so this gives "D:\Accounting Data"
      ' without a doubled separator.
      If VB.Right(directory.Text, 2) = ":\" Then
         directory.Text = directory.Text & "Accounting Data"
      Else
         directory.Text = directory.Text & "\Accounting Data"
      End If
   End Sub
   Private Sub btnUseUsersFolder_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnUseUsersFolder.Click
      directory.Text = "C:\Users\Public\Documents\Intuit\QuickBooks\Company Files"
   End Sub
End Class
