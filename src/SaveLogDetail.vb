''' <summary>
''' One chat log entry. FileName, FileMode, ApiColor and ApiTitle start as empty strings, so string
''' methods work on them unset; other string fields stay Nothing.
''' </summary>
Public Class SaveLogDetail
    Public CreatedTime As DateTime
    Public UserID As Long

    'is sent true else received
    Public Type As String

    'the opposite user name chatted with
    Public ToName As String

    'user logged user name displayed in current form
    Public FromName As String
    Public MsgFormat As String

    'message id
    Public messageId As String
    Public Message As String

    'is group notice message true else false
    Public IsAnnouncement As Boolean

    'if file is true else false
    Public IsFile As Boolean
    Public IsUnread As Boolean

    Public IsApiNotify As Boolean

    'color and title of api notify messages
    Public ApiColor As String = String.Empty
    Public ApiTitle As String = String.Empty

    'ONLY IF IT IS A FILE OR FAX.RCVD FILE THEN FILENAME SHOULD BE STORED

    Public FileName As String = String.Empty
    Public FileMode As String = String.Empty

    Public IsServerDelivered As Boolean
    Public IsClientDelivered As Boolean
    Public IsVoiceCall As Boolean
    Public IsPluginFile As Boolean
    ''' <summary>
    ''' ReplyMessageID and AttachedFiles have no default and stay Nothing until assigned.
    ''' </summary>
    Public ReplyMessageID As String
    Public AttachedFiles As String

    Public IsAcknowledgement As Boolean
    Public IsEdit As Boolean

    'roomkey for groupchat or chatroom
    Public GroupChatKey As String

    Public IsGroupChat As Boolean
    Public IsChatRoom As Boolean
    Public IsHtml As Boolean
    Public IsGroupChatSubject As Boolean
    Public IsRightSideNotify As Boolean

    'in chat room file description
    Public FileDescription As String

    'is contact file description true else false
    Public IsPeer As Boolean
End Class
