' Installs the tool by making the folders for the chosen userType, copying files from the current
' directory into ProgramDir and placing a desktop shortcut. It reads the globals in mGlobals,
' which must be set before setupFiles runs: ProgramDir needs a trailing separator, and
' WorkDirectory must have none. Each shortcut builder tries a COM WshShell shortcut first and
' falls back to copying a prebuilt .lnk file. Every run ends by copying Tool.exe into each
' subfolder of the public folder.
Imports System.IO
Imports IWshRuntimeLibrary
Module mFileSetup
    Sub setupFiles()

        ' Only AcctFirm gets backup and review folders; every other type, including an unknown
        ' one, gets just WorkDirectory.
        If (userType = "AcctFirm") Then

            MakeFolder(BackupDirectory)
            MakeFolder(ReviewDirectory)
            MakeFolder(WorkDirectory)
        Else
            MakeFolder(WorkDirectory)
        End If

        OSDir = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        ' With OSDir "C:\Windows" this gives "C:\Windows\System32\"; dllDir32 is the DLLDir32
        ' global, since VB names ignore case.
        dllDir32 = OSDir + "\System32\"
        dllDir64 = OSDir + "\SysWOW64\"

        CopyFileToFolder("Tool.exe", ProgramDir)
        CopyFileToFolder("LORVIROTabs.dll", ProgramDir)
        CopyFileToFolder("reg_dart.bat", ProgramDir)
        ' GetCurrentDirectory has no trailing separator, which the name slicing in
        ' CopyFilesWithWildCard requires.
        CopyFilesWithWildCard(Directory.GetCurrentDirectory(), ProgramDir, "*.dll")

        If (userType = "AcctFirm") Then
            CopyFileToFolder("demo.qbw", ProgramDir)
            CopyFileToFolder("SelronoSOS.exe", ProgramDir)
            CopyFileToFolder("Selrono_Business_Win_INSTALLER.exe", ProgramDir)
            CopyFileToFolder("netviewerB_o2o$vtnr=26837.exe", ProgramDir)
            CopyFileToFolder("nvClient.exe", ProgramDir)
            CopyFileToFolder("LORVIROLibrary.dll", ProgramDir)
            CopyFileToFolder("LORVIROLibrary.dll.config", ProgramDir)

            ' FindDesktopDirs must run first because the link builders build the shortcut path
            ' from DesktopDir.
            FindDesktopDirs()
            MakeFirmLink()

        ElseIf (userType = "AcctClient") Then

            CopyFileToFolder("SelronoSOS.exe", ProgramDir)
            CopyFileToFolder("STPrinter.exe", ProgramDir)
            CopyFileToFolder("nvClient.exe", ProgramDir)
            CopyFileToFolder("LORVIROLibrary.dll", ProgramDir)
            CopyFileToFolder("LORVIROLibrary.dll.config", ProgramDir)

            FindDesktopDirs()
            MakeClientLink()
            SSSamples()

        ElseIf (userType = "Remote") Then
            CopyFileToFolder("SelronoSOS.exe", ProgramDir)
            CopyFileToFolder("nvClient.exe", ProgramDir)

            FindDesktopDirs()
            MakeRemoteLink()

        End If

        ' Runs for every userType, including values that match none of the branches above.
        CopyToAllFolders()

    End Sub

    Sub FindDesktopDirs()

        Try
            ' The trailing backslash lets callers append a file name directly.
            DesktopDir = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\"
        Catch ex As Exception

        End Try

    End Sub

    Sub MakeClientLink()

        Try
            Dim WshShell As New IWshRuntimeLibrary.IWshShell_Class

            Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut_Class

            ' The .lnk is named from IconTitle and points at Tool.exe in ProgramDir, with
            ' ProgramDir2 as the start folder.
            MyShortcut = WshShell.CreateShortcut(DesktopDir + IconTitle + ".lnk")

            MyShortcut.TargetPath = ProgramDir + "Tool.exe"

            MyShortcut.WorkingDirectory = ProgramDir2

            MyShortcut.Save()

        Catch ex As Exception
            ' Main sets this name for "-primary", so that install gets a different prebuilt
            ' shortcut than "-client".
            If ConfigFileName = "bzmainremote.cfg" Then
                CopyFileToFolder("LORVIRO Primary Tool.lnk", DesktopDir)
            Else
                CopyFileToFolder("LORVIRO Client Tool.lnk", DesktopDir)
            End If
        End Try

    End Sub

    Sub MakeFirmLink()

        Try
            Dim WshShell As New IWshRuntimeLibrary.IWshShell_Class

            Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut_Class

            MyShortcut = WshShell.CreateShortcut(DesktopDir + IconTitle + ".lnk")

            MyShortcut.TargetPath = ProgramDir + "Tool.exe"

            MyShortcut.WorkingDirectory = ProgramDir2

            MyShortcut.Save()

        Catch ex As Exception
            CopyFileToFolder("LORVIRO Firm Tool.lnk", DesktopDir)
        End Try

    End Sub

    Sub MakeRemoteLink()

        Try
            Dim WshShell As New IWshRuntimeLibrary.IWshShell_Class

            Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut_Class

            MyShortcut = WshShell.CreateShortcut(DesktopDir + IconTitle + ".lnk")

            MyShortcut.TargetPath = ProgramDir + "Tool.exe"

            MyShortcut.WorkingDirectory = ProgramDir2

            MyShortcut.Save()

        Catch ex As Exception
            CopyFileToFolder("LORVIRO Secondary Tool.lnk", DesktopDir)
        End Try

    End Sub

    Sub CopyToAllFolders()

        Try
            Dim TheDirs() As String
            Dim TheFolder As String

            ' GetDirectories returns paths without a trailing separator, so "\" is appended for
            ' CopyFileToFolder. A missing folder throws, and that is swallowed here.
            TheDirs = Directory.GetDirectories("c:\users\public\LORVIRO\")
            For Each TheFolder In TheDirs

                CopyFileToFolder("Tool.exe", TheFolder & "\")

            Next

        Catch ex As Exception

        End Try

    End Sub

    Sub SSSamples()

        Try

            ' WorkDirectory is expected without a trailing separator, since "\" is added here.
            MakeFolder(WorkDirectory + "\LORVIRO Secure Send Samples")
            CopyFileToFolder("Sample.docx", WorkDirectory + "\LORVIRO Secure Send Samples\")
            CopyFileToFolder("Sample.pdf", WorkDirectory + "\LORVIRO Secure Send Samples\")
            CopyFileToFolder("Sample.txt", WorkDirectory + "\LORVIRO Secure Send Samples\")

        Catch ex As Exception

        End Try

    End Sub

End Module
