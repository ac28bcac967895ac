Imports System.IO
Imports Newtonsoft.Json
Imports LORVIROLibrary
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainFormFirm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' This field is Public and not WithEvents, so no Handles clause can bind to it. Code outside
    ''' the assembly can also reach it, unlike the Friend fields below.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tabGlobalRASControl As LORVIROClientTool.LORVIROTabControl
    Friend WithEvents gbRASMgmt As Panel
    Friend WithEvents txtRASMgmt As Label
    Friend WithEvents btnRASMgmt As Button
    Friend WithEvents RASLogo As PictureBox
    Friend WithEvents tabGlobalSSToClient As TabPage
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents panFavorites As Panel
    Friend WithEvents tvFavorites As TreeView
    Friend WithEvents panAll As Panel
    Friend WithEvents ShowClientIDPasswordEntry As ToolStripMenuItem
    Friend WithEvents NoComparesToolStripMenuItem As ToolStripMenuItem

    ' Are we logged in to the RASAPI

    ' Are we logged in to Secure Send

    ' Our Secure Send Data List

    ' List of all clients in the account
    Dim FullClientList As List(Of LORVIROLibrary.Client)

    ' Username we'll be using for the RAS and Secure Send logins, this is saved as a string data type
    Dim SRusername As String

    ' Used to tag the main temp folder

    ' Used for folder comparisons

    ' Did SSL write the file (meaning success)

    ' This token will be what we use to do all of our API Calls

    ' When will the token we have for this session expire

    ' This is the where their download folder where we'll save all of the retrieved data from Secure Send
    Dim strDownloadFolder As String

    ' Login Data from RASAPI
    Dim objLogin As LORVIROLibrary.loginData

    ''' <summary>
    ''' This field starts as Nothing rather than an empty string. VB's = operator treats Nothing and
    ''' "" as equal, but calling a member such as .Length on it before assignment throws a
    ''' NullReferenceException.
    ''' </summary>
    Dim tvSelected As String

End Class
