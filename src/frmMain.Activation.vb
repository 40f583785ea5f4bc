' Handles the main window's activation, deactivation and drag events by switching background
' color, tooltips and the chat tabs' drag-drop file panel between active and inactive states. On
' activation it stops taskbar flashing in the default view and focuses the user grid when no chat
' tab applies. If a pending chat key (FCHAT_KEY) is set, it starts a drag-file timer; otherwise it
' refreshes the taskbar title for the active chat. AfterActivate uses the pending key once,
' possibly switching to that tab, and then clears it. Deactivation records the time in
' _inactiveTime, and most handlers log exceptions through LogData.
Imports System.Data.OleDb
Imports System.Drawing.Drawing2D
Imports ICSharpCode.SharpZipLib.Zip
Imports NHunspell
Imports OM.Common
Imports OM.Plugin
Imports OM.ChatCommands
Imports OM.Packet
Imports OM.DragDrop

Partial Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region "Definitions"
    Public ChangeDisplay As Boolean = False
    Public WBrowser As New WebBrowser
    ''' <summary>
    ''' Set False on activation and True on deactivation, so it tells whether the main form is
    ''' currently inactive.
    ''' </summary>
    Public deactivatemain As Boolean = False
    Private _isSplitterMoving As Boolean = False
    Private _iscenterSplitterMoving As Boolean = False
    Private _searchPluginName As String = ""
    Private _Exit As Boolean = False
    Private _SExit As Boolean = False
    Private _hidesearch As Boolean = True
    ''' <summary>
    ''' Wraps the __activePluginName backing field; plugins can only read it, through
    ''' ActivePluginName below.
    ''' </summary>
    Property _activePluginName() As String
        Get
            Return __activePluginName
        End Get
        Set(ByVal value As String)
            __activePluginName = value
        End Set
    End Property

    ReadOnly Property ActivePluginName() As String Implements IPluginHost.ActivePluginName
        Get
            Return _activePluginName
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Double buffering reduces flicker when the background color changes on activate and
        ' deactivate; the panels below are also set explicitly through Moddoublebuffer.
        DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        '----------------------------------------------------
        Moddoublebuffer.DoubleBuffered(pnlSearch)
        Moddoublebuffer.DoubleBuffered(pnlSearchContainer)
        Moddoublebuffer.DoubleBuffered(pnlcmptop)
        Moddoublebuffer.DoubleBuffered(pnlSearch)
        Moddoublebuffer.DoubleBuffered(pnlTools)
        Moddoublebuffer.DoubleBuffered(pnlRightfrm)
        Moddoublebuffer.DoubleBuffered(pnltxtPersonalMsg)
        Moddoublebuffer.DoubleBuffered(pnlPersonalMsg)
        ' Add any initialization after the InitializeComponent() call.
    End Sub
#End Region

