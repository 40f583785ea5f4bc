' Chat page design contract: the HTML/CSS/JS builders of a chat view (DefaultChatView, BubbleChatView).
Imports OM.Common
Imports OM.User
''' <summary>
''' Callers holding an IChatView reference get the Optional defaults declared here, because Visual
''' Basic fills omitted arguments from the declaration seen at the call site. Changing a default
''' here therefore changes every such call. An implementation's own defaults apply only when it is
''' called through its class type.
''' </summary>
Public Interface IChatView
    Function GetStyles() As String
    Function GetViewlogStyles() As String
    ''' <summary>
    ''' isViewLog defaults to False, so a call with no argument asks for the non-view-log script;
    ''' the view-log page has to pass True explicitly.
    ''' </summary>
    Function GetJS(Optional isViewLog As Boolean = False) As String
    Function GetCommonCSS() As String
    ''' <summary>
    ''' Both arguments default to "", so implementations receive empty strings, not Nothing, when a
    ''' caller omits them.
    ''' </summary>
    Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String
    Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String
    Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String
    Function GetDefaultFontColor() As String
    Function IsEditableFontStyle() As Boolean
    Function IsShowFontIconInChatToolbar() As Boolean
    Function GetSealMessage(messageID As String) As String
    Function GetSealedStyle(styles As String) As String
    Function GetGroupChatDefaultMessageStatus() As String
    Function GetChatStyles(style As Object) As String
    ''' <summary>
    ''' Date and DateTime are the same System.DateTime type, so the mixed spellings across these
    ''' members make no difference to callers.
    ''' </summary>
    Function GetDateHeaderBox(dt As Date) As String
    Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String
    ''' <summary>
    ''' Through this interface an omitted replyMessage arrives as "", so implementations must treat
    ''' an empty string as "no reply".
    ''' </summary>
    Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String
    ''' <summary>
    ''' The trailing optionals default to 0 and "", so a caller may give only the first eight
    ''' values, and implementations must accept zero image sizes and empty ids. GetViewFileLogHtml
    ''' shares this tail but takes a chatKey and isGroupFile instead of chatForm and xArg.
    ''' </summary>
    Function GetFileLogHtml(chatForm As ChatMaster, xArg As ExtendsChatArgs, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "") As String
    Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String, sameUser As Boolean, fileDescription As String) As String
    ''' <summary>
    ''' The group variants take chatForm but, unlike GetIncomingMessage and GetOutgoingMessage, have
    ''' no bulletClass, forwardMessage or sealMsg. Incoming and outgoing share one parameter order,
    ''' differing only in receivedDate versus sentDate.
    ''' </summary>
    Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String
    Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String
    ''' <summary>
    ''' Several flags are Boolean? with a False default, so callers may also pass Nothing, and
    ''' implementations must handle that third state. jMessage is Optional ByRef: when it is
    ''' omitted, whatever the implementation assigns goes to a hidden temporary. Only a caller
    ''' passing its own variable sees the value.
    ''' </summary>
    Function GetHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As DateTime, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False) As String
    ''' <summary>
    ''' Its parameter list matches GetHistoryChat exactly, so a caller can switch between the two
    ''' without changing arguments.
    ''' </summary>
    Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As DateTime, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False) As String
    ''' <summary>
    ''' The one-to-one variants take bulletClass, forwardMessage and sealMsg but no chatForm, the
    ''' reverse of the group variants.
    ''' </summary>
    Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String
    Function GetOutgoingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String
    Function GetDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String
    Function GetToUserDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String
    ''' <summary>
    ''' This overload differs from the one above by a leading myName. Resolution goes by the second
    ''' argument: a String selects this form and a Date the shorter one.
    ''' </summary>
    Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As DateTime, Optional userColor As String = "") As String
    Function GetVoiceMessage(content As String, receivedDate As DateTime) As String
    Function GetNotificationMessage(bgID As String, content As String, receivedDate As DateTime) As String
    ''' <summary>
    ''' messageID is ByRef, so any value the implementation assigns reaches the caller's variable
    ''' alongside the Boolean result.
    ''' </summary>
    Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean
    ''' <summary>
    ''' This is the view-log counterpart of ShowCURDMenu, taking an frmViewLog where ShowCURDMenu
    ''' takes a ChatMaster, with the same ByRef messageID.
    ''' </summary>
    Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean
    Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement)
    ''' <summary>
    ''' Besides the Boolean result, messageID, deleteID and deleteInDb are ByRef. The caller should
    ''' read them after the call, since the implementation may overwrite all three.
    ''' </summary>
    Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean) As Boolean
    ''' <summary>
    ''' The result is typed Object, so callers get a late-bound value and need an explicit
    ''' conversion under Option Strict On. Every parameter is optional with a "" default.
    ''' </summary>
    Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "") As Object
    ''' <summary>
    ''' Its parameter list matches GetAckBulletMessage, so the bubble and non-bubble forms can be
    ''' swapped by name alone. Both return Object.
    ''' </summary>
    Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object
    ''' <summary>
    ''' The result is also Object, so it needs the same conversion as the other ack builders.
    ''' </summary>
    Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) As Object
    Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object
    Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, bulletStyle As String) As String
    Function GetMessageCSS(displayName As String) As String
    Function IsMatchCss(cssName As String) As Boolean
    Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement
    ''' <summary>
    ''' wantThemeColor defaults to True, so a bare call requests the theme variant.
    ''' GetForwardMessageColor has the same shape and returns the same argument type.
    ''' </summary>
    Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments
    Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments
    Function GetWebTabCSS() As String
    Function GetUserProfileHtml(U As LUser, displayName As String) As String
    Function GetFileDescriptionHtml(description As String) As String
    ''' <summary>
    ''' Both the HTML and the plain-text form of the message are supplied, and the implementation
    ''' returns one string built from them.
    ''' </summary>
    Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String
    Function GetViewLogDateHeaderBox(dt As Date) As String
    Function GetViewLogSearchDateHeaderBox(dt As Date) As String
    ''' <summary>
    ''' Unlike GetFileLogHtml it needs no ChatMaster or ExtendsChatArgs, only a chatKey. isGroupFile
    ''' defaults to False.
    ''' </summary>
    Function GetViewFileLogHtml(chatKey As String, createdTime As DateTime, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "") As String
    Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As DateTime, type As String) As String
    Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As DateTime, Optional ccName As String = "", Optional type As String = "") As String
    Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String
    Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String
    Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String
    Function GetViewLogVoice(bgID As String, content As String, dt As DateTime) As String
    ''' <summary>
    ''' sameUser and isstarredmsg are required here. fileDescription, userColor and type default to
    ''' "", so implementations must accept all three empty.
    ''' </summary>
    Function GetViewLogMessage(bgID As String, sameUser As Boolean, fromName As String, dt As DateTime, fileSep As String, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional userColor As String = "", Optional type As String = "") As String
    Function GetViewlogGroupchatDisplayname(bgID As String, logo As String, users As String) As String
    Function GetViewlogGroupchatRightSideMessage(bgID As String, content As String, fromName As String, dt As DateTime) As String
    ''' <summary>
    ''' Gcolor is a non-generic Hashtable whose keys and values are typed Object, so implementations
    ''' must cast on lookup. Compared with GetViewLogMessage there is no userColor or type.
    ''' </summary>
    Function GetViewLogGroupchatMessage(bgID As String, sameUser As Boolean, fromname As String, dt As DateTime, Gcolor As System.Collections.Hashtable, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "") As String
    ''' <summary>
    ''' This is a parameterless builder like GetThemeCSS below, so its result can only depend on the
    ''' implementation's own state.
    ''' </summary>
    Function GetDeleteMessageInlineStyle() As String
    Function GetThemeCSS() As String
End Interface
