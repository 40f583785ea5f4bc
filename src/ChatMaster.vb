' Declares the controls, native Windows entry points, timers, state fields and events of a chat
' control derived from OM.Plugin.Details, and releases its component container on disposal. The
' WithEvents fields let handlers written with Handles clauses elsewhere in the class bind to
' whichever object each field currently holds. The native declarations reach user32 for synthetic
' mouse input, caret display and window capture, and winmm for MCI command strings, where a return
' of zero means the command succeeded. Two kinds of timer are kept: System.Timers timers, whose
' Elapsed events arrive off the UI thread unless given a SynchronizingObject, and Windows Forms
' timers, whose Tick runs on it.
Imports System.Runtime.InteropServices
Imports NAudio

Imports OM.Packet
Imports OM.OMDB
Imports OM.User.UserInfo
Imports OM.User
Imports System.IO
Imports OM.Snip
Imports OM.Plugin
Imports TortaTro.ChatFix
Imports OM.Common
Imports System.ComponentModel
Imports System.Threading
Imports OM.ChatCommands
Imports OM.Client

Imports Microsoft.VisualBasic.PowerPacks
Imports OM.File.SendFile
Imports NHunspellExtender
Imports System.Drawing.Imaging
Imports System.Web

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Each WithEvents field rewires itself: assigning a new object detaches Handles-clause
    ''' handlers from the old one and attaches them to the new one. Assigning Nothing leaves those
    ''' handlers attached to no object.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblChatStatus As System.Windows.Forms.Label
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblSearchUp As System.Windows.Forms.Label
    Friend WithEvents lblViewLog As System.Windows.Forms.Label
    Friend WithEvents lblStarredMsg As System.Windows.Forms.Label
    Friend WithEvents lblSearchDown As System.Windows.Forms.Label
    Friend WithEvents lblSearchLog As System.Windows.Forms.Label
    Friend WithEvents txtSearchLog As System.Windows.Forms.TextBox
    Friend WithEvents mnuChatSend As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopySend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPasteSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChatReceive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCutSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAllSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllowEnter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAllChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDeleteSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPresetMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSendAsTable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopyLastMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToday As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuYesterday As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Days As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast7Days As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast1Month As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLast3Months As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlMoreIcons As System.Windows.Forms.Panel
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents mnuShowToolbars As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuShowToolbar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyPrivately As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForwardMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendClipboardImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendClipboard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAcknowledgeMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSendAcknowledgedMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picAcknowledgment As System.Windows.Forms.PictureBox
    Friend WithEvents mnustarredmsg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblSearchStatus As System.Windows.Forms.Label
    Friend WithEvents TmrChatclose As System.Windows.Forms.Timer
    Friend WithEvents mnuGroupChat As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssDeparments As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAllgcusers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlPluginContainer As PanelEx
    Friend WithEvents mnuCloseTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseOtherTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFileFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picScreenClipper As System.Windows.Forms.PictureBox
    Friend WithEvents txtSend As UndoTextBox
    Friend WithEvents PnlCancelEdit As System.Windows.Forms.Panel
    Friend WithEvents CancelEdit As System.Windows.Forms.LinkLabel
    Friend WithEvents lstBooleanArg As System.Windows.Forms.ListBox
    Friend WithEvents GallerySeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCreateAsTask As System.Windows.Forms.ToolStripMenuItem

