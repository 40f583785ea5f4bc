' A chat window built on ChatMaster, with one constructor each for one-to-one chats, chat rooms,
' group chats and plugin windows. Apart from the parameterless constructor, each one builds the
' designer layout and then calls ChatInit, which runs Init and registers the form in
' Util.ChatForms under Me.Key. The room, group and plugin constructors then fill ExtendsArgs with
' the message type, keys and flags. On load the form reads those arguments back and localizes its
' title. On close it removes itself from Util.ChatForms.
Imports System.Runtime.InteropServices
Imports NHunspellExtender
Imports System.Web
Imports OM.Packet
Imports OM.Common
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports OM.Packet.protocol.client
Public Class frmChat
    Inherits ChatMaster

    ''' <summary>
    ''' Only the layout, background and double buffering are set up here, without ChatInit, so the
    ''' form is not added to Util.ChatForms and gets no tab button; any exception is dropped without
    ''' being logged.
    ''' </summary>
    Public Sub New()
        Try
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

        Catch ex As Exception

        End Try
    End Sub

    Public Sub New(ByVal toU As OM.User.User, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional isBlink As Boolean = False)
        MyBase.New(toU, msg, autoSend, Open, Notes, AlertOnStatus)

        Try
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

            ChatInit()
            Tag = "Chat"
            ' A user named Ann gives the title "Ann - Chat".
            Me.Text = toU.Name & " - Chat"
            Me.lblOMicon.Image = My.Resources.chat_bubble
            ' isBlink goes only to the tab button, since the base constructor does not take it.
            Modcommon.ICHAT_TABS.AddChatTabButton(Me, toU, msg, autoSend, Open, Notes, AlertOnStatus, isBlink)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Like the other constructors, this registers the window through ChatInit once its key is
    ''' set; failures here reach the caller.
    ''' </summary>
    Public Sub New(roomKey As OM.Packet.Jid, chatRoomID As Long, roomTitle As String, Optional msg As OM.Packet.protocol.client.Message = Nothing, Optional ByVal isBlinkWindow As Boolean = False, _
                   Optional isOpen As Boolean = False)
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        SetBgColor()
        Me.DoubleBuffered = True
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

        ' Key must be assigned before ChatInit, because ChatInit registers the form under Me.Key.
        Me.chatRoomID1 = chatRoomID
        Me.Key = roomKey.Bare
        ChatInit()
        ' The resource part is this client's display name, so bare room "room@host" and display
        ' name "Ann" give "room@host/Ann".
        Me._sendKey = New Jid(String.Format("{0}/{1}", roomKey.Bare, ExClient.Client.Displayname))
        ' These fields are set after ChatInit and must be complete before GroupChatInit reads
        ' ExtendsArgs at the end of the constructor.
        ExtendsArgs.MessageType = OM.Packet.protocol.client.MessageType.GroupChat
        ExtendsArgs.Key = Me.Key
        ExtendsArgs.SendKey = Me._sendKey
        ExtendsArgs.ChatRoomID = chatRoomID
        ExtendsArgs.Name = roomTitle
        ExtendsArgs.IsChatRoom = True
        ExtendsArgs.NeedAddPresence = False
        ExtendsArgs.DefaultMessage = msg
        ExtendsArgs.Open = isOpen
        ExtendsArgs.ChatRoomTitle = roomTitle
        Me.ImageKey = "ChatRoom"
        Me.Text = String.Format("{0} - Chat Room", roomTitle)
        Me.Icon = My.Resources.chat_bubble1
        ' Replace swaps every "Chat Room" in the text for its localized form, including any inside
        ' the room title itself.
        Me.lblTitle.Text = Me.Text.Replace("Chat Room", Modcommon.ChangeLanguageForText("Chat Room"))
        ExtendsGroupChat.GroupChatInit(Me, ExtendsArgs)
        Me.lblOMicon.Image = My.Resources.chat_bubble
    End Sub
    Public Sub New(roomK As OM.Packet.Jid, toUserKey As OM.Packet.Jid, Optional isActiveTab As Boolean = True, Optional isRecentTab As Boolean = False, Optional needAddPresence As Boolean = False, Optional isBlink As Boolean = False, Optional isPluginGroupChat As Boolean = False, _
                   Optional tabName As String = "")
        MyBase.New(roomK)
        Try
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            SetBgColor()
            Me.DoubleBuffered = True
            OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

            ' The send key is built before ChatInit, and ExtendsArgs.Key takes whatever Key the
            ' base constructor left; unlike the room constructor, GroupChatInit is not called
            ' here.
            _sendKey = New [Jid](String.Format("{0}/{1}", roomK.Bare, ExClient.Client.Displayname))
            ChatInit()
            Me.Text = "Group Chat"
            ExtendsArgs.IsRecentTab = isRecentTab
            ExtendsArgs.MessageType = OM.Packet.protocol.client.MessageType.GroupChat
            ExtendsArgs.Key = Me.Key
            ExtendsArgs.SendKey = Me._sendKey
            ExtendsArgs.Name = "Group Chat"
            ExtendsArgs.IsGroupChat = True
            ExtendsArgs.IsPluginGroupChat = isPluginGroupChat
            ExtendsArgs.NeedAddPresence = needAddPresence
            ' A plugin group chat with tab name "Tasks" is titled "Tasks - Group Chat"; an empty
            ' name, or one equal to "Group Chat", keeps the plain title.
            If isPluginGroupChat AndAlso Not String.IsNullOrEmpty(tabName) AndAlso tabName <> Me.Text Then
                Me.Text = String.Format("{0} - {1}", tabName, Me.Text)
            End If
            Me.lblOMicon.Image = My.Resources.chat_bubble
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Plugin windows send Normal messages to a JID built from the plugin key; there is no Try
    ''' here, so failures reach the caller.
    ''' </summary>
    Public Sub New(pluginFrm As OM.Plugin.Details)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        SetBgColor()
        Me.DoubleBuffered = True
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)

        Me.Key = pluginFrm.Key
        Me._sendKey = Modcommon.CreateJID(pluginFrm.Key)
        ChatInit()
        ExtendsArgs.MessageType = OM.Packet.protocol.client.MessageType.Normal
        ExtendsArgs.Key = Me.Key
        ExtendsArgs.SendKey = Me._sendKey
        ExtendsArgs.IsPlugin = True
        ExtendsArgs.PluginName = pluginFrm.PluginName
    End Sub
    Private Sub ChatInit()
        Try
            Init()
            ' Registration is skipped when ICHAT_TABS already reports a web chat form for this
            ' key; failures from Init or Add are logged, not raised.
            If Not Modcommon.ICHAT_TABS.IsWebChatFormExsits(Me.Key) Then
                Util.ChatForms.Add(Me.Key, Me)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ChangeChatLanguage()
        Try
            MyBase.ChangeChatLanguage()
            ' The base translation runs first, then every "Chat" left in the title is replaced by
            ' its localized text.
            Me.lblTitle.Text = Me.lblTitle.Text.Replace("Chat", Modcommon.ChangeLanguageForText("Chat"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmChat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' GetExtendsArg runs first, so the title translation and user loading run after the
            ' extended arguments have been read.
            Me.GetExtendsArg()
            Me.ChangeChatLanguage()
            Me.frmChat_LoadUsers()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmChat_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Removing the form undoes the registration made in ChatInit, so the key is no longer
            ' mapped to a closed window.
            Util.ChatForms.Remove(Me.Key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmChat_SetStyleSheet(wBrowser As System.Windows.Forms.WebBrowser) Handles Me.SetStyleSheet
        Try
            AssignStyleSheet(wBrowser)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub frmChat_PMessage(m As OM.Packet.protocol.client.Message) Handles Me.PMessage
        Try
            ' Each message raised through PMessage goes to ProcessNewMessage, and errors are
            ' logged so one bad message does not reach the event source.
            ProcessNewMessage(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Load calls this directly and it also handles LoadUsers, but it does nothing in this class.
    ''' </summary>
    Private Sub frmChat_LoadUsers() Handles Me.LoadUsers
    End Sub
End Class
