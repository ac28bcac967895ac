' Wraps common file, folder, process, date and network chores in small standalone helpers that
' share no state and need no call order. Most of them swallow every exception, so a failed copy,
' move, delete or launch leaves no trace. Only the Boolean or String returning helpers report
' failure, through False, "Unknown" or an empty result. Folder-wide helpers work on the top level
' of the given folder only, except MoveFolderWithSubfolders, which recurses.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography

Module GlobalFunctions

    Public Sub RunThis(ByVal commandLine As String)
        Try
            Process.Start(commandLine)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RunThisWithArgs(ByVal TheProgram As String, ByVal TheArgs As String)
        Try
            Process.Start(TheProgram, TheArgs)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub MakeFolder(TheFolder As String)
        Try
            System.IO.Directory.CreateDirectory(TheFolder)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeleteFolder(TheFolder As String)
        Try
            System.IO.Directory.Delete(TheFolder, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' Simple wildcard copy:
    '''  CopyFilesWithWildcard("C:\SourceFolder", "C:\TargetFolder", "ABC*.log")
    Public Function CopyFilesWithWildCard(ByVal fromFolder As String,
                               ByVal toFolder As String,
                               ByVal TheWildCard As String) As Boolean
        ' Stops at the first failed copy and returns False, but files copied before that stay in
        ' the target. Existing target files are overwritten. A pattern with a three-letter
        ' extension such as "*.log" also matches "a.logx", as Directory.GetFiles does.
        Try
            ' copy all files from fromFolder to toFolder
            ' where the file name matches the wildcard parameter
            Dim files() As String =
            System.IO.Directory.GetFiles(fromFolder, TheWildCard)
            Dim pathAndFilename As String = ""
            Dim fileName As String = ""

            For Each pathAndFilename In files
                fileName = Path.GetFileName(pathAndFilename)
                ' GetFiles already returns full paths; the name is re-joined to fromFolder here,
                ' so the source path follows the fromFolder text as given.
                File.Copy(Path.Combine(fromFolder, fileName),
                          Path.Combine(toFolder, fileName), True)
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Sub CopyFileIfNotExists(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            ' An existing target is left untouched, and the copy is skipped without any signal.
            If Not System.IO.File.Exists(toCopy) Then
                System.IO.File.Copy(fromCopy, toCopy, False)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Sub CopyFileWithOverwrite(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            System.IO.File.Copy(fromCopy, toCopy, True)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub CopyFileToFolder(ByVal fromCopy As String, ByVal toCopy As String)
        Try
            ' Plain string joining, so toCopy must already end with a separator: "C:\Out\" plus
            ' "a.txt" gives "C:\Out\a.txt". fromCopy is taken as a name relative to the current
            ' directory.
            toCopy = toCopy & fromCopy
            fromCopy = Directory.GetCurrentDirectory & "\" & fromCopy
            System.IO.File.Copy(fromCopy, toCopy, True)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub mySafeMoveFile(ByVal fromMove As String, ByVal toMove As String)
        Try
            ' Moves only when nothing sits at the target, so an existing file is never replaced.
            ' The skip is silent.
            If Not System.IO.File.Exists(toMove) Then
                System.IO.File.Move(fromMove, toMove)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' Simple wildcard move:
    '''  MoveFilesWithWildcard("C:\SourceFolder", "C:\TargetFolder", "ABC*.log")
    Public Sub MoveFilesWithWildCard(ByVal fromFolder As String,
                               ByVal toFolder As String,
                               ByVal TheWildCard As String)
        Try
            ' move all files from fromFolder to toFolder
            ' where the file name matches the wildcard parameter
            Dim files() As String =
            System.IO.Directory.GetFiles(fromFolder, TheWildCard)
            Dim pathAndFilename As String = ""
            Dim fileName As String = ""

            For Each pathAndFilename In files
                fileName = Path.GetFileName(pathAndFilename)
                ' The True argument lets the move replace a file of the same name in toFolder. The
                ' first failure ends the loop, and later matches stay in fromFolder.
                Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(Path.Combine(fromFolder, fileName),
                                                 Path.Combine(toFolder, fileName), True)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Function MoveFolderWithSubfolders(ByVal sourcePath As String, ByVal destinationPath As String) As Boolean
        Try
            ' Files are moved and subfolders are handled by a recursive call, so the whole tree
            ' ends up under destinationPath. The source folders themselves are not deleted.
            Dim dirInfo = New IO.DirectoryInfo(sourcePath)
            If Not IO.Directory.Exists(destinationPath) Then
                IO.Directory.CreateDirectory(destinationPath)
            End If
            For Each fsInfo In dirInfo.GetFileSystemInfos()
                Dim destName = System.IO.Path.Combine(destinationPath, fsInfo.Name)
                If TypeOf fsInfo Is System.IO.FileInfo Then
                    Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(fsInfo.FullName, destName, True)
                Else
                    ' A False from any nested level is passed straight up, so the top call reports
                    ' a failure anywhere in the tree.
                    If Not MoveFolderWithSubfolders(fsInfo.FullName, destName) Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function


    ''' Simple wildcard delete:
    '''  DeleteFilesWithWildcard("C:\SourceFolder", "ABC*.log")
    Public Sub DeleteFilesWithWildCard(ByVal fromFolder As String,
                               ByVal TheWildCard As String)
        Try
            ' delete all files in fromFolder
            ' where the file name matches the wildcard parameter
            Dim files() As String =
            System.IO.Directory.GetFiles(fromFolder, TheWildCard)
            Dim myFile As String
            ' Deletes in GetFiles order and stops at the first failure, so later matches remain.
            For Each myFile In files
                System.IO.File.Delete(myFile)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeleteZeroSizeFiles(ByVal fromFolder As String)
        Try
            Dim files() As String = System.IO.Directory.GetFiles(fromFolder)
            Dim myFile As String
            For Each myFile In files
                ' Only files of exactly zero bytes in the top level of fromFolder are removed.
                If New FileInfo(myFile).Length = 0 Then
                    System.IO.File.Delete(myFile)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeleteThisFile(ThisFile As String)
        Try
            System.IO.File.Delete(ThisFile)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub MarkReadOnly(TheFolder As String)
        Try
            Dim files() As String = System.IO.Directory.GetFiles(TheFolder)
            Dim pathAndFilename As String = ""
            Dim fileName As String = ""
            For Each pathAndFilename In files
                fileName = Path.GetFileName(pathAndFilename)
                ' SetAttributes replaces the whole attribute set, so a hidden or archive flag is
                ' cleared and only ReadOnly remains.
                System.IO.File.SetAttributes(Path.Combine(TheFolder, fileName), IO.FileAttributes.ReadOnly)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UnMarkReadOnly(TheFolder As String)
        Try
            Dim files() As String = System.IO.Directory.GetFiles(TheFolder)
            Dim pathAndFilename As String = ""
            Dim fileName As String = ""
            For Each pathAndFilename In files
                fileName = Path.GetFileName(pathAndFilename)
                ' Normal clears every attribute, not only ReadOnly.
                System.IO.File.SetAttributes(Path.Combine(TheFolder, fileName), IO.FileAttributes.Normal)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub myDelay(WaitTime As Integer)
        ' WaitTime is in seconds, for example 3 gives 3000 ms. It blocks the calling thread.
        ' Values above 2147483 overflow the Integer product and throw.
        System.Threading.Thread.Sleep(WaitTime * 1000)
    End Sub

    Public Function GetTheDate() As String
        Dim now As DateTime = DateTime.Now
        ' In a custom format "/" becomes the current culture's date separator, so the output is
        ' not always slash-separated.
        Return now.ToString("MM/dd/yyyy")
    End Function

    Public Function GetTheTime() As String
        Dim now As DateTime = DateTime.Now
        Return now.ToString("HH:mm")
    End Function

    Public Function RemoveLeadingZeros(TheString As String)
        ' "0070" gives "70", and an all-zero string such as "000" gives an empty string.
        Return TheString.TrimStart("0"c)
    End Function

    Public Function Browse() As String
        Using fbd As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog

            fbd.Description = "Click on a directory and its path will be displayed in the push dir textbox"
            Dim result As DialogResult = fbd.ShowDialog()

            ' Cancel or closing the dialog falls through to String.Empty, so callers must treat ""
            ' as no choice.
            If result = Windows.Forms.DialogResult.OK Then
                Return fbd.SelectedPath
            End If
        End Using
        Return String.Empty
    End Function

    ''' <summary>
    ''' Open a specified webpage.
    ''' </summary>
    Public Sub OpenWebPage(ByVal myLink As String)
        Try
            System.Diagnostics.Process.Start(myLink)
        Catch ex As Exception
            'ignore
        End Try
    End Sub

    Public Function IsCAPSOn() As Boolean
        If My.Computer.Keyboard.CapsLock = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function TestPort(TheAddress, ThePort) As Boolean
        Try
            ' The constructor connects synchronously. Any failure, including a port that can't be
            ' converted, returns False. The LocalServer setting (Transport) stands in for the host
            ' and port.
            Dim target As New Uri(Transport.LocalUrl("tcp://" & CStr(TheAddress) & ":" & CInt(ThePort) & "/"))
            ' Returns True only if a TCP connection opens. A refused connection, an unresolved
            ' host or a failed CInt lands in the catch.
            Dim serverSocket As New System.Net.Sockets.TcpClient(target.Host, target.Port)
            serverSocket.Close()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function GetFilesMultipleExt(TheFolder As String, searchPattern As String) As String()
        Dim fileList As New List(Of String)
        If IO.Directory.Exists(TheFolder) = True Then
            ' The pattern is split on "|": "*.txt|*.log" runs GetFiles twice and joins the
            ' results. A file matching two patterns appears twice. A missing folder gives an empty
            ' array, not an error.
            Dim searchStrings() As String = Split(searchPattern, "|")
            For Each searchString As String In searchStrings
                fileList.AddRange(IO.Directory.GetFiles(TheFolder, searchString))
            Next
            Return fileList.ToArray
        Else
            Return New String() {}
        End If
    End Function

    Function IsFileLocked(ByVal filename As String) As Boolean
        Dim isLocked As Boolean = False
        Try
            ' Opening read-write with FileShare.None fails with an IOException if another process
            ' holds the file. FileNotFoundException derives from IOException, so its earlier catch
            ' makes a missing file count as unlocked. Other exceptions, such as denied access, go
            ' to the caller.
            Dim fs As FileStream = File.Open(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            fs.Close()
        Catch ex As FileNotFoundException
            isLocked = False
        Catch ex As IOException
            isLocked = True
        End Try
        Return isLocked
    End Function

    Public Function CheckFileLocks(TheFolder As String, searchPattern As String) As Boolean
        Dim fileLocked As Boolean = False
        Try
            Dim theFiles() As String = System.IO.Directory.GetFiles(TheFolder, searchPattern)
            ' Every file is checked without stopping early. An exception part way through, such as
            ' denied access, ends the loop and returns whatever was found so far.
            For Each fn In theFiles
                If IsFileLocked(fn.ToString) = True Then
                    fileLocked = True
                End If
            Next
        Catch ex As Exception

        End Try
        Return fileLocked
    End Function

    Public Function GetAvailableDriveSpace(TheLocation As String) As String
        Try
            Dim MyDriveInfo As System.IO.DriveInfo = New System.IO.DriveInfo(TheLocation)
            ' Divides by 1,000,000 (decimal megabytes) and rounds: 2,500,000,000 free bytes gives
            ' "2500MB". An invalid drive or location returns "Unknown".
            Return Math.Round(MyDriveInfo.TotalFreeSpace / 1000000) & "MB"
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function

    Public Function SafeFolderName(TheFolder As String) As String
        ' Removes every character that is invalid in a file name or a path, so "a:b*c" becomes
        ' "abc". Separators are also removed, so the result is a single folder name.
        Dim regexSearch = New String(Path.GetInvalidFileNameChars()) + New String(Path.GetInvalidPathChars())
        For Each c As Char In regexSearch
            TheFolder = TheFolder.Replace(c.ToString(), "")
        Next
        Return TheFolder
    End Function

End Module
