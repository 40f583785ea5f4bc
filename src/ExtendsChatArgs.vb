' Holds the state of one chat or group chat conversation: who it is with, where history paging
' stands in the chat and gallery views, edit and reply drafts, call and remote desktop handles,
' and unread messages. Most state lives in public fields that other code reads and writes
' directly, and most properties simply wrap a field. Setting ToUser triggers SetUserColor, which
' registers the user's name color with BrowserHelper. Setting IsSeal updates SealHelper, switches
' MessageType between OTR and plain chat types, and then notifies the open chat form, so Key,
' IsOTRStarter and the chat and group flags must be set before IsSeal is assigned.
Imports OM.Packet.protocol.client

Public Class ExtendsChatArgs
#Region "field"
    ''' <summary>
    ''' Used by the IsSeal setter to find this conversation's form in Modcommon.ICHAT_TABS, so it
    ''' must match the key that form was registered under.
    ''' </summary>
    Public Key As String
    Public NewKey As String
    Public Name As String
    Public SendKey As OM.Packet.Jid
    ''' <summary>
    ''' Backing field for ToUser; writing it directly skips SetUserColor, so the name color is not
    ''' registered.
    ''' </summary>
    Private _toUser As LUser
    Public IsChatRoom As Boolean = False
    Public IsGroupChat As Boolean = False
    Public IsPluginGroupChat As Boolean
    Public GroupChatSubject As String

    ''' <summary>
    ''' The chat history and gallery history dates are kept in separate fields, and all of them,
    ''' along with PrevDate and GalleryPrevDate, start at the same fixed tick count.
    ''' </summary>
    Public HistoryFromDate As Date = New DateTime(599266080000000000)
    Public HistoryFirstMessageDate As Date = New DateTime(599266080000000000)
    Public HistoryFirstMessageID As String
    Public GalleryHistoryFromDate As Date = New DateTime(599266080000000000)
    Public GalleryHistoryFirstMessageDate As Date = New DateTime(599266080000000000)
    Public GalleryHistoryFirstMessageID As String

    Public IsExpiredGroupChat As Boolean
    Public IsExitGroupChat As Boolean
    Public GalleryActivatedShowPreviousMessages As Boolean
    Public ActivatedShowPreviousMessages As Boolean
    Public IsActiveAcknowledgement As Boolean
    Public IsActiveVideoConference As Boolean
    Public AutoDownloadForwardFiles As String
    Public SendBox As String = ""
    Public orangescroll As Boolean = False
    Public _SendBuzz As Boolean = True
    Public VoiceRequestInterval As Integer = 0
    Public ChatCloseInterval As Integer = 0
    Public OrangeInterval As Integer = 0
    Public chatshown As Boolean = False
    Public IsEdit As Boolean = False
    Public GalleryView As GalleryType = GalleryType.None
    Public _editcontent As String
    Public _replyMessage As String
    Public IsTableMessage As Boolean = False
    Public _outtxtformat As String = String.Empty
    Public _outFontSize As String = String.Empty
    Public _intxtformat As String = String.Empty
    Public _inFontSize As String = String.Empty
    ''' <summary>
    ''' Backing field for SendBoxBackColorRGB; this class never keeps it in step with
    ''' SendBoxBackColor.
    ''' </summary>
    Public _ccolor As String = String.Empty
    Public PrevName As String = String.Empty
    Public PrevDate As DateTime = New DateTime(599266080000000000)
    Public GalleryPrevName As String = String.Empty
    Public GalleryPrevDate As DateTime = New DateTime(599266080000000000)
    Public TodayLogClick As Boolean = False
    Public ChatHistoryType As ChatHistoryType
    Public GalleryChatHistoryType As GalleryType
    Public NewChat As Boolean = False
    Public AutoSend As Boolean
    Public IsNotes As Boolean
    Public IsAPIGroupChat As Boolean
    Public NeedAddPresence As Boolean = True
    Public ChatRoomID As Long
    Public IsNotification As Boolean = True
    Public IsRecentTab As Boolean = False
    ''' <summary>
    ''' Rewritten by the IsSeal setter and exposed read-only through SendMessageType.
    ''' </summary>
    Public MessageType As MessageType
    Public RemovedByOthers As Boolean
    Public Open As Boolean = False
    Public VideoConferenceTag As String = ""
    Public VoiceChatTag As String = ""
    Public MuteChatTag As String = ""
    Public remotedesktopTag As String = ""
    Public RD As OM.RD.RemoteDesktop
    Public RDB As OM.RD.RemoteDesktop
    Public RDV As OM.RD.RemoteDesktop
    Public RDVC As OM.RD.RemoteDesktop
    Public Videoconferencechannel As String = String.Empty
    Public Videoconferencesender As String = String.Empty
    Public Vchannel As String = String.Empty
    Public Vsender As String = String.Empty
    Public Dchannel As String = String.Empty
    Public Dsender As String = String.Empty
    Public ChatRoomTitle As String
    Public ShowManage As Boolean = True
    Public fdesktop As OM.RD.frmRDOption
    Public CallRequsers As New Hashtable
    Public CallStartTime As DateTime
    Public CallEndTime As DateTime
    Public ChatFormat As Boolean = False
    Public vpnl As PanelEx
    Public _duration As Boolean = False
    Public VideoChatTag As String = ""
    Public audiorec As Boolean = False
    Public Gcolor As New Hashtable
    Public LastMessage As String
    Public reqPanel As Boolean = False
    Public SelRow As Integer
    ''' <summary>
    ''' Passed to SealHelper.AddUser when IsSeal is set to True, so it must be set before sealing is
    ''' turned on.
    ''' </summary>
    Public IsOTRStarter As Boolean
    'Group chat
    Public ScrollBot As Integer
    Public lastmsgid As String = String.Empty
    Public _editmsgid As String = String.Empty
    Public NewMessageExists As Boolean
    Public replymessageID As String
    Public replydisplayName As String
    Public replymessageDate As String
    Public replycontent As String
    Public replyisFile As Boolean = False
    Public isFiledrop As Boolean = False
    Public isreply As Boolean = False
    Public UnreadMessages As New List(Of UnreadMessageArg)
    Public AllUnreadMessages As New List(Of String)
    Public IsPlugin As Boolean
    Public PluginName As String

    Private _DefaultMessage As Message

    Public ChatTime As DateTime
    Public GalleryChatTime As DateTime
    Public ScrollTop As Long
    Public LastScrollBottom As Long
    Public IsBlinkingArrow As Boolean
    Public IsReplyMsgArrow As Boolean = False
    Public SearchText As String
    Public IsLoadMoreMessagesIfNotExists As Boolean
    Public IsGalleryLoadMoreMessagesIfNotExists As Boolean

    Public IsRemoteServer As Boolean
    Public MessageQueue As New Queue(Of OM.Packet.protocol.client.Message)

    Public IsLoaded As Boolean

    Public CallingMessage As String = String.Empty
    Public SendBoxBackColor As System.Drawing.Color
#End Region

#Region "Constructor"
#End Region

#Region "property"

    ''' <summary>
    ''' Setting this property also registers the user's name color through SetUserColor.
    ''' </summary>
    Public Property ToUser() As LUser
        Get
            Return _toUser
        End Get
        Set(ByVal value As LUser)
            ' Assigned before SetUserColor runs because that method reads _toUser, not the value
            ' passed in.
            _toUser = value
            'set name color
            SetUserColor()
        End Set
    End Property

    Public Property SendBoxBackColorRGB() As String
        Get
            Return _ccolor
        End Get
        Set(ByVal value As String)
            _ccolor = value
        End Set
    End Property

    Public ReadOnly Property SendMessageType() As OM.Packet.protocol.client.MessageType
        Get
            Return Me.MessageType
        End Get
    End Property

    Public Property DefaultMessage() As OM.Packet.protocol.client.Message
        Get
            Return _DefaultMessage
        End Get
        Set(ByVal value As OM.Packet.protocol.client.Message)
            _DefaultMessage = value
        End Set
    End Property

    Public Property PreviousDate() As DateTime
        Get
            Return PrevDate
        End Get
        Set(ByVal value As DateTime)
            PrevDate = value
        End Set
    End Property
    Public Property GalleryPreviousDate() As DateTime
        Get
            Return GalleryPrevDate
        End Get
        Set(ByVal value As DateTime)
            GalleryPrevDate = value
        End Set
    End Property
    Public Property EditMsgID() As String
        Get
            Return _editmsgid
        End Get
        Set(ByVal value As String)
            _editmsgid = value
        End Set
    End Property
    Public Property PreviousName() As String
        Get
            ' A Nothing field reads back as an empty string, so callers never receive Nothing from
            ' this property.
            If PrevName Is Nothing Then Return ""
            Return PrevName
        End Get
        Set(ByVal value As String)
            ' Once PrevName is Nothing, for example after assigning Nothing through this setter,
            ' every later assignment through the property is ignored; only a direct write to the
            ' PrevName field restores it.
            If PrevName IsNot Nothing Then
                PrevName = value
            End If
        End Set
    End Property

    Public Property IsSeal() As Boolean
        Get
            ' Without a user there is nothing to look up, so the result is False and SealHelper is
            ' not consulted.
            If ToUser Is Nothing Then Return False
            Return SealHelper.CheckUser(ToUser.UserId)
        End Get
        Set(ByVal value As Boolean)
            ' With no ToUser the setter changes nothing: SealHelper, MessageType and the chat form
            ' are all left untouched.
            If ToUser Is Nothing Then Exit Property
            If value Then
                SealHelper.AddUser(ToUser.UserId, Me.IsOTRStarter)
                ' The OTR message type follows IsGroupChat only, so a chat room with IsGroupChat
                ' False gets OTRChatMessage even though its form is looked up as a group chat
                ' form.
                If IsGroupChat = True Then
                    Me.MessageType = OM.Packet.protocol.client.MessageType.OTRChatGroupMessage
                Else
                    Me.MessageType = OM.Packet.protocol.client.MessageType.OTRChatMessage
                End If
            Else
                ' Turning sealing off always resets MessageType to ChatMessage, for group and
                ' one-to-one chats alike.
                SealHelper.RemoveUser(ToUser.UserId)
                Me.MessageType = OM.Packet.protocol.client.MessageType.ChatMessage
            End If
            Dim ChatForm As ChatMaster
            ' The form lookup uses IsChatRoom or IsGroupChat, while the message type choice above
            ' uses IsGroupChat alone.
            If (IsChatRoom = True OrElse IsGroupChat = True) Then
                ChatForm = Modcommon.ICHAT_TABS.GetGroupChatForm(Key)
            Else
                ChatForm = Modcommon.ICHAT_TABS.GetChatForm(Key)
            End If
            ' Called after MessageType has been updated, so the form sees the new type when it
            ' handles the notification.
            ChatForm.OTRNotification(Me)
        End Set
    End Property

    Public Property ReplyMessage() As String
        Get
            Return _replyMessage
        End Get
        Set(ByVal value As String)
            _replyMessage = value
        End Set
    End Property
    Public Property EditContent() As String
        Get
            Return _editcontent
        End Get
        Set(ByVal value As String)
            _editcontent = value
        End Set
    End Property
#End Region

#Region "Function"

    ''' <summary>
    ''' Called from the ToUser setter; any exception is logged and not rethrown, so assigning a user
    ''' never fails because of a color error.
    ''' </summary>
    Public Sub SetUserColor()
        Try
            ' With no user there is nothing to color, so the method returns without calling
            ' BrowserHelper.
            If _toUser Is Nothing Then Return
            'set name color
            BrowserHelper.AddUserColor(Me, _toUser, _toUser.Name)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
