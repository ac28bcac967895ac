' Declares the form's menu items, buttons, text boxes and labels, plus per-instance state: two
' login flags, two lists of client data, a temp folder path, a diagnostics header list, a write
' flag and a token with its expiry time. The constructor builds the controls through
' InitializeComponent, and Dispose releases the components container before the base form cleans
' up.
Option Explicit On

Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.Logging
Imports System.Security.Permissions

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports SyncClientLib
Imports System.ComponentModel

Partial Friend Class mainFormFirm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Public WithEvents Reconfigure As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Explore_Temp_Folder As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Explore_Tool_Folder As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents TaskMgr As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Remove_Encrypted_Passwords As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Update_Renamed As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Tool_Version As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Utilities As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Instructions As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Public WithEvents btnSelrono As System.Windows.Forms.Button
    Public WithEvents username As System.Windows.Forms.TextBox
    Public WithEvents password As System.Windows.Forms.TextBox
    Public WithEvents statusBox As System.Windows.Forms.TextBox
    Public WithEvents lblClientID As System.Windows.Forms.Label
    Public WithEvents lblClientPwd As System.Windows.Forms.Label

    Private RASAPI_LoggedIn As Boolean = False   'used to keep track of if logged into RASAPI or not
    Private SS_LoggedIn As Boolean = False       'used to keep track of if logged into SpeedSuite Web Service or not
    Private RetrieveList As New List(Of RASAPIData.clientData)
    Private SendList As New List(Of RASAPIData.clientData)
    ''' <summary>
    ''' Built once per form from the TEMP environment variable, so a TEMP of C:\Temp gives
    ''' C:\Temp\FileSyncClient; if TEMP is unset, Environ returns an empty string and the path
    ''' becomes \FileSyncClient.
    ''' </summary>
    Private TempFolder As String = Environ("TEMP") & "\" & "FileSyncClient"

    Private DiagsHeader As New List(Of String)
    Private bWroteFile As Boolean = False

    ''' <summary>
    ''' The token starts empty, and its expiry is set to the time the form instance is created
    ''' rather than a future time.
    ''' </summary>
    Dim strToken As String = ""
    Dim dtTokenExpiration As DateTime = DateTime.Now

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' The container is released only on an explicit Dispose call, not during finalization,
        ' while the base call runs in both cases.
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

End Class
