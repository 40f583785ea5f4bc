' Declares part of a Windows Forms window class: the designer-managed controls it exposes (menu
' items, separators, labels, a panel and a tooltip), its disposal logic, and a set of per-instance
' fields, events and timers. Controls are declared WithEvents so event handlers in the class can
' attach to them through Handles clauses. Disposal releases the designer's component container
' before handing off to the base Form.
Imports System.Threading
Imports OMDB.User
Imports OMDB.Plugin
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports OM.RD
Imports System.Math
Imports NHunspell
Imports Newtonsoft.Json
Imports ICSharpCode.SharpZipLib.Zip
Imports mshtml
Imports OM.Common


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Form disposal still runs even if disposing the component
        ' container throws.
        Try
            ' The disposing flag is False when called from a finalizer, so the managed container
            ' is only disposed on an explicit Dispose call and only if it was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs on every path, so the form's own resources are released regardless of what
            ' happened above.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers declared with Handles bind to these controls; assigning a new
    ''' object to a field moves that binding to the new instance.
    ''' </summary>
    Friend WithEvents mnuShowProfilePicture As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuviewsep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PnlFavouriteTab As System.Windows.Forms.Panel
    Friend WithEvents lblFavouriteUser As System.Windows.Forms.Label
    Friend WithEvents lblRecent As System.Windows.Forms.Label
    Friend WithEvents lblAllUser As System.Windows.Forms.Label
    Friend WithEvents mnuFavoriteUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblNouser As System.Windows.Forms.Label
    Friend WithEvents mnuFavoriteChatRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowOnlyOpenedChats As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowOpenedChats As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuShowOpenedChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRoomSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents UserToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents mnuSendClipboardImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMyGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMyFavoriteRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepMnuGroup As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblCreateGroup As System.Windows.Forms.Label
    Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorU As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExpandall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCollapseall As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblHideScrollbar As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDarkMode As System.Windows.Forms.ToolStripMenuItem

#Region "Declarations"
    ''' <summary>
    ''' Held through the mshtml IHTMLDocument2 COM interface rather than a managed document type.
    ''' </summary>
    Dim _htmlDocument As IHTMLDocument2


    ''' <summary>
    ''' Being Private, this event can only be raised and subscribed to from within this class.
    ''' </summary>
    Private Event SetStyleSheet As SetStyleSheetEventHandler

#End Region

#Region " Class Fields"
    Public FrmCusgroup As CustomGroupMaster

    Public userscounttotal As Integer
    Private _fromIndex As Integer
    Private _dragRect As Rectangle
    Private _lastPos As Point
    Private _doubleClickTime As Date
    Private _selU As String

    ''' <summary>
    ''' Public, so code outside the form can subscribe to it.
    ''' </summary>
    Public Event TabChanged As TabChangedEventHandler
#End Region

#Region " userlist variables"

    ''' <summary>
    ''' Windows Forms timers raise Tick on the UI thread, so their handlers may touch controls
    ''' directly. These fields are declared without New and stay Nothing until assigned.
    ''' </summary>
    Private _recentRefreshTimer As System.Windows.Forms.Timer
    Private _scrollbarTimer As System.Windows.Forms.Timer
    Private _gridrowTimer As System.Windows.Forms.Timer

#End Region
End Class
