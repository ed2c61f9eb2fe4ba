' Declares the fields of a designer-generated Windows Forms window: a client, a server record,
' integer counters of seconds, and WithEvents toolbar buttons, timers, status-bar labels, a list
' view with three column headers, a context menu and a progress bar.
Imports EvteTo.Vim

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private msModuleName As String
    Dim moClient As VimClientImpl
    ''' <summary>
    ''' Integer fields start at zero until assigned.
    ''' </summary>
    Dim miOnTimerSeconds As Integer
    Dim Srv As EsxiServer_Structure
    ''' <summary>
    ''' With WithEvents, methods in this class can handle the object's events through a Handles
    ''' clause, and reassigning the field moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents moSearchList As SearchList_Class
    Public gsErrorLogFile As String
    Dim miVersion As Integer
    Dim miUpdatingInSeconds As Integer

    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdAutoSend As ToolStripButton
    Friend WithEvents TimerAutoSend As System.Windows.Forms.Timer
    Friend WithEvents cmdErrorLog As ToolStripButton
    Friend WithEvents cmdClear As ToolStripButton
    Friend WithEvents cmdTimer As ToolStripButton
    Friend WithEvents TimerVersion As System.Windows.Forms.Timer
    Friend WithEvents lblNewVersionSeperator As ToolStripStatusLabel
    Friend WithEvents lblNewVersionText As ToolStripStatusLabel
    Friend WithEvents TimerOnTimer As System.Windows.Forms.Timer
    Friend WithEvents DividerOnTimer As ToolStripStatusLabel
    Friend WithEvents lblOnTimerSeconds As ToolStripStatusLabel
    Friend WithEvents lblUpdatingIn As ToolStripStatusLabel
    Friend WithEvents TimerDoUpdate As System.Windows.Forms.Timer
    ''' <summary>
    ''' Friend controls are reachable from any code in the same assembly, not only this form.
    ''' </summary>
    Friend WithEvents lstLicenses As ListView
    Friend WithEvents LicenseName As ColumnHeader
    Friend WithEvents LicenseNumber As ColumnHeader
    Friend WithEvents LicenseExpiration As ColumnHeader
    Friend WithEvents rcLicense As ContextMenuStrip
    Friend WithEvents ResetEvalToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents pbDownload As ToolStripProgressBar

End Class
