Imports System.IO
Imports System.Runtime.InteropServices

Public Enum IconSizes
    Large = 0
    Small = 1
End Enum

''' <summary>
''' Shell icons, type names and sizes for the Secure Send trees and list. The shell is asked through
''' SHGetFileInfo; where there is no shell32 (Mono), icons are blank and type names are built from
''' the extension.
''' </summary>
Public Class NativeAPI

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    Private Const SHGFI_ICON As Integer = &H100
    Private Const SHGFI_TYPENAME As Integer = &H400
    Private Const SHGFI_LARGEICON As Integer = &H0
    Private Const SHGFI_SMALLICON As Integer = &H1
    Private Const SHGFI_USEFILEATTRIBUTES As Integer = &H10
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ' An extension such as ".pdf" gives the icon of its file type; a path gives the icon of that
    ' file, folder or drive.
    Public Shared Function GetIcon(ByVal PathOrExtension As String, ByVal Size As IconSizes) As Image
        Dim px As Integer = If(Size = IconSizes.Small, 16, 32)
        Dim flags As Integer = SHGFI_ICON Or If(Size = IconSizes.Small, SHGFI_SMALLICON, SHGFI_LARGEICON)
        If PathOrExtension.StartsWith(".") Then flags = flags Or SHGFI_USEFILEATTRIBUTES
        Try
            Dim info As New SHFILEINFO
            SHGetFileInfo(PathOrExtension, FILE_ATTRIBUTE_NORMAL, info, Marshal.SizeOf(info), flags)
            If info.hIcon <> IntPtr.Zero Then
                Dim img As Image = Icon.FromHandle(info.hIcon).ToBitmap
                DestroyIcon(info.hIcon)
                Return img
            End If
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
        Return New Bitmap(px, px)
    End Function

    ' The size as the Explorer's Size column shows it: whole kilobytes, rounded up.
    Public Shared Function GetFileSize(ByVal Length As Long) As String
        Return Format(Math.Ceiling(Length / 1024), "#,##0") & " KB"
    End Function

    ' The shell's name for the type, such as "PDF File".
    Public Shared Function GetFileType(ByVal Extension As String) As String
        Try
            Dim info As New SHFILEINFO
            SHGetFileInfo(Extension, FILE_ATTRIBUTE_NORMAL, info, Marshal.SizeOf(info), SHGFI_TYPENAME Or SHGFI_USEFILEATTRIBUTES)
            If info.szTypeName <> "" Then Return info.szTypeName
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
        Return Extension.TrimStart("."c).ToUpper & " File"
    End Function

End Class
