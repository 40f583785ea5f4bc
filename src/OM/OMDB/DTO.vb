' Data rows of the local databases (OM.db3 and OMLog.db3), as the program's callers use them.
Namespace Global.OM.OMDB.DTO

    ''' <summary>
    ''' Plain property bags for rows of the local databases, with no behaviour beyond four read-only
    ''' members that return or choose between stored columns. The nullable fields (Boolean?, Long?,
    ''' Date?) let a row tell an unset column apart from False or zero. UserLog is the row that
    ''' FileTransfer.SaveLog fills for each file message, and UserViewLog extends it with Date
    ''' values for listing. The other classes hold settings, rooms, users, groups, presets and
    ''' acknowledgement or offline bookkeeping.
    ''' </summary>
    Public Class Settings
        Public Property Type As String
        Public Property Value As String
        Public Property BigValue As String
    End Class

    Public Class Note
        Public Property MessageID As String
        Public Property IsDeleted As Boolean
    End Class

    Public Class ChatRoom
        Public Property ChatRoomID As Long
        Public Property ChatRoomKey As String
        Public Property ChatRoomName As String
        Public Property NewChatRoomKey As String
        Public Property NewChatRoomName As String
        Public Property PhotoKey As String
        ''' <summary>
        ''' These Boolean? fields can hold Nothing as well as True or False, so callers have to
        ''' treat the unset case separately.
        ''' </summary>
        Public Property ChatRoomNotification As Boolean?
        Public Property LeaveRoom As Boolean?
        Public Property IsRemoteServer As Boolean
        Public Property IsActive As Boolean
        Public Property LastMessageId As String
        ''' <summary>
        ''' UpdatedDate is Nothing when the row carries no update time.
        ''' </summary>
        Public Property UpdatedDate As Date?

        ' The room is known by its new key/name once renamed; the first ones otherwise.
        Public Function GetRoomKey() As String
            ' Nothing and "" both count as unset: with ChatRoomKey "a" and NewChatRoomKey "b" the
            ' result is "b", and with NewChatRoomKey "" it is "a".
            Return If(String.IsNullOrEmpty(NewChatRoomKey), ChatRoomKey, NewChatRoomKey)
        End Function

        ''' <summary>
        ''' Uses the same fallback rule as GetRoomKey, applied to the names.
        ''' </summary>
        Public Function GetRoomName() As String
            Return If(String.IsNullOrEmpty(NewChatRoomName), ChatRoomName, NewChatRoomName)
        End Function
    End Class

    Public Class ChatRoomUser
        Public Property ChatRoomID As Long
        Public Property ServerUserID As Long
        Public Property UserDisplayName As String
        Public Property Role As String
    End Class

    Public Class GroupChatUser
        Public Property GroupChatKey As String
        Public Property DisplayName As String
        ''' <summary>
        ''' CreatedDate is nullable, so a member row may come without a creation date.
        ''' </summary>
        Public Property CreatedDate As Date?
    End Class

    Public Class Photo
        Public Property ServerUserID As Long
        Public Property PhotoKey As String
        Public Property PhotoFormat As String
    End Class

    Public Class User
        Public Property UserID As Long
        Public Property ServerUserID As Long
        Public Property UserKey As String
        Public Property DisplayName As String
        Public Property GroupName As String
        ''' <summary>
        ''' Unlike ChatRoom, this class has no helper that chooses between GroupName and
        ''' NewGroupName, so callers pick one themselves.
        ''' </summary>
        Public Property NewGroupName As String
        Public Property Status As String
        Public Property PersonalMessage As String
        ''' <summary>
        ''' Rank is nullable here but a plain Long in UserRankLog, so copying from a User row has to
        ''' handle Nothing.
        ''' </summary>
        Public Property Rank As Long?
        ''' <summary>
        ''' A reference to a Photo row; it stays Nothing until a caller sets it.
        ''' </summary>
        Public Property UserPhoto As Photo
    End Class

    Public Class UserRankLog
        Public Property UserID As Long
        Public Property Rank As Long
    End Class

    Public Class CustomGroup
        Public Property CustomGroupID As Long
        Public Property ServerCustomGroupID As Long
        Public Property CustomGroupName As String
        Public Property IsDefault As Boolean
    End Class

    Public Class CustomGroupUser
        Public Property CustomGroupID As Long
        Public Property CustomGroupName As String
        Public Property ServerUserID As Long
        Public Property GroupName As String
        ' Key of a chat room kept in the group instead of a user.
        Public Property ckey As String
    End Class

    Public Class CustomStatus
        Public Property Status As String
        Public Property ReplyMessage As String
        Public Property ChatWindow As String
    End Class

    Public Class PresetMessage
        Public Property PresetMsg As String
        Public Property ShortcutKey As String
        Public Property InstantSend As String

        ''' <summary>
        ''' Returns ShortcutKey itself and has no setter, so the two can never differ and ShortKey
        ''' cannot be written.
        ''' </summary>
        Public ReadOnly Property ShortKey As String
            Get
                Return ShortcutKey
            End Get
        End Property
    End Class

    Public Class EscapeMessage
        Public Property EscapeMsg As String

        ' The escape text used as a pattern when matching a message.
        Public ReadOnly Property Message As String
            Get
                ' Returns EscapeMsg unchanged; there is no setter, so the text is written through
                ' EscapeMsg only.
                Return EscapeMsg
            End Get
        End Property
    End Class

    Public Class HideUserGroup
        Public Property UserId As Long
        Public Property GroupName As String
    End Class

    Public Class TableLog
        ''' <summary>
        ''' Names one month table of the log database.
        ''' </summary>
        Public Property MonthTableName As String
    End Class

    ' One message row of a month table ("M" + yyyyMM) of the log database.
    Public Class UserLog
        ''' <summary>
        ''' Stored as text. SaveLog writes it as "yyyy-MM-dd HH:mm:ss", a form whose text order
        ''' matches time order.
        ''' </summary>
        Public Property CreatedTime As String
        ''' <summary>
        ''' SaveLog fills either GroupChatKey (group and room rows) or UserID, and leaves the other
        ''' one Nothing.
        ''' </summary>
        Public Property UserID As Long?
        ''' <summary>
        ''' SaveLog writes "S" for a sent file and "R" for a received one.
        ''' </summary>
        Public Property Type As String
        Public Property FromName As String
        Public Property ToName As String
        Public Property CCname As String
        Public Property Subject As String
        Public Property MsgFormat As String
        ''' <summary>
        ''' For file rows, SaveLog stores the transfer's SaveHash here.
        ''' </summary>
        Public Property MessageID As String
        Public Property Message As String
        Public Property IsUnread As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsAnnouncement As Boolean?
        Public Property IsMail As Boolean?
        Public Property IsFile As Boolean?
        Public Property IsVoiceCall As Boolean?
        Public Property IsApiNotify As Boolean?
        Public Property ApiColor As String
        Public Property ApiTitle As String
        Public Property FileName As String
        ''' <summary>
        ''' SaveLog writes "file sent" or "file received" here.
        ''' </summary>
        Public Property FileMode As String
        Public Property FilePath As String
        ''' <summary>
        ''' Text rather than a number; SaveLog stores the byte count from GetFileSize.
        ''' </summary>
        Public Property FileSize As String
        Public Property FileDescription As String
        Public Property FilesAttached As String
        Public Property Files_Attached_Path As String
        Public Property ImageWidth As Integer?
        Public Property ImageHeight As Integer?
        Public Property IsDelivered As Boolean?
        ''' <summary>
        ''' SaveLog sets this to False only when the status passed to it is "offline".
        ''' </summary>
        Public Property IsServerDelivered As Boolean?
        Public Property IsPluginFile As Boolean?
        Public Property ReplyMessageID As String
        Public Property IsPeer As Boolean?
        Public Property IsAcknowledgement As Boolean?
        Public Property GroupChatKey As String
        ''' <summary>
        ''' SaveLog sets this to True for chat rooms as well as group files, so it also covers the
        ''' rows where IsChatRoom is True.
        ''' </summary>
        Public Property IsGroupChat As Boolean?
        Public Property IsChatRoom As Boolean?
        Public Property IsGroupchatSubject As Boolean?
        Public Property IsRightsideNotify As Boolean?
        Public Property IsHtml As Boolean?
        Public Property Arg1 As String
        ' Who acknowledged the message, "name||yyyy-MM-dd HH:mm:ss" joined by ";", and whether it is acknowledged.
        Public Property AckUsers As String
        Public Property IsAcknowledged As Boolean?
    End Class

    ' A log row as the log viewer lists it.
    Public Class UserViewLog
        Inherits UserLog
        ''' <summary>
        ''' Date-typed fields that sit alongside the text CreatedTime inherited from UserLog.
        ''' </summary>
        Public Property CreatedDate As Date
        Public Property CreatedDateOnly As Date
    End Class

    ''' <summary>
    ''' Each property here has a property of the same name and type in UserLog, so a RecentLog can
    ''' be filled from a UserLog row field by field.
    ''' </summary>
    Public Class RecentLog
        Public Property UserID As Long?
        Public Property GroupChatKey As String
        Public Property MessageID As String
        Public Property Type As String
        Public Property FromName As String
        Public Property Message As String
        Public Property FileName As String
        Public Property ReplyMessageID As String
        Public Property IsFile As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsUnread As Boolean?
        Public Property IsDelivered As Boolean?
        Public Property IsServerDelivered As Boolean?
        Public Property CreatedTime As String
    End Class

    Public Class ActivityLog
        Public Property MessageID As String
        Public Property DisplayName As String
        Public Property UserID As Long
    End Class

    Public Class LastChatRoomLog
        Public Property GroupChatKey As String
        Public Property Type As String
        Public Property MessageID As String
        Public Property MessageIDs As String
        Public Property DisplayName As String
        Public Property TableName As String
        ''' <summary>
        ''' ReadDate and TillDate are nullable, so either date may be missing.
        ''' </summary>
        Public Property ReadDate As Date?
        Public Property TillDate As Date?
    End Class

    Public Class LastSingleChatAckLog
        Public Property MessageID As String
        Public Property ReadDate As Date?
        Public Property DisplayName As String
        Public Property UserID As Long
        Public Property TableName As String
    End Class

    Public Class RequestLogDetails
        Public Property MessageID As String
        Public Property CreatedDate As Date
    End Class

    Public Class OfflineReadMessageIds
        Public Property UserID As Long
        Public Property MessageID As String
        Public Property MessageReadDate As Date?
        Public Property TableName As String
        Public Property GroupChatKey As String
        Public Property Type As String
        Public Property IsChatRoom As Boolean?
        Public Property IsAcknowledge As Boolean?
        Public Property IsAcknowledged As Boolean?
    End Class

    Public Class StarredMsgUserLog
        Public Property UserID As Long
        ''' <summary>
        ''' The spelling here is GroupchatKey, unlike GroupChatKey in the other rows; code that maps
        ''' columns by property name has to use this exact spelling.
        ''' </summary>
        Public Property GroupchatKey As String
    End Class

    ' A received message that still waits for this user's acknowledgement, and the month table that holds it.
    Public Class PendingAckLog
        Public Property UserID As Long
        Public Property GroupChatKey As String
        Public Property MessageID As String
        Public Property TableName As String
    End Class

    ''' <summary>
    ''' Has the same two properties, with the same names and types, as StarredMsgUserLog.
    ''' </summary>
    Public Class LimitedStarredMessages
        Public Property UserID As Long
        Public Property GroupchatKey As String
    End Class

    ' A message kept while its receiver is offline, sent again later.
    Public Class OfflineMessage
        ''' <summary>
        ''' CreatedTime is a Date here, whereas UserLog keeps it as text.
        ''' </summary>
        Public Property CreatedTime As Date
        Public Property FromID As Long
        Public Property UserID As Long
        Public Property PluginID As Long
        Public Property Plugin As String
        Public Property FromName As String
        Public Property ToName As String
        Public Property CCusers As String
        Public Property Message As String
        Public Property Format As String
        Public Property MessageID As String
        Public Property Subject As String
        Public Property FileName As String
        Public Property FilePath As String
        Public Property FileMode As String
        Public Property FileSize As String
        Public Property FileDescription As String
        Public Property FilesAttached As String
        Public Property SID As String
        Public Property Serverkey As String
        Public Property Priority As String
        Public Property ReadUsers As String
        Public Property ReplyMessageID As String
        Public Property AutoClose As String
        Public Property MType As Boolean?
        Public Property IsUnread As Boolean?
        Public Property IsEdit As Boolean?
        Public Property IsAnnouncement As Boolean?
        Public Property IsMail As Boolean?
        Public Property IsFile As Boolean?
        Public Property IsChatRoom As Boolean?
        Public Property IsHtml As Boolean?
        Public Property IsRetryFile As Boolean?
        Public Property IsAcknowledgement As Boolean?
    End Class

End Namespace
