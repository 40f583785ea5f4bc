' The designer-generated half of the log-viewing form, derived from OM.Plugin.frmBorder, which
' disposes its component container and declares the form's controls, context-menu items and state
' fields. The fields group into mshtml document and text-range references, form-drag coordinates,
' public search-filter flags and row counters for the displayed results.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Drawing.Printing
Imports System.Threading
Imports System.Security
Imports OM
Imports OM.User
Imports OM.Common
Imports OM.Plugin
Imports OM.File
Imports OM.DragDrop
Imports OM.Client
Imports NAudio
Imports mshtml
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports OM.Script
Imports OM.Packet
Imports OM.RD
Imports System.Timers
Imports OM.ChatCommands


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the container throws.
        Try
            ' The container is disposed only on an explicit Dispose (disposing True), not from a
            ' finalizer, and only if the designer created it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base class cleans up last, after this form's own components are released.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere in the class bind to these controls' events.
    ''' </summary>
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents lblMyLog As System.Windows.Forms.Label
    Friend WithEvents lblCentralLog As System.Windows.Forms.Label
    Friend WithEvents mnuSepForward As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyPrivateMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyPrivately As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFileFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GallerySeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cboSearchUser As TortaTro.UserSearchListDropdown

    '=======================================================================
    ' PUBLIC CALLED VARIABLES FOR FORM EVENTS 
    '=======================================================================
    Public ChatScript As New ChatScriptHelper(Me)

    '=======================================================================
    ' PRIVATE USER VARIABLES
    '=======================================================================
    Private IsTodayLog As Boolean
    ''' <summary>
    ''' Text range, selection and document from the mshtml COM object model; IHTMLTxtRange provides
    ''' findText for locating text within the rendered page.
    ''' </summary>
    Private _rng As IHTMLTxtRange
    Private _sel As IHTMLSelectionObject
    Private _doc As IHTMLDocument2
    Private _nextfind As Boolean
    Private _htmlFilterDocument As mshtml.IHTMLDocument2
    Private _htmlDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so any handler that touches
    ''' controls must marshal back to the UI thread.
    ''' </summary>
    Public _rnotificationTimer As Timers.Timer
    Private _currentUser As OM.User.UserInfo
    Private _drag As Boolean    'drag form
    Private _mousex As Integer  'drag form
    Private _mousey As Integer  'drag form

    Private stext As String
    Private _suid As Integer
    Private _roomkey As String
    Private _svalue As String
    Public IsFileSearch As Boolean
    ''' <summary>
    ''' Public flags that callers can set to choose which kind of search or filter the form runs.
    ''' </summary>
    Public IsAnnouncementSearch As Boolean
    Public IsMediaOnly As Boolean
    Public IsFileOnly As Boolean
    Public IsLinkOnly As Boolean
    Public IsVideoOnly As Boolean
    Public IsStarOnly As Boolean
    Public IsGroupChatSearch As Boolean
    Public IsStarSearch As Boolean
    Private _isDoubleClicked As Boolean
    ''' <summary>
    ''' Paired with _isDoubleClicked to record when the double-click happened.
    ''' </summary>
    Private _doubleClickTime As Date
    Private _mousePosition As Drawing.Point
    Private _activeElement As HtmlElement
    Private _currentrow As Integer
    Private _rowcount As Integer
    Private _rowindex As Integer
    Private _ads As Advanced_Search
    'This variable holds actual count of seachmessage 
    Private _searchMessageCount As Long

    ''' <summary>
    ''' Public search inputs that callers can set before the form runs a search.
    ''' </summary>
    Public UserKey As String
    Public SearchMsg As String
    Public LogDays As String
    Public MsgType As String
    Public _isMyLogTabSelected As Boolean
    Public _isCentralLogTabSelected As Boolean

End Class
