' Declares, as a designer-generated partial class, the control fields of a Windows Forms form and
' two private fields that hold per-form state.
Imports Newtonsoft.Json
Imports AxSYNCCLIENTLib
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Management
Imports Microsoft.Win32

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class mainFormClient
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Although Public, this field is reachable only within this assembly, because the class itself
    ''' is Friend.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and assigning a new instance to any
    ''' of these fields moves those handlers to it.
    ''' </summary>
    Friend WithEvents RASLogo As System.Windows.Forms.PictureBox
    Friend WithEvents tabGlobalRASControl As LORVIROClientTool.LORVIROTabControl
    Friend WithEvents ReconfigureToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tabGlobalSecureRetrieve As TabPage
    Friend WithEvents tvMyDocuments As TreeView
    Friend WithEvents Panel1 As Panel
    Friend WithEvents SSProgressBar As PictureBox
    Friend WithEvents DeleteTLGsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents NoComparesToolStripMenuItem As ToolStripMenuItem


    ''' <summary>
    ''' Private fields are still shared with every other partial part of this class.
    ''' </summary>
    Private objLogin As LORVIROLibrary.loginData

    Private tvSelected As String


End Class
