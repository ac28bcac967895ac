' Declares the form's menu items, buttons, text boxes and labels as WithEvents fields so handlers
' elsewhere in the class can attach with Handles. It also holds per-form state: folder paths built
' from environment variables, a diagnostics header list, a write flag, the client ID, an extension
' filter, and a token with its expiration time.
Option Explicit On

Partial Friend Class mainFormClient
    Inherits System.Windows.Forms.Form

    'Requis par le Concepteur Windows Form

    Public WithEvents Select_Renamed As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Archive As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Storage_to_Archive As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents RestoreFromBackup As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Files As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Explore_Transfer_Folder As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Explore_Temp_Folder As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents TaskMgr As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Fix_File_Permissions As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Update As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Tool_Version As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Utilities As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Login As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Public WithEvents btnFavFolders As System.Windows.Forms.Button
    Public WithEvents btnInstallSplashPrinter As System.Windows.Forms.Button
    Public WithEvents password As System.Windows.Forms.TextBox
    Public WithEvents statusBox As TextBox
    Public WithEvents Label10 As Label
    Public WithEvents lblPwd As Label

    ''' <summary>
    ''' If USERPROFILE is unset, the &amp; operator treats Nothing as an empty string, so the path
    ''' starts at "\My Documents".
    ''' </summary>
    Dim SRFolder As String = Environment.GetEnvironmentVariable("USERPROFILE") & "\My Documents\RAS Secure Documents"
    Dim TempFolder As String = Environ("TEMP") & "\FileSyncClient"
    Dim DiagsHeader As List(Of String) = New List(Of String)
    Dim bWroteFile As Boolean = False
    Public strClientID As String = ""
    ''' <summary>
    ''' Patterns are separated by a pipe, and the trailing asterisk in *.xls* and *.doc* also
    ''' matches longer extensions such as .xlsx and .docx.
    ''' </summary>
    Dim strFileExtensions As String = "*.pdf|*.jpg|*.xls*|*.doc*|*.csv|*.iif|*.txt"
    Private strToken As String = ""
    ''' <summary>
    ''' Starts at the form's construction time, alongside an empty token.
    ''' </summary>
    Private dtTokenExpiration As Date = DateTime.Now

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' The components container is released only on an explicit Dispose call, not during
        ' finalization.
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base form's cleanup runs in both cases, after the components are released.
        MyBase.Dispose(Disposing)
    End Sub

End Class
