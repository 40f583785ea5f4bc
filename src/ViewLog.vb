Imports System.Text
Imports OM
Imports OM.Common.Common
Imports OM.Plugin
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User

''' <summary>
''' Builds HTML for a chat log viewer in two buffers: the date-ordered view in _logs and search
''' results in _searchLogs. The private fields carry grouping state from one appended message to the
''' next and from one call to the next, so the order of calls decides when headers and background
''' changes appear.
''' </summary>
Public Class ViewLog

    Implements IDisposable
    ''' <summary>
    ''' Receives every block and message of the normal view through AppendChatLog(msg). ClearLog and
    ''' GroupLogListforsearchtext replace it with a new builder, and Dispose sets it to Nothing,
    ''' which is why GetLogList tests for Nothing.
    ''' </summary>
    Private _logs As New StringBuilder
    ''' <summary>
    ''' Search result rows are inserted at the front of this buffer by AppendSearchChatLog. ClearLog
    ''' does not touch it, so results add up across calls for the life of the object.
    ''' </summary>
    Private _searchLogs As New StringBuilder
    ''' <summary>
    ''' Sender of the last rendered message. IsLastUser compares it with the next sender to decide
    ''' whether a message continues the current block.
    ''' </summary>
    Private _prevName As String
    ''' <summary>
    ''' Time of the last rendered message. ClearPrevData sets it to 1900-01-01, and ChatLogList
    ''' reads year 1900 as "no previous message", which forces a date header.
    ''' </summary>
    Private _prevDate As DateTime
    Private _currentDisplayname As String

    ''' <summary>
    ''' Used only when _isCentralLog is True, to build the user key for sent file messages.
    ''' </summary>
    Private _currentUserId As Long
    ''' <summary>
    ''' Sender ID of the block that is open now. In the single-chat AppendChatLog, a message from a
    ''' different UserID starts a new block.
    ''' </summary>
    Private _prevUserId As Long
    ''' <summary>
    ''' While True, the next AppendChatLog or AppendGroupChatLog call writes a block header,
    ''' switches the background and sets this back to False. Many steps set it to True to force a
    ''' fresh block.
    ''' </summary>
    Private _startChat As Boolean
    ''' <summary>
    ''' Switches between "whitebk" and "greybk" each time a block header is written, so neighbouring
    ''' blocks get different backgrounds. The value "greybk" also makes reply markup use the "white"
    ''' variant.
    ''' </summary>
    Private _clrbk As String = "whitebk"
    ''' <summary>
    ''' Starts as an empty string so the group methods can call Equals on it. Together with
    ''' _prevGroupchatdate, it tells GroupLogList when to rebuild the participant list and the
    ''' subject.
    ''' </summary>
    Private _prevGroupchatKey As String
    Private _prevGroupchatdate As String
    ''' <summary>
    ''' Overwritten for every entry that ChatLogList iterates, before any filter is applied. After a
    ''' call it holds the MessageID of the last entry in the list's sort order.
    ''' </summary>
    Private _firstMessageID As String
    Private Gcolorarr(4) As String
    ''' <summary>
    ''' Maps each display name to the colour string that BrowserHelper returned for it. It is filled
    ''' lazily by AddUserColor, passed to the design helpers, and indexed by FromName when a
    ''' single-chat message is rendered.
    ''' </summary>
    Private Gcolor As New Hashtable
    ''' <summary>
    ''' Form whose AddRowcount is called once for each search row that is built.
    ''' </summary>
    Private _frmviewlog As frmViewLog
    ''' <summary>
    ''' Counts rows added to the search buffer. No member of this class resets it. It also becomes
    ''' each row's rowid attribute and is compared with 300 by IsReachSearchMessageLimit.
    ''' </summary>
    Private _searchMessageCount As Short
    ''' <summary>
    ''' When True, sent file messages use the key of _currentUserId instead of the key of the log's
    ''' own UserID.
    ''' </summary>
    Private _isCentralLog As Boolean

    ''' <summary>
    ''' Number of search rows built so far, read by callers after a search.
    ''' </summary>
    Public ReadOnly Property SearchMessageCount() As Short
        Get
            Return _searchMessageCount
        End Get
    End Property

    ''' <summary>
    ''' Stores the viewing user's identity and the target form, and fills Gcolorarr with five colour
    ''' strings. Setting isCentralLog changes only how sent file messages are keyed.
    ''' </summary>
    Sub New(currentUserId As Long, currentDisplayName As String, frmview As frmViewLog, Optional isCentralLog As Boolean = False)
        _currentUserId = currentUserId
        _currentDisplayname = currentDisplayName
        _prevGroupchatKey = String.Empty
        _frmviewlog = frmview
        _isCentralLog = isCentralLog
        Gcolorarr(0) = "#868687"
        Gcolorarr(1) = "#993300"
        Gcolorarr(2) = "#3399ff"
        Gcolorarr(3) = "#000033"
        Gcolorarr(4) = "#996633"
    End Sub

    ''' <summary>
    ''' Only the normal view buffer is replaced. Search rows, the search counter and the grouping
    ''' state (_prevName, _clrbk, group keys) are kept.
    ''' </summary>
    Sub ClearLog()
        _logs = New StringBuilder
    End Sub

    ''' <summary>
    ''' Returns an empty string once Dispose has released the buffer.
    ''' </summary>
    Function GetLogList() As String
        If (_logs Is Nothing) Then
            Return ""
        Else
            Return _logs.ToString
        End If
    End Function

    Function GetSearchLogList() As String
        If (_searchLogs Is Nothing) Then
            Return ""
        Else
            Return _searchLogs.ToString
        End If
    End Function


    ''' <summary>
    ''' When True, IsReachSearchMessageLimit returns False at any count, so the search buffer has no
    ''' cap.
    ''' </summary>
    Public IsUnlimited As Boolean

    ''' <summary>
    ''' Every call to AppendMessageToWebFilterText is preceded by this check, and the counter goes
    ''' up inside that method. At a count of 299 the check passes and one more row takes the count
    ''' to 300; after that every check returns True, so at most 300 rows are built.
    ''' </summary>
    Function IsReachSearchMessageLimit() As Boolean
        If IsUnlimited = True Then Return False

        If _searchMessageCount >= 300 Then Return True Else Return False
    End Function

    ReadOnly Property FirstMessageID
        Get
            Return _firstMessageID
        End Get
    End Property

    ''' <summary>
    ''' Entry point for one date range. It fetches rows through OMLOGDB and hands them to
    ''' ChatLogList, which renders into _logs when searchText is empty and into _searchLogs
    ''' otherwise. Any exception is logged and the call returns without rethrowing.
    ''' </summary>
    Public Sub AppendLogforDate(tableName As String, startDate As Date, endDate As Date, Optional userID As Integer = 0, Optional showChat As Boolean = True, Optional showGroupChat As Boolean = False, Optional searchText As String = "", Optional chatRoomKey As String = "", Optional isFileSearch As Boolean = False, Optional isAnnouncementSearch As Boolean = False, Optional isGroupChatSearch As Boolean = False, Optional msgType As String = "", Optional isStarSearch As Boolean = False, Optional isMediaOnly As Boolean = False, Optional isLinkOnly As Boolean = False, Optional isFileOnly As Boolean = False, Optional isStarOnly As Boolean = False, Optional isVideoOnly As Boolean = False)
        Dim LogHTML As String = String.Empty
        Dim LogGroupHTML As String = String.Empty
        Try
            If showChat Then
                Dim loglst As List(Of UserViewLog)
                Dim selectedLUser As LUser = Nothing
                ' Only a positive userID is looked up. A zero or negative ID leaves the query
                ' unrestricted by user.
                If userID > 0 Then
                    selectedLUser = UserCollection.GetUser(userID)
                End If
                Dim strUsername As String = String.Empty
                If selectedLUser IsNot Nothing Then
                    strUsername = selectedLUser.Name
                    ' When the selected user is the signed-in client user, the name and ID filters
                    ' are dropped and the direction is swapped. For example "S" becomes "R", while
                    ' "R" or an empty msgType becomes "S".
                    If userID = ExClient.Client().UserId Then
                        If msgType = "S" Then
                            msgType = "R"
                        Else
                            msgType = "S"
                        End If
                        strUsername = String.Empty
                        userID = 0
                    End If
                End If

                ' An empty room key queries announcement and user logs. A room key queries that
                ' room instead: the announcement flag is forced to False, and the link, media and
                ' file-only filters are not passed on.
                If chatRoomKey.Equals("") Then
                    loglst = OMLOGDB.GetLogAnnforDate(tableName, startDate, endDate, searchText, userID, strUsername, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType, isStarSearch, isLinkOnly, isMediaOnly, isFileOnly, isStarOnly, isVideoOnly)
                Else
                    loglst = OMLOGDB.GetLogRoomforDate(tableName, startDate, endDate, searchText, chatRoomKey, isFileSearch, False, isGroupChatSearch, msgType, isStarSearch, isStarOnly, isVideoOnly)
                End If
                ' Forces the first message rendered from this batch to open a new block.
                _startChat = True
                If loglst IsNot Nothing Then
                    If loglst.Count > 0 Then
                        ' Without search text the batch goes to the normal view. isLoadFile is
                        ' True only when both isLinkOnly and isFileSearch are set; it reaches
                        ' ChatLogList as isall, which turns off its file-only filter.
                        If String.IsNullOrEmpty(searchText) Then
                            Dim isLoadFile As Boolean = False
                            If isLinkOnly = True Then
                                If isFileSearch = True Then
                                    isLoadFile = True
                                End If
                            End If

                            ChatLogList(loglst, False, True, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType, isLoadFile)
                        Else
                            ' With search text nothing is rendered once the 300-row cap is
                            ' reached; otherwise ChatLogList runs in search mode.
                            If IsReachSearchMessageLimit() = True Then Return
                            ChatLogList(loglst, True, True, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType)
                        End If
                    End If
                    ' Empties the fetched list after rendering.
                    loglst.Clear()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub AppendMessageToWebFilterText(toName As String, cdatee As String, fromName As String, msg As String, msgId As String, userId As String, shortDate As String, Optional replyMessageID As String = "", Optional isGroupChat As Boolean = False, Optional isChatRoom As Boolean = False, Optional gcKey As String = "")
        Try
            ' The counter goes up before any markup is built, so a row that fails later still
            ' counts toward the limit and its number is not reused.
            _searchMessageCount += 1

            _frmviewlog.AddRowcount()
            ' Emoji symbols are replaced with image markup, so msg is inserted into the row below
            ' without HTML encoding.
            msg = ReplaceEmojiSymbolToImage(msg)


            ' Counts whole calendar days between the message date and today. A message from late
            ' yesterday read just after midnight gives 1 and shows "Yesterday". A message from
            ' today gives 0 and shows an invariant "hh:mm tt" time such as "03:05 PM". Any other
            ' value, including a negative one for a future date, uses the current culture's short
            ' date pattern.
            Dim daysdiff As Integer = DateDiff(DateInterval.Day, ToDateTime(cdatee).Date, Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Select Case daysdiff
                Case 0
                    cdatee = ToDateTime(cdatee).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)
                Case 1
                    cdatee = "Yesterday"
                Case Else
                    cdatee = ToDateTime(cdatee).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString, Globalization.CultureInfo.InvariantCulture)
            End Select

            ' For a reply, the body is replaced by the markup that GetChildReplyMessage returns
            ' for it.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                msg = HtmlHelper.GetChildReplyMessage(msg, "")
            End If

            Dim message As New StringBuilder()
            ' The message ID and sender name are HTML-encoded. The time text and body are inserted
            ' as they are. The onclick handler passes the row's id, which is the message ID, to
            ' the page's showlog script.
            message.AppendFormat("<div Class='message-row' id='{0}' onclick='javascript:showlog(this,this.id)'>", System.Net.WebUtility.HtmlEncode(msgId))
            message.Append("<div class='message-container'>")
            message.Append("<div Class='message-header'>")
            message.AppendFormat("<span Class='message-data-name'>{0}</span>", System.Net.WebUtility.HtmlEncode(fromName))
            message.AppendFormat("<span Class='message-data-time'>{0}</span>", cdatee)
            message.Append("</div>")
            message.AppendFormat("<div Class='msg_body'>{0}</div>", msg)
            message.Append("</div>")

            message.Append("<div class='photo-container'>")
            ' rowid is the running search counter, uid is the user ID string (or the room key for
            ' chat room rows), and dt is the message date as yyyy-MM-dd.
            message.AppendFormat("<div Class='userphoto' dt='{2}' uid='{1}' rowid='{0}'>", _searchMessageCount, System.Net.WebUtility.HtmlEncode(userId), System.Net.WebUtility.HtmlEncode(shortDate))
            ' Chat room rows start with the built-in hash icon and switch to the room's small
            ' photo when RoomProfileHelper reports that it exists.
            If isChatRoom Then
                Dim chatRoomPhotoHtml = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", "", "middle")

                Dim chatRoomPhoto = OMDB.GetChatRoomPhoto(gcKey)
                If RoomProfileHelper.ProfileExists(chatRoomPhoto) Then
                    chatRoomPhotoHtml = HtmlHelper.GetChatRoomImage(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, chatRoomPhoto))
                End If
                message.Append(chatRoomPhotoHtml)

            ElseIf isGroupChat Then
                ' Group chat rows start with the built-in group icon. When the group's subject
                ' record names a file that exists under TEMP_PATH, that file is embedded instead,
                ' starting from 24 by 24 and passing both sizes to GetAvgSize first.
                Dim log As UserLog = OMLOGDB.GetGroupChatSubject(gcKey)
                Dim groupChatProfilePhotoHtml = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "middle")
                If log IsNot Nothing AndAlso Not String.IsNullOrEmpty(log.FileName) Then
                    Dim groupChatProfilePhotoPath = IO.Path.Combine(TEMP_PATH, log.FileName)
                    If IO.File.Exists(groupChatProfilePhotoPath) Then
                        Dim widthPhoto As Short = 24
                        Dim heightPhoto As Short = 24
                        ImageHelper.GetAvgSize(groupChatProfilePhotoPath, widthPhoto, heightPhoto)
                        groupChatProfilePhotoHtml = HtmlHelper.EmbedImageToHtmlImage(groupChatProfilePhotoPath, "", "middle", "", widthPhoto, heightPhoto)
                    End If
                End If

                message.Append(groupChatProfilePhotoHtml)
            Else
                'Single Chat
                If toName.Equals(UserServices.GetCurrentUser.Name) Then
                    ' A message addressed to the signed-in user shows the sender's photo; any
                    ' other single-chat message shows the recipient's photo.
                    message.Append(HtmlHelper.GetUserImage(UserCollection.GetUserByName(fromName)))
                Else
                    ' When there is no recipient name, the name of the user found by userId is
                    ' used. If that lookup also finds nothing, no photo is added.
                    If String.IsNullOrEmpty(toName.Trim) Then
                        'toname is empty for some reason like control message.
                        Dim u = UserCollection.GetUser(userId)
                        If u IsNot Nothing Then
                            toName = u.Name
                        End If
                    End If

                    If Not String.IsNullOrEmpty(toName) Then
                        message.Append(HtmlHelper.GetUserImage(UserCollection.GetUserByName(toName)))
                    End If


                End If
            End If
            ' Closes, in order, the userphoto div, the photo container and the message row opened
            ' above.
            message.Append("</div>")
            message.Append("</div>")
            message.Append("</div>")

            ' Prepended, so the newest appended row ends up first in the search buffer.
            AppendSearchChatLog(message.ToString)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Inserting at index 0 reverses the order of arrival: appending row A and then row B leaves
    ''' the buffer as B followed by A.
    ''' </summary>
    Private Sub AppendSearchChatLog(msg As String)
        _searchLogs.Insert(0, msg)
    End Sub

    ''' <summary>
    ''' Main renderer for a batch of log entries. With search False it writes date headers, group
    ''' chat sections and single-chat blocks into _logs; with search True it writes flat rows into
    ''' _searchLogs. The flag parameters filter entries, and isall turns off only the file filter.
    ''' </summary>
    Sub ChatLogList(userloglst As List(Of UserViewLog), Optional search As Boolean = False, Optional adddate As Boolean = True, Optional fileclick As Boolean = False, Optional announcementclick As Boolean = False, Optional gcclick As Boolean = False, Optional msgtype As String = "", Optional isall As Boolean = False)
        Dim FileHtml As String = String.Empty
        Try
            ' An empty or missing list returns before any state changes.
            If userloglst Is Nothing OrElse userloglst.Count = 0 Then Exit Sub
            _startChat = True
            ' Resetting _prevDate to 1900 makes the first entry of the batch write a date header.
            ClearPrevData()
            Dim Grouploglst As List(Of UserViewLog)
            ' In search mode the main list keeps the order it was given and only group entries are
            ' sorted, by key. Otherwise the main list is sorted by date descending and then by
            ' UserID, and group entries by key and then by time.
            If search Then
                Grouploglst = (From g As UserViewLog In userloglst
                         Where g.IsGroupChat
                         Order By g.GroupChatKey).ToList
            Else
                userloglst = (From log As UserViewLog In userloglst
                         Order By log.CreatedDateOnly Descending, log.UserID).ToList
                Grouploglst = (From g As UserViewLog In userloglst
                            Where g.IsGroupChat
                            Order By g.GroupChatKey, g.CreatedTime).ToList
            End If

            ' Each entry has its own Try, so one bad record is logged and skipped without stopping
            ' the batch.
            For Each Log As UserViewLog In userloglst
                Try
                    _firstMessageID = Log.MessageID
                    OMLOGDB.ReplaceUserLogNullValues(Log)
                    ' The file filter applies only when isall is False. The announcement, group
                    ' chat and direction filters below always apply when requested. An empty
                    ' msgtype lets both directions through.
                    If Not isall Then
                        If fileclick Then
                            If Log.IsFile = False Then
                                Continue For
                            End If
                        End If
                    End If

                    If announcementclick Then
                        If Log.IsAnnouncement = False Then
                            Continue For
                        End If
                    End If

                    If gcclick Then
                        If Log.IsGroupChat = False Then
                            Continue For
                        End If
                    End If


                    If msgtype.Equals("R") Then
                        If Not Log.Type.Equals("R") Then
                            Continue For
                        End If
                    End If
                    If msgtype.Equals("S") Then
                        If Not Log.Type.Equals("S") Then
                            Continue For
                        End If
                    End If


                    Dim CDateTime As DateTime = ToDateTime(Log.CreatedTime)
                    ' A new calendar day, or the 1900 reset value, resets the sender, forces a new
                    ' block and, outside search, writes the day header. The day is detected only
                    ' at entries that passed the filters above.
                    If _prevDate.Date <> CDateTime.Date OrElse _prevDate.Year = 1900 Then
                        _prevName = String.Empty
                        _startChat = True
                        If Not search Then
                            AppendChatLog(ICHAT_DESIGN.GetViewLogDateHeaderBox(CDateTime))
                        End If
                        ' All group entries for that day are rendered once, at the first entry of
                        ' the day, and the state they leave behind is reset afterwards. The
                        ' announcement filter suppresses them, and in search mode reaching the cap
                        ' ends the whole method.
                        If Grouploglst IsNot Nothing AndAlso Grouploglst.Count > 0 Then
                            Dim groupChatlogs As List(Of UserViewLog) = Grouploglst.Where(Function(m) ToDateTime(m.CreatedTime).Date = CDateTime.Date).ToList
                            If groupChatlogs IsNot Nothing AndAlso groupChatlogs.Count > 0 Then
                                If Not search Then
                                    If Not announcementclick Then
                                        GroupLogList(groupChatlogs, fileClick:=fileclick)
                                        _prevName = String.Empty
                                        _startChat = True
                                    End If
                                Else
                                    If Not announcementclick Then
                                        If IsReachSearchMessageLimit() = True Then Return
                                        GroupLogListforsearchtext(groupChatlogs)
                                        _prevName = String.Empty
                                        _startChat = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Group chat entries stay in the main list only so their dates can trigger the
                    ' day logic above; their content was already rendered through Grouploglst.
                    If Log.IsGroupChat Then Continue For

                    ' A null or False voice-call flag becomes False, so later code can test it as
                    ' a plain Boolean.
                    If Log.IsVoiceCall IsNot Nothing AndAlso Log.IsVoiceCall = True Then
                        'Voice call message
                    Else
                        Log.IsVoiceCall = False
                    End If

                    If Log.IsHtml Is Nothing Then
                        Log.IsHtml = False
                    End If

                    If Log.IsChatRoom Is Nothing Then Log.IsChatRoom = False

                    ' Edited file entries are skipped. Null text fields become empty. A missing
                    ' file name is extracted from the message text by RegexHelper. A missing mode
                    ' defaults to "file received" for type "R" and to "file sent" for any other
                    ' type.
                    If Log.IsFile Then
                        If Log.IsEdit Then
                            Continue For
                        End If
                        If Log.FileMode Is Nothing Then Log.FileMode = String.Empty
                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileDescription Is Nothing Then Log.FileDescription = String.Empty

                        If String.IsNullOrEmpty(Log.FileName) AndAlso Not String.IsNullOrEmpty(Log.Message) Then
                            Log.FileName = RegexHelper.FileName(Log.Message)
                        End If

                        If String.IsNullOrEmpty(Log.FileMode) Then
                            If Log.Type = "R" Then
                                Log.FileMode = "file received"
                            Else
                                Log.FileMode = "file sent"
                            End If
                        End If

                        ' FileMode cannot be Nothing here because of the defaults set just above,
                        ' so every file entry that reaches this point is rendered.
                        If Log.FileMode IsNot Nothing Then
                            If Log.ImageWidth Is Nothing Then
                                Log.ImageWidth = 0
                            End If
                            If Log.ImageHeight Is Nothing Then
                                Log.ImageHeight = 0
                            End If

                            'this is the key of the user who own the chatlog. if p2p chat, it display currently logged name/name of other party.
                            Dim userkey As String = ToUserKey(Log.UserID)

                            If _isCentralLog AndAlso _currentUserId > 0 AndAlso Log.Type = "S" Then
                                'if user is central logger then we are showing the sent message from the agent account
                                userkey = ToUserKey(_currentUserId)
                            End If
                            FileHtml = GetFileLogHtml(userkey, CDateTime, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.MessageID, False, Log.ImageWidth, Log.ImageHeight, 0, Log.Type)
                            ' Search rows for files show the text "[File: name - size]" instead of
                            ' file markup.
                            If search Then
                                If IsReachSearchMessageLimit() = True Then Return
                                AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName, "[File: " & Log.FileName & " - " & Log.FileSize & "]", Log.MessageID, CStr(Log.UserID), CDateTime.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                            Else
                                AppendChatLog(CDateTime, Log.UserID, Log.Type, Log.ToName, Log.FromName, Log.Message, FileHtml, Log.IsUnread, Log.IsEdit, Log.IsAnnouncement, Log.IsMail, Log.FilesAttached, Log.Subject, Log.CCname, Log.ToName, Log.MessageID, search, isDelivered:=Log.IsDelivered, isServerDelivered:=Log.IsServerDelivered, isVoiceCall:=Log.IsVoiceCall, msgFormat:=Log.MsgFormat, fileDescription:=Log.FileDescription, isHtml:=Log.IsHtml)
                            End If
                        End If
                    Else

                        ' For search rows, CRLF pairs become spaces and HTML tags are removed
                        ' before the text is added.
                        If search Then
                            If IsReachSearchMessageLimit() = True Then Return
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName, RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbCrLf, " ")), Log.MessageID, CStr(Log.UserID), CDateTime.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        Else
                            AppendChatLog(CDateTime, Log.UserID, Log.Type, Log.ToName, Log.FromName, Log.Message, "", Log.IsUnread, Log.IsEdit, Log.IsAnnouncement, Log.IsMail, Log.FilesAttached, Log.Subject, Log.CCname, Log.ToName, Log.MessageID, search, Log.IsApiNotify, Log.ApiColor, Log.ApiTitle, Log.IsDelivered, Log.IsServerDelivered, Log.IsVoiceCall, Log.MsgFormat, Log.ReplyMessageID, Log.Files_Attached_Path, Log.FileDescription, Log.IsHtml)
                        End If
                    End If

                    ' A voice-call entry clears the previous sender, so the next message is never
                    ' treated as a continuation of it.
                    If Log.IsVoiceCall Then
                        _prevName = String.Empty
                    Else
                        _prevName = Log.FromName
                    End If
                    ' Feeds both the day-change test of the next entry and IsLastUser.
                    _prevDate = CDateTime
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one day's group and chat room entries to the search buffer. It checks the 300-row cap
    ''' before starting and again before every row.
    ''' </summary>
    Private Sub GroupLogListforsearchtext(gmsgLogLst As List(Of UserViewLog))
        Try
            Dim groupchatuserlst As List(Of GroupChatUser)
            Dim chknolog As Boolean = False

            _startChat = True
            ClearPrevData()

            If IsReachSearchMessageLimit() = True Then Return

            For Each Log As UserViewLog In gmsgLogLst
                Try

                    ' A change of group key marks a new conversation, so the next block starts
                    ' fresh.
                    If Not _prevGroupchatKey.Equals(Log.GroupChatKey) Then
                        _startChat = True
                        Dim gchatuserhtml As String = String.Empty
                        groupchatuserlst = OMLOGDB.GetGroupChatUsers(Log.GroupChatKey)
                        If groupchatuserlst IsNot Nothing Then
                            String.Join(",", (From u As GroupChatUser In groupchatuserlst Select u.DisplayName).ToArray)
                        End If
                    End If

                    _prevGroupchatKey = Log.GroupChatKey
                    ' Set as soon as one entry gets past the key check. The cleanup after the loop
                    ' runs only when no entry did.
                    chknolog = True
                    Dim CDateTime As DateTime = ToDateTime(Log.CreatedTime)
                    ' A file entry counts as such only when it has a file name. Edited entries,
                    ' entries with a null FileMode, and entries whose message text starts with a
                    ' number above 1 are skipped. Val turns "3" into 3, so that entry is skipped,
                    ' while "1" or non-numeric text (Val gives 0) is kept.
                    If Log.IsFile AndAlso Not String.IsNullOrEmpty(Log.FileName) Then
                        'This is file message
                        If Log.IsEdit Then
                            Continue For
                        End If

                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileMode IsNot Nothing Then

                            If Not String.IsNullOrEmpty(Log.Message) Then
                                If Val(Log.Message) > 1 Then
                                    Continue For
                                End If
                            End If

                            If Log.ImageWidth Is Nothing Then
                                Log.ImageWidth = 0
                            End If
                            If Log.ImageHeight Is Nothing Then
                                Log.ImageHeight = 0
                            End If


                            GetFileLogHtml(Log.GroupChatKey, CDateTime, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.GroupChatKey, True, Log.ImageWidth, Log.ImageHeight, 0, Log.Type)
                            If IsReachSearchMessageLimit() = True Then Return
                            ' Every row's dt attribute uses the date of the list's first entry,
                            ' which matches when, as ChatLogList passes it, the list covers one
                            ' day.
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName, RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbCrLf, " ")), Log.MessageID, CStr(Log.UserID), ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        End If

                    Else
                        If IsReachSearchMessageLimit() = True Then Return
                        ' For chat room entries the room key, not the user ID, is passed as
                        ' userId, so the row's uid holds the room key.
                        If Log.IsChatRoom = True Then
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName, RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbCrLf, " ")), Log.MessageID, Log.GroupChatKey, ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        Else
                            AppendMessageToWebFilterText(Log.ToName, Log.CreatedTime, Log.FromName, RegexHelper.RemoveHTMLTag(Log.Message.Replace(vbCrLf, " ")), Log.MessageID, CStr(Log.UserID), ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Log.ReplyMessageID, Log.IsGroupChat, Log.IsChatRoom, Log.GroupChatKey)
                        End If
                    End If

                    _prevName = Log.FromName
                    _prevDate = CDateTime

                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
            If chknolog = False Then
                ' Rebuilds _logs with exact-text removal of the Today, Yesterday and dated header
                ' markup for the first entry's date. Any header that differs by even one character
                ' from these strings stays in place.
                Dim logstrstr As String = _logs.ToString
                'Only show the last group chat log record date in pri slot
                logstrstr = logstrstr.Replace("<div class='sep'></div><div class=""todaydatebox""> <span class=""todaydatefont"">Today</span></div></div>", "")
                logstrstr = logstrstr.Replace("<div class=""yesterdaydatebox""> <span class=""todaydatefont"">Yesterday</span></div></div>", "")
                logstrstr = logstrstr.Replace("<div class=""logdateorange"">" & ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "</div><div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" & ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("dd", Globalization.CultureInfo.InvariantCulture) & "<br></span><span class=""monthfont"">" & ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("MMM", Globalization.CultureInfo.InvariantCulture) & "</span></div></div></div><div class='sep'></div>", "")
                _logs = New StringBuilder()
                _logs.Append(logstrstr)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one day's group and chat room entries into the normal view. Each entry is rendered
    ''' through AppendGroupChatLog, with participant names, the subject and the group photo worked
    ''' out once per conversation.
    ''' </summary>
    Private Sub GroupLogList(gmsgLogLst As List(Of UserViewLog), Optional fileClick As Boolean = False)

        Dim subject As String
        Dim filename As String
        Dim ToName As String
        Try
            Dim groupchatuserlst As List(Of GroupChatUser)
            Dim filehtml As String


            _startChat = True
            ClearPrevData()
            ' The header to append and the header to look for are two different design strings.
            ' The day header is appended only when the search-style header for that date is not
            ' found anywhere in _logs.
            Dim datetitle = Modcommon.ICHAT_DESIGN.GetViewLogDateHeaderBox(ToDateTime(gmsgLogLst.Item(0).CreatedTime))

            Dim datehtml As String = Modcommon.ICHAT_DESIGN.GetViewLogSearchDateHeaderBox(ToDateTime(gmsgLogLst.Item(0).CreatedTime))
            If Not CheckChatLog(datehtml) Then
                AppendChatLog(datetitle)
            End If

            For Each Log As UserViewLog In gmsgLogLst

                Try
                    ' With fileClick set, only file entries are rendered.
                    If fileClick Then
                        If Log.IsFile = False Then
                            Continue For
                        End If
                    End If
                    If Log.IsGroupchatSubject Is Nothing Then
                        Log.IsGroupchatSubject = False
                    End If
                    Dim CDateTime As DateTime = ToDateTime(Log.CreatedTime)

                    ' The header data is rebuilt when the key changes or when the two-digit day of
                    ' the list's first entry changes. Only the day number is compared, not the
                    ' month or year. Otherwise ToName, subject and filename keep the values set
                    ' for an earlier entry in this call.
                    If _prevGroupchatKey.Equals(Log.GroupChatKey) AndAlso _prevGroupchatdate.Equals(ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("dd", Globalization.CultureInfo.InvariantCulture)) Then
                        'nothing to do
                    Else
                        _startChat = True
                        ToName = String.Empty
                        subject = String.Empty
                        filename = String.Empty
                        _prevGroupchatKey = Log.GroupChatKey
                        _prevGroupchatdate = ToDateTime(gmsgLogLst.Item(0).CreatedTime).ToString("dd", Globalization.CultureInfo.InvariantCulture)

                        ' Chat room headers show the room name. Any failure in the lookup is
                        ' ignored and leaves the name empty.
                        If Log.IsChatRoom Then
                            Try
                                Dim chatRoom = OMDB.GetChatRoom(Log.GroupChatKey)
                                If chatRoom IsNot Nothing Then
                                    ToName = chatRoom.ChatRoomName
                                End If
                            Catch ex As Exception
                            End Try
                        Else
                            ' Group headers list member display names joined by ", ". If the
                            ' member list is empty, they list the distinct non-empty sender names
                            ' of this day's entries for the key. If the member list is Nothing,
                            ' the name stays empty.
                            groupchatuserlst = OMLOGDB.GetGroupChatUsers(Log.GroupChatKey)
                            If groupchatuserlst IsNot Nothing Then
                                If groupchatuserlst.Count > 0 Then
                                    ToName = String.Join(", ", (From u As GroupChatUser In groupchatuserlst Select u.DisplayName).ToArray)
                                Else
                                    ToName = String.Join(", ", (From g As UserViewLog In gmsgLogLst Where g.GroupChatKey = Log.GroupChatKey AndAlso Not String.IsNullOrEmpty(g.FromName) Select g.FromName).Distinct.ToArray)
                                End If
                            End If

                            ' The first subject entry of the group supplies both the header photo
                            ' file name and the subject text. The text is wrapped in a subject
                            ' div, with newlines turned into BR and URLs converted.
                            Dim groupChatSubjectLog As UserLog = (From g As UserViewLog In gmsgLogLst Where g.GroupChatKey = Log.GroupChatKey AndAlso g.IsGroupchatSubject).FirstOrDefault
                            If groupChatSubjectLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(groupChatSubjectLog.Message) Then
                                filename = groupChatSubjectLog.FileName
                                subject = String.Format("<div class='subject'>{0}</div>", groupChatSubjectLog.Message)
                                subject = StringHelper.ReplaceNewlineToBR(subject)
                                subject = Pathing.ConvertUrl(subject)
                            End If
                        End If
                    End If

                    If Log.IsHtml Is Nothing Then
                        Log.IsHtml = False
                    End If
                    If Log.IsVoiceCall Is Nothing Then
                        Log.IsVoiceCall = False
                    End If

                    ' Subject entries feed the header only and are never rendered as messages.
                    If Log.IsGroupchatSubject Then
                        Continue For
                    End If
                    If Log.IsChatRoom Is Nothing Then Log.IsChatRoom = False
                    If Log.IsRightsideNotify Is Nothing Then Log.IsRightsideNotify = False
                    If Log.IsPluginFile Is Nothing Then Log.IsPluginFile = False
                    ' File entries get the same normalisation as in ChatLogList, but the markup is
                    ' keyed by the group key with isGroupFile set.
                    If Log.IsFile IsNot Nothing AndAlso Log.IsFile = True Then
                        'This is file message
                        If Log.IsEdit Then
                            Continue For
                        End If
                        If Log.FileMode Is Nothing Then Log.FileMode = String.Empty
                        If Log.FilePath Is Nothing Then Log.FilePath = String.Empty
                        If Log.FileDescription Is Nothing Then Log.FileDescription = String.Empty


                        If String.IsNullOrEmpty(Log.FileName) AndAlso Not String.IsNullOrEmpty(Log.Message) Then
                            Log.FileName = RegexHelper.FileName(Log.Message)
                        End If

                        If String.IsNullOrEmpty(Log.FileMode) Then
                            If Log.Type = "R" Then
                                Log.FileMode = "file received"
                            Else
                                Log.FileMode = "file sent"
                            End If
                        End If

                        If Log.FileMode IsNot Nothing Then
                            If Log.ImageWidth Is Nothing Then
                                Log.ImageWidth = 0
                            End If
                            If Log.ImageHeight Is Nothing Then
                                Log.ImageHeight = 0
                            End If
                            filehtml = GetFileLogHtml(Log.GroupChatKey, CDateTime, Log.FileName, Log.FilePath, Log.FileMode, Log.FromName, Log.MessageID, True, Log.ImageWidth, Log.ImageHeight, 0, Log.Type)
                            AppendGroupChatLog(Log.GroupChatKey, CDateTime, Log.FromName, Log.Message, ToName, filehtml, Log.IsEdit, Log.MessageID, False, Log.IsChatRoom, False, "", "", Log.IsUnread, Log.Type, subject, filename, msgformat:=Log.MsgFormat, fileDescription:=Log.FileDescription, isHtml:=Log.IsHtml, isServerDelivered:=Log.IsServerDelivered)
                        End If
                    Else
                        ' Edited text entries with an empty message are skipped.
                        If Log.IsEdit AndAlso String.IsNullOrEmpty(Log.Message) Then
                            'sometimes it is empty message (replace by rights archive message)
                            Continue For
                        End If

                        AppendGroupChatLog(Log.GroupChatKey, CDateTime, Log.FromName, Log.Message, ToName, "", Log.IsEdit, Log.MessageID, False, Log.IsChatRoom, Log.IsApiNotify, Log.ApiColor, Log.ApiTitle, Log.IsUnread, Log.Type, subject, filename, isRightSideNotify:=Log.IsRightsideNotify, isVoiceCall:=Log.IsVoiceCall, isPluginFile:=Log.IsPluginFile, msgformat:=Log.MsgFormat, replyMessageID:=Log.ReplyMessageID, isHtml:=Log.IsHtml, isServerDelivered:=Log.IsServerDelivered)
                    End If
                    _prevName = Log.FromName
                    _prevDate = CDateTime
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks BrowserHelper for a colour only the first time a display name is seen. An unknown name
    ''' is looked up with user ID 0, and users who share a display name share one colour.
    ''' </summary>
    Private Sub AddUserColor(name As String)
        Try
            If Not Gcolor.ContainsKey(name) Then
                Dim u = UserCollection.GetUserByName(name)
                Dim UserID As Long = Nothing
                If (u IsNot Nothing) Then UserID = u.UserId
                Gcolor.Add(name, BrowserHelper.GetUserColor(UserID, name))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one group or chat room message into _logs. When _startChat is set it first writes
    ''' the conversation header with the photo, participant names and subject. It then chooses
    ''' between API notification, right-side notice, voice call and normal message output.
    ''' </summary>
    Private Sub AppendGroupChatLog(gchatKey As String, chattime As DateTime, FromName As String, msg As String, gusers As String, filehtml As String, isedit As Boolean, msgid As String, Optional searchtext As Boolean = False, Optional ischatroom As Boolean = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isUnread As Boolean? = False, Optional messateType As String = "", Optional subject As String = "", Optional filename As String = "", Optional isRightSideNotify As Boolean = False, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileDescription As String = "", Optional isHtml As Boolean = False, Optional isServerDelivered As Boolean = False)
        Dim finalmsg As String
        Dim editbullet As String = String.Empty
        Dim filebullet As String = String.Empty
        Dim applycolor As Boolean
        Dim ReplyHTML As String = String.Empty
        Dim replyChildHTML As String = String.Empty
        Dim replyJson As JsonMessage

        Try
            ' Drops cached culture data so later culture-based formatting uses current settings.
            Globalization.CultureInfo.CurrentCulture.ClearCachedData()

            If isUnread Is Nothing Then
                isUnread = False
            End If
            ' The status icon defaults to "server-delivered". It becomes "non-delivered" only for
            ' an unread sent message that the server has not delivered, and an edit overrides
            ' both.
            Dim statusimage = HtmlHelper.GetBulletImage("", "server-delivered")
            If Not isServerDelivered AndAlso isUnread AndAlso messateType.Equals("S") Then
                statusimage = HtmlHelper.GetBulletImage("", "non-delivered")
            End If
            If isApiNotify Is Nothing Then
                isApiNotify = False
            End If

            If isedit Then
                statusimage = HtmlHelper.GetBulletImage("", "edit")
                editbullet = " edit_bullet"
            End If

            ' A message counts as a continuation when no new block is pending and the sender and
            ' the "hh:mm tt" time match the previous message. The same sender at 10:15 AM twice
            ' gives True; 10:15 AM then 10:16 AM gives False.
            Dim isLastUser As Boolean = Me.IsLastUser(FromName, chattime.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture))

            If Not isLastUser Then
                AddUserColor(FromName)
            End If

            ' Opening a block switches the background and writes the header. Rooms use the room
            ' photo or the hash icon; groups use the group photo logic below.
            If _startChat Then
                _startChat = False
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If
                If ischatroom Then
                    Dim ChatRoomPhoto = OMDB.GetChatRoomPhoto(gchatKey)
                    If RoomProfileHelper.ProfileExists(ChatRoomPhoto) Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, HtmlHelper.GetChatRoomImage(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, ChatRoomPhoto)), gusers))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", "", "middle"), gusers))
                    End If
                Else
                    'Check group conversation pic
                    Dim groupProfilePhoto = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", "middle")
                    ' The subject's photo file in TEMP_PATH takes precedence. Without it, a plugin
                    ' group uses "<plugin>.png" from TEMP_PATH when that file exists, and the
                    ' plugin's tab info then replaces the header text with "tab - header".
                    If Not String.IsNullOrEmpty(filename) Then
                        Dim groupProfilePhotoPath = IO.Path.Combine(TEMP_PATH, filename)
                        If IO.File.Exists(groupProfilePhotoPath) Then
                            groupProfilePhoto = ImageHandler.GetProfileImagePath(groupProfilePhotoPath, 24, 24)
                        End If
                    ElseIf PluginServices.IsPluginGroupChat(gchatKey) Then
                        Dim pluginName = PluginServices.GetPluginNameFromKey(gchatKey)
                        Dim pluginGroupPhotoPath = IO.Path.Combine(TEMP_PATH, $"{pluginName}.png")
                        If IO.File.Exists(pluginGroupPhotoPath) Then
                            groupProfilePhoto = ImageHandler.GetProfileImagePath(pluginGroupPhotoPath, 24, 24)

                            Dim tabInfo = PluginServices.GetPluginTabInfo(pluginName, gchatKey, False)
                            If tabInfo IsNot Nothing Then
                                gusers = $"{tabInfo.ChatTabName} - {tabInfo.ChatHeader}"
                            End If
                        End If
                    End If

                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatDisplayname(_clrbk, groupProfilePhoto, gusers))
                    If Not String.IsNullOrEmpty(subject) Then
                        AppendChatLog($"<div id='{_clrbk}'>{subject}</div>")
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(replyMessageID) Then
                ' If replyJson is set after this call, its Message replaces the body. The reply ID
                ' "1" moves the returned markup into the child-reply slot.
                ReplyHTML = HtmlHelper.GetReplyMessage(Nothing, replyJson, msg, 0, gchatKey, replyMessageID, Me.Gcolor, IIf(_clrbk = "greybk", "white", ""), Nothing, Me, "", "", msgid)
                If replyMessageID = "1" Then
                    replyChildHTML = ReplyHTML
                    ReplyHTML = String.Empty
                End If
                If replyJson IsNot Nothing Then
                    msg = replyJson.Message
                End If
            End If

            ' Text pipeline. API notices get URL conversion and everything else gets ampersand
            ' handling. Plugin files become plugin markup. Other messages get emoji images (not
            ' for API notices) and newline-to-BR (not for voice calls).
            If String.IsNullOrEmpty(filehtml) Then
                If isApiNotify Then
                    msg = Pathing.ConvertUrl(msg)
                Else
                    msg = StringHelper.ReplaceAMP(msg)
                End If
                If isPluginFile Then
                    finalmsg = HtmlHelper.GetPluginFileHTML(msg, False)
                Else
                    If Not isVoiceCall Then
                        If Not isApiNotify Then
                            msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                        End If
                        finalmsg = StringHelper.ReplaceNewlineToBR(msg)
                    Else
                        finalmsg = msg
                    End If
                End If

                'add bold itallic etc
                If Not isApiNotify AndAlso Not isPluginFile Then
                    If Not isVoiceCall Then
                        finalmsg = StringHelper.ReplacePREToEmpty(finalmsg)

                        'dont apply for html text
                        Dim fontSize As String = "10"

                        finalmsg = StringHelper.ReplaceToPRE(finalmsg, ApplyTextStyle(msgformat, fontSize, applycolor), applycolor)
                        finalmsg = StringHelper.ReplaceRegisteredSign(finalmsg)
                    End If
                End If


            Else
                ' File markup is used as it is and marked with the filebullet class.
                finalmsg = filehtml
                filebullet = " filebullet"
            End If

            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                AppendChatLog($"<div id='{_clrbk}'>{ApiNotification.GetNotificationMessage(apiTitle, chattime, finalmsg, apiColor, $"c_{msgid}", True, msgid)}</div>")
            ElseIf isRightSideNotify Then
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogGroupchatRightSideMessage(_clrbk, msg, FromName, chattime))
            ElseIf isVoiceCall Then
                AppendChatLog(ICHAT_DESIGN.GetViewLogVoice(_clrbk, finalmsg, chattime))
            Else
                ' Whether the message is starred is looked up by message ID for every normal
                ' message.
                Dim isMsgStarred As Boolean = False
                isMsgStarred = StarredMessagesHelper.CheckMessageExists(msgid)
                AppendChatLog(ICHAT_DESIGN.GetViewLogGroupchatMessage(_clrbk, isLastUser, FromName, chattime, Gcolor, editbullet, filebullet, statusimage, msgid, finalmsg, ReplyHTML, replyChildHTML, isMsgStarred, fileDescription))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A substring search over the whole view buffer, so its cost grows with the size of the log.
    ''' </summary>
    Private Function CheckChatLog(msg As String) As Boolean
        Return _logs.ToString.Contains(msg)
    End Function

    Private Sub AppendChatLog(msg As String)
        _logs.Append(msg)
    End Sub

    ''' <summary>
    ''' Parses "family|size|colour|flags". "Arial|12|#FF0000|BI", with the colour left unchanged by
    ''' the template conversion, gives "COLOR: #FF0000; FONT-FAMILY: Arial; FONT-SIZE: 12pt;
    ''' FONT-WEIGHT: bold; FONT-STYLE: italic;" and sets fontSize to "12". An empty or default
    ''' format returns Nothing.
    ''' </summary>
    Function ApplyTextStyle(ByVal textformat As String, ByRef fontSize As String, ByRef isRTLLanguage As Boolean) As String
        Dim finalstring As String

        If Not String.IsNullOrEmpty(textformat) AndAlso Not Modcommon.IsDefaultFontStyle(textformat) Then
            Dim spt As String() = textformat.Split("|"c)
            Dim i As Short = spt.Length
            Dim writingStyle As String
            ' The colour is added only when the format has at least three parts, and it is passed
            ' through the template's default-colour conversion first.
            If i > 2 Then
                spt(2) = OM.Common.Template.ConvertTemplateDefaultForeColor(spt(2))
                writingStyle = writingStyle & "COLOR: " & spt(2) & ";"
            End If
            writingStyle = writingStyle & " FONT-FAMILY: " & spt(0) & ";"
            If i > 1 Then
                writingStyle = writingStyle & " FONT-SIZE: " & spt(1) & "pt;"
                fontSize = spt(1)
            End If

            Try
                ' The flags part is searched case-sensitively for B, I, U and R. R sets
                ' isRTLLanguage to True and nothing here sets it back to False.
                If i > 3 Then
                    If spt(3).Contains("B") Then
                        writingStyle &= " FONT-WEIGHT: bold;"
                    End If
                    If spt(3).Contains("I") Then
                        writingStyle &= " FONT-STYLE: italic;"
                    End If
                    If spt(3).Contains("U") Then
                        writingStyle &= " TEXT-DECORATION: underline;"
                    End If
                    If spt(3).Contains("R") Then
                        isRTLLanguage = True
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            finalstring = writingStyle
        End If

        Return finalstring
    End Function

    ''' <summary>
    ''' Renders one single-chat, announcement or mail message into _logs. When needed it opens a
    ''' block whose header depends on the message kind, then appends the body with a delivery or
    ''' edit status icon.
    ''' </summary>
    Private Sub AppendChatLog(chattime As DateTime, UserID As Long, Type As String, ToName As String, FromName As String, msg As String, filehtml As String, isunread As Boolean, isedit As Boolean?, isannouncement As Boolean, ismail As Boolean, filesattach As String, subject As String, ccname As String, mailtoname As String, msgid As String, Optional searchtext As Boolean = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoiceCall As Boolean? = False, Optional msgFormat As String = "", Optional replyMessageID As String = "", Optional fileAttachedFullPath As String = "", Optional fileDescription As String = "", Optional isHtml As Boolean? = False)
        Dim finalmsg As String
        Dim xname As String
        Dim editbullet As String = String.Empty
        Dim filebullet As String = String.Empty
        Dim bottomsep As String = String.Empty
        Dim applycolor As Boolean
        Dim ReplyHTML As String = String.Empty
        Dim replyChildHTML As String = String.Empty
        Dim replyJson As JsonMessage

        Try
            Globalization.CultureInfo.CurrentCulture.ClearCachedData()

            ' Null flags become False, so the tests below work on plain Booleans.
            If isDelivered Is Nothing Then
                isDelivered = False
            End If
            If isServerDelivered Is Nothing Then
                isServerDelivered = False
            End If
            If isApiNotify Is Nothing Then
                isApiNotify = False
            End If
            ' The default icon is "read". An unread sent message shows "delivered",
            ' "server-delivered" or "non-delivered", checked in that order.
            Dim statusimage = HtmlHelper.GetBulletImage("", "read")
            If isedit Is Nothing Then
                isedit = False
            End If
            If isunread And Type.Equals("S") Then
                If isDelivered Then
                    statusimage = HtmlHelper.GetBulletImage("", "delivered")
                ElseIf isServerDelivered Then
                    statusimage = HtmlHelper.GetBulletImage("", "server-delivered")
                Else
                    statusimage = HtmlHelper.GetBulletImage("", "non-delivered")
                End If
            End If

            ' An edited message with an empty body returns before any output or state change.
            ' Otherwise the edit variant of the delivery icon is chosen the same way as above.
            If isedit Then
                If String.IsNullOrEmpty(msg) Then
                    Exit Sub
                End If
                statusimage = HtmlHelper.GetBulletImage("", "edit")
                If isunread And Type.Equals("S") Then
                    If isDelivered Then
                        statusimage = HtmlHelper.GetBulletImage("", "edit-delivered")
                    ElseIf isServerDelivered Then
                        statusimage = HtmlHelper.GetBulletImage("", "edit-server-delivered")
                    Else
                        statusimage = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                    End If
                End If
                editbullet = " edit_bullet"
            End If

            ' A change of sender ID, an announcement or a mail item forces a new block.
            ' AddUserColor runs first so that Gcolor(FromName) is filled for the lookup at the
            ' end.
            If Not _startChat AndAlso _prevUserId <> UserID Then
                _startChat = True
            End If
            AddUserColor(FromName)
            If isannouncement OrElse ismail Then
                _startChat = True
            End If

            Dim isLastUser As Boolean = Me.IsLastUser(FromName, chattime.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture))

            If _startChat Then
                _startChat = False
                _prevUserId = UserID
                If _clrbk = "whitebk" Then
                    _clrbk = "greybk"
                Else
                    _clrbk = "whitebk"
                End If
                ' The block title uses the recipient for sent messages and the sender otherwise.
                ' Announcements and mail have their own headers.
                If Type.Equals("S") Then
                    xname = ToName
                Else
                    xname = FromName
                End If
                If isannouncement = True Then
                    'Display in announcement box
                    Dim isnt As String = String.Empty
                    ' API announcements get a class "n_" plus apiColor, which defaults to
                    ' "n_success".
                    If isApiNotify Then
                        isnt = apiColor
                        If String.IsNullOrEmpty(isnt) Then isnt = "success"
                        isnt = $"n_{isnt}"

                    End If
                    If Type = "R" Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncementDisplayname(_clrbk, isnt, FromName, chattime, "R"))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncementDisplayname(_clrbk, isnt, mailtoname, chattime, "S"))
                    End If
                ElseIf ismail Then
                    If Type = "R" Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, FromName, chattime, "", Type))
                    ElseIf Not ccname.Trim.Equals("") Then
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, mailtoname, chattime, ccname, Type))
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMailDisplayname(_clrbk, mailtoname, chattime, "", Type))
                    End If
                Else
                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewlogDisplaynameHTML(_clrbk, UserID, xname))
                End If
            End If
            Try

                If Not String.IsNullOrEmpty(replyMessageID) Then
                    ' Reply handling matches AppendGroupChatLog, but with the user ID, the message
                    ' type and the attachment path passed instead of the group key and the colour
                    ' table.
                    ReplyHTML = HtmlHelper.GetReplyMessage(Nothing, replyJson, msg, UserID, "", replyMessageID, Nothing, IIf(_clrbk = "greybk", "white", ""), Nothing, Me, Type, fileAttachedFullPath, msgid)
                    If replyMessageID = "1" Then
                        replyChildHTML = ReplyHTML
                        ReplyHTML = String.Empty
                    End If
                    If replyJson IsNot Nothing Then
                        msg = replyJson.Message
                    End If
                End If

                ' Text bodies get URL conversion for API notices, or ampersand handling plus emoji
                ' images otherwise. Voice calls skip styling, and the right-to-left flag from
                ' ApplyTextStyle is not passed on here.
                If filehtml.Equals("") Then
                    If isApiNotify Then
                        msg = Pathing.ConvertUrl(msg)
                    Else
                        msg = StringHelper.ReplaceAMP(msg)
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                    End If
                    finalmsg = msg
                    'add bold itallic etc
                    If Not isVoiceCall Then
                        'no text stylings for voice call message.
                        finalmsg = StringHelper.ReplaceToPRE(finalmsg, ApplyTextStyle(msgFormat, "10", applycolor), False)
                        finalmsg = StringHelper.ReplaceRegisteredSign(finalmsg)
                    End If
                Else
                    ' File bodies add a bottom separator as well as the filebullet class.
                    finalmsg = filehtml
                    filebullet = " filebullet"
                    bottomsep = "<div class='bottom_sep'></div>"
                End If
            Catch ex As Exception
                ' A failure while preparing the body is logged and ends the call, possibly after
                ' the block header has already been written.
                LogData(ex)
                Exit Sub
            End Try


            ' Announcement bodies have paragraph tags converted, doubled BR collapsed and BR
            ' before LI removed. An announcement with attachments always uses the standard
            ' announcement layout, even when it is an API notice.
            If isannouncement Then
                finalmsg = StringHelper.ReplaceParagraphTagInMail(finalmsg)
                finalmsg = finalmsg.Replace("<BR><BR>", "<BR>")
                finalmsg = finalmsg.Replace("<BR><LI>", "<LI>")
                If String.IsNullOrEmpty(filesattach) Then
                    If isApiNotify Then
                        If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                        AppendChatLog($"<div id='{_clrbk}'>{ApiNotification.GetNotificationMessage(apiTitle, chattime, finalmsg, apiColor, $"c_{msgid}", False, msgid)}</div>")
                    Else
                        AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncement(_clrbk, statusimage, msgid, finalmsg, ""))
                    End If


                Else
                    AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogAnnouncement(_clrbk, statusimage, msgid, finalmsg, filesattach))
                End If
            ElseIf ismail Then
                ' Mail bodies get the same paragraph and list clean-up, without collapsing doubled
                ' BR.
                finalmsg = StringHelper.ReplaceParagraphTagInMail(finalmsg)
                finalmsg = finalmsg.Replace("<BR><LI>", "<LI>")
                AppendChatLog(Modcommon.ICHAT_DESIGN.GetViewLogMail(_clrbk, subject, statusimage, msgid, finalmsg, filesattach))
            Else
                ' Plain messages are rendered as an API notice, a voice-call line, or a normal
                ' message with its starred state and the sender's colour, checked in that order.
                If isApiNotify Then
                    If String.IsNullOrEmpty(apiTitle) Then apiTitle = FromName
                    AppendChatLog($"<div id='{_clrbk}'>{ApiNotification.GetNotificationMessage(apiTitle, chattime, finalmsg, apiColor, $"c_{msgid}", True, msgid)}</div>")
                Else
                    If isVoiceCall IsNot Nothing AndAlso isVoiceCall = True Then
                        'Voice Notification LOG
                        AppendChatLog(ICHAT_DESIGN.GetViewLogVoice(_clrbk, finalmsg, chattime))
                    Else
                        Dim isMsgStarred As Boolean = False
                        isMsgStarred = StarredMessagesHelper.CheckMessageExists(msgid)
                        AppendChatLog(ICHAT_DESIGN.GetViewLogMessage(_clrbk, isLastUser, FromName, chattime, bottomsep, editbullet, filebullet, statusimage, msgid, finalmsg, ReplyHTML, replyChildHTML, isMsgStarred, fileDescription, Gcolor(FromName), Type))
                    End If
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Passes every argument unchanged to the design helper and returns its markup.
    ''' </summary>
    Function GetFileLogHtml(chatKey As String, createdTime As DateTime, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "") As String

        Return Modcommon.ICHAT_DESIGN.GetViewFileLogHtml(chatKey, createdTime, filename, filepath, filemode, fromname, filehash, isGroupFile, imageWidth, imageHeight, userID, fileType, messageID, fileID, parentKey)
    End Function

    ''' <summary>
    ''' Always False while a new block is pending. Otherwise it compares the sender and a 12-hour,
    ''' minute-level time string, so 09:05 AM and 09:05 PM do not match.
    ''' </summary>
    Private Function IsLastUser(displayName As String, chatTime As String) As Boolean
        If _startChat Then
            Return False
        End If
        Return _prevName.Equals(displayName) AndAlso _prevDate.ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture).Equals(chatTime)
    End Function

    ''' <summary>
    ''' The 1900 date is the value ChatLogList checks for to force a date header.
    ''' </summary>
    Private Sub ClearPrevData()
        _prevName = String.Empty
        _prevDate = #1/1/1900#
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Only the view buffer is released. The search buffer and colour table are left alone, and
    ''' disposedValue is set even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'dispose managed state (managed objects)
                If _logs IsNot Nothing Then
                    _logs.Clear()
                    _logs = Nothing
                End If

            End If

        End If
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Calls Dispose with disposing True, then tells the garbage collector not to finalise this
    ''' object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'do not change this code. put cleanup code in dispose(disposing as boolean) above
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
