''' <summary>
''' Holds the program-wide settings, status messages and error flags, and the startup path that
''' fills them. Main finds the program drive and desktop folder, calls getConfig, and then runs one
''' form chosen by gRunType. getConfig picks a mode from the first config file it finds beside the
''' executable, checking clremote, acremote, bzremote and then bzmainremote. It reads that file's
''' lines into the globals and builds the folder paths from gDirectory. The forms read these public
''' fields, and the transfer handlers set the error flags that ClearTransferErrors resets.
''' </summary>
Module mGlobals

    ''' <summary>
    ''' Common suffix added to most error texts; it must stay declared above them, because module
    ''' fields are initialised in declaration order and a later position would leave it Nothing when
    ''' they are built.
    ''' </summary>
    Public Message0 As String = "  - Open a Support Ticket through the Support tab. If you are unable, please call 800-555-0100."
    Public Message1 As String = "Opening SSL Channel"
    Public Message2 As String = "Starting transfer"
    Public Message3 As String = "You typed the wrong password" & Message0
    Public Message3B As String = "You typed the wrong password (Your Caps Lock is on)" & Message0
    Public Message4 As String = "ERROR: Please verify your internet connection" & Message0
    Public Message5 As String = "ERROR: Please verify everyone in the office has the accounting program closed" & Message0
    Public Message6 As String = "ERROR: General Error...Please close and reopen Tool then try again"
    Public Message7 As String = "ERROR: Data is not ready" & Message0
    Public Message8 As String = "ERROR: No files in folder" & Message0
    Public Message9 As String = "Transfer is complete...You may now close the Tool"
    Public Message10 As String = "ERROR: Transfer Folder is not available" & Message0
    Public Message11 As String = "ERROR: Please verify the data is closed" & Message0
    Public Message12 As String = "ERROR: Was not able to copy files to backup folder" & Message0
    ''' <summary>
    ''' Set to 1 by clremote.cfg or bzmainremote.cfg, 2 by acremote.cfg and 3 by bzremote.cfg; it
    ''' stays at the Integer default 0 when no config file exists.
    ''' </summary>
    Public gRunType As Integer
    Public gDirectory As String
    Public gUser As String
    Public gPassword As String
    Public gBackupDirectory As String
    Public gReviewDirectory As String
    Public gFilesToSend As String
    Public gDesktopDir As String
    ''' <summary>
    ''' Raw port line from the config file, either one port or "up/down"; getConfig splits it into
    ''' gPortNumberUp and gPortNumberDown.
    ''' </summary>
    Public gPortNumber As String
    Public gPortNumberUp As String
    Public gPortNumberDown As String
    Public BuildDate As String
    Public CompileDate As String
    Public NoClick As Integer = 0
    Public SendFromBackup As Integer = 0
    Public UseEmptyDir As Integer = 0

    Public strExtension As String = ""
    Public strName As String = ""
    Public LoginToken As String = ""
    Public strRename As String
    Public strAllNames As String()
    Public ConfigFileName As String

    Public DisplayMessage As String
    Public GroupBoxLocation As Point
    Public GroupBoxSize As Size

    Public StorageDir As String
    Public BackupDir As String
    Public ArchiveDir As String
    Public ReviewDir As String
    Public WorkDir As String

    Public RASFolder As String
    Public EmptyDir As String
    Public MyDrive
    Public rsyncProcessing As Boolean
    Public rsyncError As Boolean
    Public CurrentFileNumber As Integer
    Public TotalFiles As Integer
    ''' <summary>
    ''' Integer flags where nonzero marks the condition; ClearTransferErrors puts each back to 0.
    ''' </summary>
    Public TransferDisconnected As Integer
    Public BadPasswordOrLogin As Integer
    Public VerifyClosed As Integer
    Public ReviewOrWorking As String
    Public _strUsername As String = ""
    Public _strPassword As String = ""

    ''' <summary>
    ''' Clears the error flags that the Progress handlers set, so a transfer is judged by its own
    ''' errors and not by those of a diagnostics send before it.
    ''' </summary>
    Sub ClearTransferErrors()
        rsyncError = False
        BadPasswordOrLogin = 0
        TransferDisconnected = 0
        VerifyClosed = 0
    End Sub

    Sub Main()
        BuildDate = "Sept 2026"
        CompileDate = "9/18/2026"
        ' Holds the drive of the program folder, for example "C:" from "C:\Tools\Transfer", or ""
        ' where paths have no drive letter, so that MyDrive & "\" is the root.
        MyDrive = IO.Path.GetPathRoot(My.Application.Info.DirectoryPath).TrimEnd("\"c, "/"c)
        gDesktopDir = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\"
        ' gRunType and every folder path are set only inside getConfig, so it must run before a
        ' form is chosen.
        Call getConfig()

        ' Application.Run blocks until the chosen form closes. A gRunType of 0, meaning no config
        ' file was found, falls through to startupErrorForm.
        If gRunType = 1 Then
            Application.Run(mainFormClient)
        Else
            If gRunType = 2 Then
                Application.Run(mainFormFirm)
            Else
                If gRunType = 3 Then
                    Application.Run(mainFormRemote)
                Else
                    Application.Run(startupErrorForm)
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Only the first config file found in the fixed order is read. ReadLine returns Nothing past
    ''' the end of the stream, so a short file leaves its later fields Nothing.
    ''' </summary>
    Public Sub getConfig()

        If IO.File.Exists(My.Application.Info.DirectoryPath & "\clremote.cfg") Then
            Dim strFileName As String = My.Application.Info.DirectoryPath & "\clremote.cfg"
            ' Line order for this format: user, working directory, files-to-send setting, port.
            Using Reader As IO.StreamReader = IO.File.OpenText(strFileName)
                gUser = Reader.ReadLine
                gDirectory = Reader.ReadLine
                gFilesToSend = Reader.ReadLine
                gPortNumber = Reader.ReadLine
            End Using
            gRunType = 1
            ' A drive root such as "D:\" already ends in a separator, so only the folder name is
            ' added. "D:\Data" gets "\archive", giving "D:\Data\archive", while "D:\" gives
            ' "D:\archive".
            If Right(gDirectory, 2) = ":\" Then
                ArchiveDir = gDirectory & "archive"
            Else
                ArchiveDir = gDirectory & "\archive"
            End If
            Call MakeFolder(ArchiveDir)
            If Right(gDirectory, 2) = ":\" Then
                BackupDir = gDirectory & "backup"
            Else
                BackupDir = gDirectory & "\backup"
            End If
            Call MakeFolder(BackupDir)
            If Right(gDirectory, 2) = ":\" Then
                StorageDir = gDirectory & "storage"
            Else
                StorageDir = gDirectory & "\storage"
            End If
            Call MakeFolder(StorageDir)
            ConfigFileName = "clremote.cfg"
        Else
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\acremote.cfg") Then
                Dim strFileName As String = My.Application.Info.DirectoryPath & "\acremote.cfg"
                ' This format has only two lines, directory and port, so gUser and gFilesToSend
                ' keep whatever value they had, and no archive, backup or storage folder is
                ' created.
                Using Reader As IO.StreamReader = IO.File.OpenText(strFileName)
                    gDirectory = Reader.ReadLine
                    gPortNumber = Reader.ReadLine

                    ' The firm's directory line may start with "RAS Folder=". Without that
                    ' prefix, gDirectory keeps the raw line and the backup and review paths stay
                    ' unset.
                    If Left(gDirectory, Len("RAS Folder=")) = "RAS Folder=" Then

                        ' Strips the prefix, so "RAS Folder=X:\Firm" gives RASFolder "X:\Firm".
                        RASFolder = Right(gDirectory, Len(gDirectory) - Len("RAS Folder="))

                        ' A bare drive root loses its trailing backslash, so "RAS Folder=E:\"
                        ' leads to gDirectory "E:\work" and not "E:\\work".
                        If Right(RASFolder, 2) = ":\" Then
                            RASFolder = Left(RASFolder, Len(RASFolder) - 1)
                        End If

                        gDirectory = RASFolder & "\work"
                        gBackupDirectory = RASFolder & "\backup"
                        gReviewDirectory = RASFolder & "\review"
                    End If


                End Using
                gRunType = 2
                ConfigFileName = "acremote.cfg"
            Else
                ' Uses the same four-line layout as clremote.cfg but builds backup, with
                ' fromclient and toclient inside it, plus review and work folders, and selects run
                ' type 3.
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\bzremote.cfg") Then
                    Dim strFileName As String = My.Application.Info.DirectoryPath & "\bzremote.cfg"
                    Using Reader As IO.StreamReader = IO.File.OpenText(strFileName)
                        gUser = Reader.ReadLine
                        gDirectory = Reader.ReadLine
                        gFilesToSend = Reader.ReadLine
                        gPortNumber = Reader.ReadLine
                    End Using
                    gRunType = 3
                    If Right(gDirectory, 2) = ":\" Then
                        BackupDir = gDirectory & "backup"
                    Else
                        BackupDir = gDirectory & "\backup"
                    End If
                    Call MakeFolder(BackupDir)
                    Call MakeFolder(BackupDir & "\fromclient")
                    Call MakeFolder(BackupDir & "\toclient")
                    If Right(gDirectory, 2) = ":\" Then
                        ReviewDir = gDirectory & "review"
                    Else
                        ReviewDir = gDirectory & "\review"
                    End If
                    Call MakeFolder(ReviewDir)
                    If Right(gDirectory, 2) = ":\" Then
                        WorkDir = gDirectory & "work"
                    Else
                        WorkDir = gDirectory & "\work"
                    End If
                    Call MakeFolder(WorkDir)
                    ConfigFileName = "bzremote.cfg"

                Else
                    ' Same layout, folders and run type as clremote.cfg; only ConfigFileName
                    ' differs.
                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\bzmainremote.cfg") Then
                        Dim strFileName As String = My.Application.Info.DirectoryPath & "\bzmainremote.cfg"
                        Using Reader As IO.StreamReader = IO.File.OpenText(strFileName)
                            gUser = Reader.ReadLine
                            gDirectory = Reader.ReadLine
                            gFilesToSend = Reader.ReadLine
                            gPortNumber = Reader.ReadLine
                        End Using
                        gRunType = 1
                        If Right(gDirectory, 2) = ":\" Then
                            ArchiveDir = gDirectory & "archive"
                        Else
                            ArchiveDir = gDirectory & "\archive"
                        End If
                        Call MakeFolder(ArchiveDir)
                        If Right(gDirectory, 2) = ":\" Then
                            BackupDir = gDirectory & "backup"
                        Else
                            BackupDir = gDirectory & "\backup"
                        End If
                        Call MakeFolder(BackupDir)
                        If Right(gDirectory, 2) = ":\" Then
                            StorageDir = gDirectory & "storage"
                        Else
                            StorageDir = gDirectory & "\storage"
                        End If
                        Call MakeFolder(StorageDir)
                        ConfigFileName = "bzmainremote.cfg"
                    End If
                End If
            End If
        End If

        ' "2200/2201" gives up "2200" and down "2201", and text after a second slash is dropped. A
        ' single port feeds both directions. When no port line was read, both stay Nothing.
        If gPortNumber IsNot Nothing AndAlso gPortNumber.Contains("/") = True Then
            Dim stringParts = Split(gPortNumber, "/")
            gPortNumberUp = stringParts(0)
            gPortNumberDown = stringParts(1)
        Else
            gPortNumberUp = gPortNumber
            gPortNumberDown = gPortNumber
        End If

    End Sub


End Module