#Region "Dll Declaration"
    ''' <summary>
    ''' All five arguments are UInt32, so callers must convert flags and coordinates to unsigned
    ''' values. A Declare Sub discards any result. The call injects input into the system input
    ''' stream, so it acts on whatever window is under the cursor or has focus at that moment.
    ''' </summary>
    Public Declare Sub mouse_event Lib "user32.dll" (ByVal dwFlags As UInt32, _
        ByVal dx As UInt32, _
        ByVal dy As UInt32, _
        ByVal cButtons As UInt32, _
        ByVal dwExtraInfo As UInt32)

    'Declaration for Sending and Receiving Voice Messages As a Record File.
    <System.Runtime.InteropServices.DllImport("winmm.dll", EntryPoint:="mciSendString")> _
    Private Shared Function winmmSendString(ByVal command As String, _
                                          ByVal buffer As String, _
                                          ByVal bufferSize As Integer, _
                                          ByVal hwndCallback As IntPtr) _
                                        As Integer
    End Function

    'Declaration for making caret visible on a textbox
    <DllImport("user32.dll")> _
    Private Shared Function CreateCaret(ByVal hWnd As IntPtr, ByVal hBitmap As IntPtr, ByVal nWidth As Int32, ByVal nHeight As Int32) As Boolean
    End Function

    ''' <summary>
    ''' ShowCaret only makes visible a caret that already exists, so CreateCaret must run first with
    ''' the same window handle. A zero hBitmap gives a solid block of nWidth by nHeight pixels. Both
    ''' return False on failure, and both must be called on the thread that owns the window.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Shared Function ShowCaret(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Draws the window hWnd into the device context hdcBlt, so the caller must obtain that DC
    ''' beforehand, for example from Graphics.GetHdc, and release it afterwards. An nFlags of zero
    ''' captures the whole window, including its frame, rather than only the client area.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Shared Function PrintWindow(ByVal hWnd As IntPtr, ByVal hdcBlt As IntPtr, ByVal nFlags As Integer) As Boolean
    End Function

    Private _snipImageEditor As OM.Snip.ImageEditor
    Private isHtml As Boolean
    Public fdesktop As OM.RD.frmRDOption
    Private emo As Emoji
    Private _req As Requestvideo
    Public Mnu As System.Windows.Forms.ToolStripMenuItem
    Public Mnutop As System.Windows.Forms.ToolStripMenuItem

    Private _htmlDoc As mshtml.IHTMLDocument2 'Html Document for WebBrowser
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Nothing until assigned, so any code that reads it has to check for Nothing before iterating.
    ''' </summary>
    Public dropFiles As String()
    Public _sendKey As Jid

    ''' <summary>
    ''' Timers of this type raise Elapsed on a thread-pool thread unless SynchronizingObject is set,
    ''' so a handler that touches controls must marshal through Invoke or BeginInvoke. AutoReset
    ''' defaults to True, so a timer meant to fire once needs it turned off.
    ''' </summary>
    Private _chatstateTimer As System.Timers.Timer
    Private _buzzTimer As System.Timers.Timer
    Private _sendbuzzTimer As System.Timers.Timer
    Public _notificationTimer As System.Timers.Timer
    Public _rnotificationTimer As System.Timers.Timer
    Private _reqcmdTimer As System.Timers.Timer
    Private _closeTimer As System.Timers.Timer
    Public _tmrOrange As System.Timers.Timer
    Private _tmrScroll As System.Timers.Timer
    Private _tmrPrevMessage As System.Timers.Timer
    Public _tmrvoicerequest As System.Timers.Timer
    ''' <summary>
    ''' These timers raise Tick on the UI thread through the message loop. Their handlers may touch
    ''' controls directly, but a long-running handler stalls the whole form.
    ''' </summary>
    Private _loadDelayTimer As System.Windows.Forms.Timer
    Private _RefreshWebbrowserTimer As System.Windows.Forms.Timer
    Private _caretTimer As System.Windows.Forms.Timer

    Private _loopingSound As IPlaySound
    Private _replyControl As ReplyMessage
    Private _isTextSearch As Boolean
    'To get Search Text is Enter/Text changed.
    Private _roomMessageLoadCount As Short
    Private _voipNotification As VoipNotification
    Private _requser As UserInfo
    Private _AlertOnStatus As Boolean
    Private _iChatArgType As IChatCommandArgType()
    Private _validCommand As Boolean
    Protected _chatRoomID As Long
    Public chatRoomID1 As Long
    Private _isScrollTimerEnd As Boolean
    Private _loaded As Boolean
    Private _activeElement As HtmlElement
    ''' <summary>
    ''' Both names are Integer from a single declaration and start at zero.
    ''' </summary>
    Private _buzztop, _buzzleft As Integer
    Private _loadPrevMessageKey As String
    Private _isDoubleClicked As Boolean
    ''' <summary>
    ''' Until first assigned this holds Date.MinValue, so subtracting it from Now gives a span of
    ''' roughly two thousand years rather than a short interval.
    ''' </summary>
    Private _doubleClickTime As Date
    Private _mousePosition As Point
    Private _messageStatusIcon As String
    ''' <summary>
    ''' RaiseEvent on any of these four events does nothing when no handler is attached. Raising one
    ''' before a subscriber hooks up therefore loses that notification without any error.
    ''' </summary>
    Public Event SetStyleSheet As SetStyleSheetEventHandler
    Public Event PMessage As PMessageEventHandler
    Public Event LoadUsers As LoadUsersEventHandler
    Public Event NotificationMessage As NotificationMessageEventHandler
#End Region

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block guarantees base disposal runs even when releasing the component
        ' container throws.
        Try
            ' When disposing is False, the call comes from finalization, and managed components
            ' are left alone because they may already have been finalized. The Nothing check
            ' covers a container that was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs after the container is handled, whatever the outcome, and passes disposing
            ' through unchanged.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
