' Holds the designer-side half of the main window. It declares the tray and status menus, the
' search and plugin controls, timers, the chat and announcement panels, and the fields that hold
' the client, login form, plugin lists and layout state. The shared timer and panels belong to the
' type, so every frmMain instance sees the same objects. Child components registered in the
' container are released by the Dispose override before the base form tears itself down.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports GarneZa.Language
Imports System.Web

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports GarneZa.Search
Imports GarneZa.SearchNew
Imports GarneZa
Imports System.Xml.XPath

Imports System.Media
Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.Win32
Imports System.Threading

Imports TortaTro.LiveHelpWinService.Enums
Imports TortaTro.Classes.Enumerations
Imports System.Web.Script.Serialization
Imports TortaTro.API
Imports TortaTro.Classes.Common
Imports TortaTro.Classes

#End Region


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "Components"

    ''' <summary>
    ''' Stays Nothing until something is added to it; Dispose checks for Nothing before disposing
    ''' it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls, and assigning a new control to a
    ''' field moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents mnuHideWhenMinimized As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatusT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOnlineT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuIdleT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSteppedOutT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLunchT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMeetingT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBusyT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSignout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents PicRetryIcon As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnusep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSignoutStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlSearchContainer As System.Windows.Forms.Panel
    Friend WithEvents lblArrow As LabelEx
    Friend WithEvents lblTopRest As DragLabel
    Friend WithEvents lblPersonalMsgBottom As System.Windows.Forms.Label
    Friend WithEvents lblTopSep As DragLabel
    Friend WithEvents mnuMyProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPluginsDock As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDockRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblPluginTitle As System.Windows.Forms.Label
    Friend WithEvents lblExpandRightPlugins As LabelEx
    Friend WithEvents lblCollapseRightPlugins As LabelEx
    Friend WithEvents pnlSearchBorder As PanelEx

#End Region

#Region "Timers"
    ''' <summary>
    ''' Shared, so there is one timer for the whole type rather than one per window; it starts as
    ''' Nothing until code assigns it.
    ''' </summary>
    Friend Shared _timer As System.Windows.Forms.Timer
    Private _fullStatusTimer As System.Windows.Forms.Timer
    Private _dragFileTimer As System.Windows.Forms.Timer
#End Region
#Region "Properties"
    Public Shared pnlChatDetail As System.Windows.Forms.Panel
    ''' <summary>
    ''' Built when the type is initialized, so it exists before any form is constructed, unlike
    ''' pnlChatDetail, which is Nothing until it is assigned.
    ''' </summary>
    Public Shared pnlAnnouncement As New System.Windows.Forms.FlowLayoutPanel
    Public ServerReconnecting As Integer
    Public loginuserid As Integer
#End Region

#Region "Variables And Objects"

    ''' <summary>
    ''' Public, so other forms can reach the login form and client through this window.
    ''' </summary>
    Public _frmlogin As frmLogin
    Public _xClient As OM.Client.XMPPClient
    Private _udpListener As UDPListener
    ''' <summary>
    ''' Popup status which is shown in minimized state.
    ''' </summary>
    ''' <remarks></remarks>
    Public frmPopupStatus As PopupStatus

    Private _plugins As List(Of PluginInfo)
    Private _pluginList As OM.Plugin.List
    Private _userHost As UserHost
    Private _args As String()
    ''' <summary>
    ''' Popup settings form for the application.
    ''' </summary>
    ''' <remarks></remarks>
    Private _settingsFrm As frmSettings
    ''' <summary>
    ''' A Date field defaults to Date.MinValue until it is first assigned.
    ''' </summary>
    Private _inactiveTime As Date
    ''' <summary>
    ''' Holds the last width of the search when app is minimized.
    ''' </summary>
    ''' <remarks></remarks>
    Private _prevWidth As Long
    ''' <summary>
    '''  Holds the last Splitter Distance of the SearchCenter when app is maximized.
    ''' </summary>
    ''' <remarks></remarks>
    Private _prevCenterSplitterDistance As Integer
    ''' <summary>
    ''' Holds true if the resize of the screen is started.
    ''' </summary>
    ''' <remarks></remarks>
    Private _isResizeStarted As Boolean

    ''' <summary>
    ''' Defaults to False until set.
    ''' </summary>
    Private _isDeviceAsPersonalMessage As Boolean

    Private __activePluginName As String
#End Region

    ''' <summary>
    ''' The GDI call returns a handle to a rectangle region with elliptical corners, where the last
    ''' two arguments give the corner ellipse size. It returns zero on failure. Per GDI rules, the
    ''' caller must free the handle with DeleteObject unless it passes it to SetWindowRgn, which
    ''' takes ownership.
    ''' </summary>
    <DllImport("Gdi32.dll", EntryPoint:="CreateRoundRectRgn")> _
    Private Shared Function CreateRoundRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As IntPtr
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the child components throws.
        Try
            ' When disposing is False the call comes from the finalizer, so managed components are
            ' left alone and only the base cleanup runs.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
