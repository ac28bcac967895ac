' Helpers for file system, process and small UI tasks used by the setup code. Each one wraps a
' single framework call or a short loop in Try/Catch, so none of them lets an exception reach the
' caller. Some show the message in a MessageBox and others swallow it silently, so a caller can't
' tell success from failure. The wildcard helpers list files with Directory.GetFiles and then
' rebuild each target path from the bare file name. The module keeps no state of its own.
Imports System.IO
Imports System.Net.Sockets
Module GlobalFunctions

    Sub RunThis(ByVal commandLine As String)
        Try
            ' The whole string is passed as the file name, so arguments written inside it are not
            ' split off; RunThisWithArgs takes them separately.
            Process.Start(commandLine)

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Same launch as RunThis, but a failure is swallowed without any message.
    ''' </summary>
    Sub RunThisWithArgs(ByVal TheProgram As String, ByVal TheArgs As String)
        Try
            Process.Start(TheProgram, TheArgs)

        Catch ex As Exception

        End Try
    End Sub

    Sub MakeFolder(ByVal TheFolder As String)
        Try
            Directory.CreateDirectory(TheFolder)

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Sub DeleteFolder(ByVal TheFolder As String)
        Try
            Directory.Delete(TheFolder, True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any exception ends the loop, so files after the first failed copy are skipped, and a
    ''' message is shown.
    ''' </summary>
    Sub CopyFilesWithWildCard(ByVal fromFolder As String,
                              ByVal toFolder As String,
                              ByVal TheWildCard As String)
        Try
            For Each filepath As String In Directory.GetFiles(fromFolder, TheWildCard)
                ' fromFolder must not end with a separator: for "C:\src" and "C:\src\a.dll" this
                ' skips 7 characters and gives "a.dll", while "C:\src\" would cut off the first
                ' letter of the name.
                Dim filename As String = filepath.Substring(fromFolder.Length + 1)
                File.Copy(Path.Combine(fromFolder, filename),
                          Path.Combine(toFolder, filename), True)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Sub CopyFileIfNotExists(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            ' An existing destination is left untouched, and any copy failure is swallowed
            ' silently.
            If File.Exists(toCopy) = False Then
                File.Copy(fromCopy, toCopy, False)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Sub CopyFileWithOverwrite(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            File.Copy(fromCopy, toCopy, True)

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Sub CopyFileToFolder(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            ' toCopy must end with a separator and fromCopy must be a bare name in the current
            ' directory: "Tool.exe" with "C:\Prog\" copies "<current dir>\Tool.exe" to
            ' "C:\Prog\Tool.exe", overwriting it.
            toCopy = toCopy + fromCopy
            fromCopy = Directory.GetCurrentDirectory + "\" + fromCopy
            File.Copy(fromCopy, toCopy, True)

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Sub mySafeMoveFile(ByVal fromMove As String, ByVal toMove As String)
        Try
            ' The move happens only when the destination is free, so the source stays in place if
            ' a file already has that name.
            If File.Exists(toMove) = False Then
                File.Move(fromMove, toMove)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Sub MoveFilesWithWildCard(ByVal fromFolder As String,
                              ByVal toFolder As String,
                              ByVal TheWildCard As String)
        Try
            For Each filepath As String In Directory.GetFiles(fromFolder, TheWildCard)
                Dim filename As String = filepath.Substring(fromFolder.Length + 1)
                ' The overwrite flag is True here, so existing files in toFolder are replaced,
                ' unlike mySafeMoveFile.
                FileIO.FileSystem.MoveFile(Path.Combine(fromFolder, filename),
                                           Path.Combine(toFolder, filename), True)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    Sub DeleteFilesWithWildCard(ByVal fromFolder As String,
                                ByVal TheWildCard As String)
        Try
            For Each filepath As String In Directory.GetFiles(fromFolder, TheWildCard)
                ' The first failed delete ends the loop silently, so later matches stay on disk.
                File.Delete(filepath)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Sub DeleteZeroSizeFiles(ByVal fromFolder As String)
        Try
            For Each filepath As String In Directory.GetFiles(fromFolder)
                ' Only files directly in the folder are checked; subfolders are not visited.
                If New FileInfo(filepath).Length = 0 Then
                    File.Delete(filepath)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Sub DeleteThisFile(ByVal ThisFile As String)
        Try
            File.Delete(ThisFile)

        Catch ex As Exception

        End Try
    End Sub

    Sub MarkReadOnly(ByVal TheFolder As String)
        Try
            For Each filepath As String In Directory.GetFiles(TheFolder)
                Dim filename As String = filepath.Substring(TheFolder.Length + 1)
                ' SetAttributes replaces the whole attribute set, so flags such as Hidden are
                ' cleared and only ReadOnly remains.
                File.SetAttributes(Path.Combine(TheFolder, filename), FileAttributes.ReadOnly)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Sub UnMarkReadOnly(ByVal TheFolder As String)
        Try
            For Each filepath As String In Directory.GetFiles(TheFolder)
                Dim filename As String = filepath.Substring(TheFolder.Length + 1)
                ' Normal clears every attribute, including ReadOnly.
                File.SetAttributes(Path.Combine(TheFolder, filename), FileAttributes.Normal)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Sub myDelay(ByVal WaitTime As Integer)
        ' WaitTime is in seconds: 3 sleeps 3000 ms and blocks the calling thread, which freezes a
        ' form if called from the UI thread.
        System.Threading.Thread.Sleep(WaitTime * 1000)
    End Sub

    Function GetTheDate() As String
        ' Gives month, day and year, such as "03/07/2024"; the "/" becomes the current culture's
        ' date separator.
        Dim TheDate As String = DateTime.Now.ToString("MM/dd/yyyy")
        Return TheDate
    End Function

    Function GetTheTime() As String
        ' Uses a 24-hour clock, so 2:05 PM gives "14:05".
        Dim TheTime As String = DateTime.Now.ToString("HH:mm")
        Return TheTime
    End Function

    Function RemoveLeadingZeros(ByVal TheString As String)
        ' "007" gives "7", and an all-zero string such as "000" gives an empty string.
        RemoveLeadingZeros = TheString.TrimStart("0"c)
    End Function

    Function Browse() As String
        Using folderBrowser As New FolderBrowserDialog()
            folderBrowser.Description = "Click on a directory and its path will be displayed in the push dir textbox"

            If folderBrowser.ShowDialog() = DialogResult.OK Then
                Return folderBrowser.SelectedPath
            End If
        End Using
        ' Reached when the dialog is cancelled or closed, so callers get an empty string instead
        ' of a path.
        Return String.Empty
    End Function

    Sub OpenWebPage(myLink As String)
        Try
            ' Behaves like RunThis, but any failure is swallowed without a message.
            Process.Start(myLink)

        Catch ex As Exception

        End Try
    End Sub

    Function IsCAPSOn() As Boolean
        If My.Computer.Keyboard.CapsLock = True Then
            Return True
        End If

        Return False
    End Function

    Function TestPort(ByVal TheAddress, ByVal ThePort) As Boolean

        Try
            ' The constructor resolves the address and connects synchronously, so True means the
            ' port accepted a TCP connection. Any failure to resolve or connect returns False.
            Dim tcpClient As New TcpClient(TheAddress, ThePort)
            tcpClient.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetFilesMultipleExt(ByVal TheFolder As String,
                                        ByVal searchPattern As String) As String()

        Dim sXtemp() As String
        Dim sXFulldir As New List(Of String)

        If Not Directory.Exists(TheFolder) Then

            Return New String() {}

        End If

        ' "*.txt|*.pdf" gives two patterns, each passed to its own GetFiles call.
        sXtemp = Split(searchPattern, "|")

        For Each sXString As String In sXtemp

            ' Results are appended per pattern, so a file matched by two overlapping patterns
            ' appears twice.
            sXFulldir.AddRange(Directory.GetFiles(TheFolder, sXString))

        Next

        Return sXFulldir.ToArray

    End Function
End Module