#Region "Drag and Drop"
    ''' <summary>
    ''' Forwards only when ICHAT_TABS exists, so it can be called before the tabs are created.
    ''' Activation and drag-leave pass True, while deactivation and drag-enter pass False.
    ''' </summary>
    Public Sub DragDropfilePanel(ByVal st As Boolean, Optional ByVal activate As Boolean = False)
        Try
            If ICHAT_TABS IsNot Nothing Then
                ICHAT_TABS.DragDropfilePanel(st, activate)
            End If
        Catch ex As Exception
            LogData("DragDropfilePanel", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same flag to the chat tabs and then to every open announcement and mail form; an
    ''' exception in any of them is logged and skips the remaining forms.
    ''' </summary>
    Public Sub DragDropFilePanelTilesView(val As Boolean)
        Try
            ICHAT_TABS.DragDropFilePanelTilesView(val)

            For Each frm In AnnouncementForms.Keys
                DirectCast(AnnouncementForms.Item(frm), OM.Plugin.Details).RaiseEnablePanelForDragDrop(val)
            Next

            For Each frm In MailForms.Keys
                DirectCast(MailForms.Item(frm), OM.Plugin.Details).RaiseEnablePanelForDragDrop(val)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub 'DragDropFilePanelTilesView
#End Region

#Region "Form Activate/deactivate"
    ''' <summary>
    ''' Form Activated
    ''' </summary>
    Private Sub frmMain_Activated() Handles Me.OnActivated
        Try
            If DEFAULTVIEW Then FlashWin.StopWin(Handle)
            SetMinSize()
            DragDropfilePanel(True, False)
            ' A window pushed partly off-screen to the left or top is brought to the front.
            If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then Me.BringToFront()
            ChangeActiveColor()
            deactivatemain = False
            EnableToolTips()
            If ICHAT_TABS IsNot Nothing Then
                ' In popup view, or with no tab open, the method only focuses the user grid and
                ' returns early, which also skips ChangeMinimizedWindowState at the end.
                If WINDOW_VIEW = WindowViewType.Popup OrElse Not ICHAT_TABS.IsTabExists Then
                    If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmUsers)) Then CType(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                    Exit Sub
                End If
                ' With a pending key the timer is started and the title update at the bottom of
                ' this block is skipped; without one, the title is refreshed.
                If Not String.IsNullOrEmpty(FCHAT_KEY) Then StartDragFileTimer()
                ' When CheckActiveTab returns False, focus falls back to the user grid.
                If Not CheckActiveTab() Then
                    If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmUsers)) Then CType(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                End If
                If String.IsNullOrEmpty(FCHAT_KEY) Then ChangeTitleInTaskBarOnActive()
            End If

            ChangeMinimizedWindowState()
        Catch ex As Exception
            LogData("frmMain_Activated", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the active chat's key and does nothing while minimized, passing True to
    ''' ChangeTitleInTaskBar; the public overload takes any key, has no minimized check and passes
    ''' False.
    ''' </summary>
    Private Sub ChangeTitleInTaskBarOnActive()
        Try
            If TitlebarChatCount.CheckUserExists(ICHAT_TABS.GetActiveChatKey) AndAlso Me.WindowState <> FormWindowState.Minimized Then
                TitlebarChatCount.ReplaceUser(ICHAT_TABS.GetActiveChatKey)
                ChangeTitleInTaskBar(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeTitleInTaskBarOnActive(key As String)
        Try
            If TitlebarChatCount.CheckUserExists(key) Then
                TitlebarChatCount.ReplaceUser(key)
                ChangeTitleInTaskBar(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Switching needs all of these: not a custom client, auto-switch on, default view, a pending
    ''' key different from the active one, and no message being typed in the active chat. For
    ''' example, with pending "b", active "a" and nothing typed, tab "b" becomes active.
    ''' </summary>
    Private Sub AfterActivate()
        Try
            If Not IS_CUSTOM_CLIENT AndAlso IS_AUTO_SWITCH_NEW_TAB AndAlso DEFAULTVIEW Then
                If Not String.IsNullOrEmpty(FCHAT_KEY) Then
                    If Not FCHAT_KEY.Equals(ICHAT_TABS.GetActiveChatKey) Then
                        If Not CheckActiveChatHaveTypingMessage() Then
                            ICHAT_TABS.ChangeActiveTab(FCHAT_KEY, True, False)
                        End If
                    End If
                End If
            End If

            ' Cleared whether or not a switch happened, so each pending key is acted on only once.
            FCHAT_KEY = String.Empty
            ChangeTitleInTaskBarOnActive()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Form Deactivate Event
    ''' </summary>
    Private Sub frmMain_Deactivate() Handles Me.OnDeactivated
        Try
            DragDropfilePanel(False)
            ChangeDeActiveColor()
            DisableToolTips()
            deactivatemain = True
            ' Marks when the window lost focus.
            _inactiveTime = Now
        Catch ex As Exception
            LogData("frmMain_Deactivate", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Without a plugin list, only the users form's tooltips are handled, and only when it is the
    ''' current main form. Otherwise the plugin list raises its enable event.
    ''' </summary>
    Private Sub EnableToolTips()
        Try
            If _pluginList Is Nothing Then
                If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmUsers)) Then
                    My.Forms.frmUsers.ToggleUserToolTip()
                End If
            Else
                _pluginList.RaiseEvent_EnableToolTip()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub DisableToolTips()
        Try
            If _pluginList Is Nothing Then
                If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmUsers)) Then
                    My.Forms.frmUsers.DisableToolTip()
                End If
            Else
                _pluginList.RaiseEvent_DisableToolTip()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "Change form Color"
    ''' <summary>
    ''' Changes color according to form state
    ''' </summary>
    Private Sub ChangeActiveColor()
        ChangeControlBGColor(ACTIVE_BG_COLOR)
    End Sub

    Private Sub ChangeDeActiveColor()
        ChangeControlBGColor(INACTIVE_BG_COLOR)
    End Sub

    ''' <summary>
    ''' ResumeLayout runs outside the Try, so layout is resumed even when setting the color throws.
    ''' </summary>
    Private Sub ChangeControlBGColor(ByVal clr As Color)
        Try
            Me.SuspendLayout()
            Me.BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub
#End Region


    ''' <summary>
    ''' Dragging over the form turns the file panel off; leaving turns it back on.
    ''' </summary>
    Private Sub frmMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        DragDropfilePanel(False)
    End Sub
    Private Sub frmMain_DragLeave(sender As Object, e As EventArgs) Handles Me.DragLeave
        Try
            DragDropfilePanel(True)
            ' After a drag leaves, the caret is recreated in the active chat form so typing can
            ' continue there.
            If DEFAULTVIEW AndAlso Not String.IsNullOrEmpty(ICHAT_TABS.GetActiveChatKey) Then
                Dim frmChat As ChatMaster = GetChatForm(ICHAT_TABS.GetActiveChatKey)
                If frmChat IsNot Nothing Then frmChat.CreateAndShowCaret()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the flag through to the active tab; failures are logged rather than raised.
    ''' </summary>
    Public Sub DisableActiveTabBrowserControls(isEnable As Boolean)
        Try
            ICHAT_TABS.DisableActiveTabBrowserControls(isEnable)
        Catch ex As Exception
            LogData("DisableActiveTabBrowserControls", ex)
        End Try
    End Sub

#End Region

End Class
