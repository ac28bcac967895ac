' Stands in for IWshRuntimeLibrary, the COM type library "Windows Script Host Object Model"
' (wshom.ocx) that mFileSetup uses to put the tool's shortcut on the desktop. There is no COM
' here, so Save writes the shortcut itself, as a plain-text desktop entry at the given path:
' Exec holds the target and Path the working folder.

Public Class IWshShell_Class

    ''' <summary>
    ''' Like WSH, this only makes the object; nothing is written until Save.
    ''' </summary>
    Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut_Class
        Return New IWshShortcut_Class(PathLink)
    End Function

End Class

Public Class IWshShortcut_Class

    Private ReadOnly FullName As String

    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""

    Friend Sub New(ByVal PathLink As String)
        FullName = PathLink
    End Sub

    ''' <summary>
    ''' Throws, as WSH does, when the shortcut's folder does not exist.
    ''' </summary>
    Public Sub Save()
        Using outfile As System.IO.StreamWriter = System.IO.File.CreateText(FullName)
            outfile.WriteLine("[Desktop Entry]")
            outfile.WriteLine("Type=Application")
            outfile.WriteLine("Name=" & System.IO.Path.GetFileNameWithoutExtension(FullName))
            outfile.WriteLine("Exec=""" & TargetPath & """")
            outfile.WriteLine("Path=" & WorkingDirectory)
        End Using
    End Sub

End Class
