Imports System.Text
Imports System.IO
Imports OM.Common
Imports OM.File
Imports System.Windows.Forms

''' <summary>
''' Renders the default chat layout's messages, files, date headers and view-log entries as HTML
''' strings for the embedded browser, supplies its CSS and script text, and maps clicks in that
''' browser back to message ids for menus, editing and deletion. The markup and the lookup code
''' share one id scheme: b_{id} is a message's status bullet, c_{id} its body, a_{id} its
''' acknowledgement status, au_{id} its acknowledger popover, ab_{id} its Acknowledge button and
''' sr_{id} its starred marker. IsOTRMessage and DeleteMessage read b_ and c_ elements back, so a
''' prefix changed here must be changed there too.
''' </summary>
Public Class DefaultChatView
    Implements IChatView

    ''' <summary>
    ''' Joins the stylesheet pieces with CRLF in a fixed order: reset rules first, then main, file,
    ''' animation and common rules, with the group-chat profile rules last. Under normal CSS
    ''' cascading the later piece wins wherever two rules have equal specificity.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatView.GetStyles
        Return BubbleChatViewCSS.GetResetCSS() & vbCrLf &
            DefaultChatViewCSS.GetMainCSS & vbCrLf &
            DefaultChatViewCSS.GetFileCSS() & vbCrLf &
            HtmlHelper.GetAnimationCSS() & vbCrLf &
            BrowserHelper.GetCommonCSS() & vbCrLf &
            DefaultChatViewCSS.GetGroupChatUserProfileCSS
    End Function
    ''' <summary>
    ''' Wraps the full live-chat stylesheet for the log viewer. The reset rules appear twice, once
    ''' here and once at the start of GetStyles, and the common rules also appear twice. The
    ''' view-log rules and a final copy of the common rules come after everything from GetStyles, so
    ''' they override live-chat rules of equal specificity.
    ''' </summary>
    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        Return BubbleChatViewCSS.GetResetCSS() & vbCrLf &
            GetStyles() & vbCrLf &
            DefaultChatViewCSS.GetViewlogCSS & vbCrLf &
            BrowserHelper.GetCommonCSS()
    End Function

    ''' <summary>
    ''' The script comes entirely from DefaultChatViewJS; isViewLog only selects which variant it
    ''' returns.
    ''' </summary>
    Public Function GetJS(Optional isViewLog As Boolean = False) As String Implements IChatView.GetJS
        Return DefaultChatViewJS.GetMainJS(isViewLog)
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS
        ' String.Concat turns a Nothing value into an empty string, so callers get "" rather than
        ' Nothing here.
        Return String.Concat(DefaultChatViewCSS.GetCommonCSS)
    End Function

    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        ' The template foreground colour is turned into the colour text the view uses by
        ' FromColor.
        Return FromColor(Template.FORE_COLOR)
    End Function

    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        Return True
    End Function

    ''' <summary>
    ''' Writes the bullets9 resource image into TEMP_PATH on first use and returns an img tag whose
    ''' src is that local file path, so later calls reuse the file already on disk.
    ''' </summary>
    Public Function GetBulletImage(Optional ByVal title As String = "", Optional ByVal cssClass As String = "") As String Implements IChatView.GetBulletImage
        Dim imgPath = Path.Combine(TEMP_PATH, "bullets9.png")

        ' Only a missing file triggers the save; an existing file of that name is kept as it is,
        ' even if its content differs from the resource.
        If (Not System.IO.File.Exists(imgPath)) Then
            My.Resources.bullets9.Save(imgPath)
        End If

        ' An empty or Nothing title adds no attribute at all; otherwise the text is placed as-is
        ' between single quotes.
        If (Not String.IsNullOrEmpty(title)) Then
            title = String.Format(" title='{0}'", title)
        End If

        ' For title "Sent" and cssClass "read" this gives <img src="{TEMP_PATH}\bullets9.png"
        ' class='read' title='Sent' />; with no title the tag ends right after the class
        ' attribute.
        Return String.Format("<img src=""{0}"" class='{1}'{2} />", imgPath, cssClass, title)
    End Function

    Public Function GetStarredMessage(ByVal messageID As String, Optional cssClass As String = "") As String Implements IChatView.GetStarredMessage
        ' The span id sr_{messageID} lets page script find the marker, and clicking it calls the
        ' host object's RemoveStarredMessage through window.external with the same id. Format slot
        ' {2}, the id, is used twice, {1} adds classes after "starred", and {0} is the star image
        ' from HtmlHelper.
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')"" ><img src=""{0}"" title='Starred Message' /></span>", HtmlHelper.GetStarredImage(""), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage

        ' The class given here ends up inside the image markup. GetAckBulletMessage and the
        ' message builders later read it back with StringHelper.GetClassnameFromHTML, so this
        ' class name decides the badge title, its visibility and whether an Acknowledge button is
        ' shown.
        Return BrowserHelper.GetAckImg(cssClass)

    End Function
    ''' <summary>
    ''' Builds the Acknowledge button with id ab_{messageID}. The script call receives the chat key
    ''' first, then the message id, then the table name. A Nothing xArg gives an empty key instead
    ''' of failing.
    ''' </summary>
    Public Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) Implements IChatView.GetAckButton


        Dim userKey As String = String.Empty
        If xArg IsNot Nothing Then
            userKey = xArg.Key
        End If
        ' With key "k1", id "42" and table "T1", a click runs sendacknowledgement('k1','42','T1').
        Return String.Format("<button id='ab_{0}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{2}','{0}','{1}')"">Acknowledge</button>", messageID, tableName, userKey)

    End Function

    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        Return True
    End Function

    ''' <summary>
    ''' Returns a clickable seal placeholder that stands in front of the message body. A click
    ''' passes the element and the message id to the page's removeseal function, and the tooltip
    ''' text goes through ChangeLanguageForText.
    ''' </summary>
    Public Function GetSealMessage(ByVal messageID As String) As String Implements IChatView.GetSealMessage
        Return String.Format("<div class='msg_body' title='{2}' style='cursor: pointer;' onclick='javascript:removeseal(this, ""{1}"");'><img src=""{0}"" /></div>", HtmlHelper.GetSealImage(), messageID, Modcommon.ChangeLanguageForText("Click here to see the message"))
    End Function

    Public Function GetSealedStyle(ByVal styles As String) As String Implements IChatView.GetSealedStyle
        ' Appends display:none to the caller's style, so "color:red" becomes
        ' "color:red;display:none;" and the sealed content starts hidden behind the placeholder
        ' from GetSealMessage.
        Return String.Format("{0};display:none;", styles)
    End Function

    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        Return "read"
    End Function

    Public Function GetChatStyles(style As Object) As String Implements IChatView.GetChatStyles
        ' Passes the style straight through, converted to String by the implicit conversion on
        ' return; this view adds no chat-specific styling.
        Return style
    End Function

    ''' <summary>
    ''' Builds the HTML for one stored message when the chat gallery replays history. It picks a
    ''' status bullet, an acknowledgement badge and the body markup from the flags, then chooses one
    ''' layout: API notification, right-side notice, group subject, voice-call line, or a normal
    ''' message with sender line, bullet, body, starred marker and ack controls. It records chattime
    ''' in xArg.GalleryChatTime and may add the sender to xArg.Gcolor, but writes no date header of
    ''' its own. xArg must not be Nothing.
    ''' </summary>
    Public Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, type As String,
                                          toName As String,
                                          fromName As String,
                                          Optional ByVal msg As String = "",
                                          Optional ByVal msgID As String = "",
                                          Optional ByVal filestr As String = "",
                                          Optional ByVal isUnread As Boolean = False,
                                          Optional ByVal isEdit As Boolean? = False,
                                          Optional ByVal isApiNotify As Boolean? = False,
                                          Optional ByVal apiColor As String = "",
                                          Optional ByVal apiTitle As String = "",
                                          Optional ByVal isDelivered As Boolean? = False,
                                          Optional ByVal isServerDelivered As Boolean? = False,
                                          Optional ByVal isVoicecall As Boolean? = False,
                                          Optional ByVal isGroupChatSubject As Boolean = False,
                                          Optional ByVal fileName As String = "",
                                          Optional isRightSideNotify As Boolean = False,
                                          Optional msgformat As String = "",
                                          Optional replyMessageID As String = "",
                                          Optional ByVal fileAttachedPath As String = "",
                                          Optional ByVal isAcknowledgement As Boolean? = False,
                                          Optional ByVal ackUsers As String = "",
                                          Optional ByVal isAcknowledged As Boolean? = False,
                                          Optional ByRef jMessage As JsonMessage = Nothing,
                                          Optional isPluginFile As Boolean = False,
                                          Optional fileDescription As String = "",
                                          Optional isHtml As Boolean = False) As String Implements IChatView.GetGalleryHistoryChat
        ' Output buffer. Every layout branch appends to it except the group-subject branch, which
        ' overwrites it.
        Dim tmp As String = String.Empty

        ' Left at its default and handed to ApplyTextStyle and ReplaceToPRE; what those helpers do
        ' with it decides how the text body is wrapped.
        Dim ismessageHTML As Boolean
        Dim ReplyMessageHTML As String = String.Empty
        Dim messageHTML As String
        Dim StatusBigClass As String = String.Empty
        Dim StatusSmallClass As String = String.Empty
        Dim CustomBulletClass As String = String.Empty
        Dim statusImg As String
        Dim AcknowledgementImg As String = String.Empty
        Dim replyMessageHtmlString As String = String.Empty
        Dim AcknowledgementMessageClass As String
        Dim isStarred As Boolean = False
        ' An exception inside this Try is logged in the Catch, and because nothing is returned
        ' there the caller receives Nothing.
        Try

            ' For a reply, the quoted-message markup is built first because it can also change msg
            ' through jMessage before the body pipeline below runs.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessageHtmlString = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID)
                ' The id "1" is a special marker: the reply markup moves from before the body to
                ' after it, since ReplyMessageHTML is concatenated after messageHTML when the body
                ' div is built.
                If replyMessageID = "1" Then
                    ReplyMessageHTML = replyMessageHtmlString
                    replyMessageHtmlString = String.Empty
                End If
                ' If a JsonMessage is present once the reply markup is built, its Message text
                ' becomes the body in place of the msg argument.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            ' Starred state is looked up by message id alone; a true result adds the sr_ marker
            ' after the body.
            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)

            ' The delivery flags are nullable, so Nothing is turned into False to give the status
            ' ladder below plain values.
            If isDelivered Is Nothing Then
                isDelivered = False
            End If

            If isServerDelivered Is Nothing Then
                isServerDelivered = False
            End If

            ' The default bullet is "read"; only unread or edited entries replace it.
            statusImg = HtmlHelper.GetBulletImage("", "read")

            ' Chooses the badge class. A message that is not acknowledged gets s-inactive for type
            ' "S" and r-inactive otherwise; an acknowledged one gets s-active or r-active. Because
            ' isAcknowledged is nullable, Not Nothing is also Nothing, which If treats as false,
            ' so a Nothing value lands in the acknowledged branch. A Nothing isAcknowledgement
            ' skips the whole block.
            If isAcknowledgement Then
                If Not isAcknowledged Then
                    If type.Equals("S") Then
                        AcknowledgementMessageClass = "s-inactive"
                    Else
                        AcknowledgementMessageClass = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        AcknowledgementMessageClass = "s-active"
                    Else
                        AcknowledgementMessageClass = "r-active"
                    End If

                    If (xArg.IsChatRoom) Then
                        ' In a chat room, an acknowledged received message drops to r-inactive
                        ' unless the current user's display name is in ackUsers. The list is
                        ' wrapped in semicolons so that its first entry also matches:
                        ' "userA||t1;userB||t2" becomes ";userA||t1;userB||t2;", which contains
                        ' ";userB||" for userB but not ";userC||" for userC.
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            AcknowledgementMessageClass = "r-inactive" 'Not Allowed to acknowledge
                        End If
                    End If

                End If

                ' For the current user's own message (type "S") in a group chat or chat room, the
                ' class chosen above is replaced. An empty acknowledger list gives s-inactive and
                ' any acknowledger gives s-active, whatever isAcknowledged says.
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If (type.Equals("S")) Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            AcknowledgementMessageClass = "s-inactive"
                        Else
                            AcknowledgementMessageClass = "s-active"
                        End If
                    End If
                End If
                ' The chosen class is embedded in the image markup; later the r-inactive class
                ' read back from it is what adds the Acknowledge button.
                AcknowledgementImg = GetAcknowledgementBulletImage(AcknowledgementMessageClass)
            End If


            ' Unread entries get a delivery-aware bullet. For type "S", delivered takes precedence
            ' over server-delivered, which takes precedence over non-delivered; any other type
            ' shows "unread".
            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        statusImg = HtmlHelper.GetBulletImage("", "delivered")
                    ElseIf isServerDelivered Then
                        statusImg = HtmlHelper.GetBulletImage("", "server-delivered")
                    Else
                        statusImg = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                Else
                    statusImg = HtmlHelper.GetBulletImage("", "unread")
                End If
            End If
            If isEdit Is Nothing Then
                isEdit = False
            End If
            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If
            ' An edit with no text renders nothing, because the method returns an empty string
            ' before any layout is built. Otherwise the edit bullet replaces the status chosen
            ' above, and unread edits get the matching edit-* variant, or o_edit for types other
            ' than "S".
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                Else
                    statusImg = HtmlHelper.GetBulletImage("", "edit")
                End If
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            statusImg = HtmlHelper.GetBulletImage("", "edit-delivered")
                        ElseIf isServerDelivered Then
                            statusImg = HtmlHelper.GetBulletImage("", "edit-server-delivered")
                        Else
                            statusImg = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                        End If
                    Else
                        statusImg = HtmlHelper.GetBulletImage("", "o_edit")
                    End If
                End If
                ' The leading space matters because this value is concatenated straight after
                ' "bullet" inside the class attribute.
                StatusBigClass = " edit_bullet"
            End If

            ' Only the gallery time is updated here; GetHistoryChat sets xArg.ChatTime instead.
            xArg.GalleryChatTime = chattime

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If Not sameUser Then
                    ' In a group chat or room, a sender gets a colour from USER_COLORS the first
                    ' time one of their lines is rendered with sameUser false, and the colours
                    ' repeat after every five senders. With 7 names already stored the next sender
                    ' gets USER_COLORS(7 Mod 5) = USER_COLORS(2); with 3 stored it gets
                    ' USER_COLORS(3). Names already stored keep their colour, which the sender
                    ' line reads from xArg.Gcolor(fromName).
                    If Not xArg.Gcolor.ContainsKey(fromName) Then
                        If xArg.Gcolor.Count >= 5 Then
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count Mod 5))
                        Else
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count))
                        End If
                    End If
                End If
            End If

            ' Builds messageHTML. Plugin files use their own renderer, voice-call entries keep msg
            ' unchanged, file entries use the prepared filestr, and only plain text goes through
            ' the emoji, PRE, link and plugin conversions.
            If isPluginFile Then
                messageHTML = HtmlHelper.GetPluginFileHTML(msg, False)
            Else
                ' isVoicecall and isApiNotify are nullable, and Not Nothing is also Nothing, which
                ' If treats as false. So an explicit Nothing voice flag takes the raw-msg path
                ' here but the normal message layout later, and an explicit Nothing API flag takes
                ' the ConvertUrl path but not the notification layout.
                If Not isVoicecall Then
                    If String.IsNullOrEmpty(filestr) Then
                        ' Emoji symbols are converted before the text is wrapped, so every later
                        ' pass works on the converted text.
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                        ' The chat form resolves the text style for msgformat, with "10" as its
                        ' second argument, and ReplaceToPRE applies it. The pre wrapping produced
                        ' here is what FormatCopyMessage's pre regex and EditLastMessage's PRE
                        ' handling read back later.
                        messageHTML = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", ismessageHTML), ismessageHTML)
                        If Not isApiNotify Then
                            ' Ordinary messages have ampersands handled first; then URLs and local
                            ' paths become links and plugin replacements run, and in group chats
                            ' and rooms names are linked as well. API notifications get only
                            ' ConvertUrl.
                            messageHTML = StringHelper.ReplaceAMP(messageHTML)
                            messageHTML = Pathing.ConvertUrlsToLinks(messageHTML)
                            messageHTML = Pathing.ConvertLocalPath(messageHTML)
                            messageHTML = PluginReplaceMessage.ReplaceMessage(messageHTML)
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                messageHTML = Pathing.ConvertNameToLink(messageHTML)
                            End If
                        Else
                            messageHTML = Pathing.ConvertUrl(messageHTML)
                        End If
                        messageHTML = StringHelper.ReplaceRegisteredSign(messageHTML)
                    Else
                        ' File entries reuse the prebuilt file markup, add filebullet to the
                        ' bullet's class and put a bottom_sep spacer before the bullet.
                        messageHTML = filestr
                        CustomBulletClass = " filebullet"
                        StatusSmallClass = "<div class='bottom_sep'></div>"
                    End If
                Else
                    messageHTML = msg
                End If
            End If

            ' Type "S" renders the sender name with the current-user class; every other type uses
            ' nickname.
            Dim nickClass As String = "nickname"
            Dim NorespClass As String = String.Empty
            If type.Equals("S") Then
                nickClass = "currentusernickname"
            End If

            ' API notifications get a separate block from ApiNotification. With no title the
            ' sender name is used, and the element id is c_{msgID}, matching the body ids used
            ' elsewhere.
            If isApiNotify Then 'API Notification
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If
                tmp &= ApiNotification.GetNotificationMessage(apiTitle, chattime, messageHTML, apiColor, String.Format("c_{0}", msgID), True, msgID)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                ' Right-side notices are built from the original msg, not from messageHTML, and
                ' IsTaskMsg decides whether the task variant is used.
                tmp &= BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                ' Group subject lines overwrite tmp instead of appending to it, then newline-to-BR
                ' and URL conversion run over the whole div.
                tmp = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", messageHTML, xArg.Key)
                tmp = StringHelper.ReplaceNewlineToBR(tmp)
                tmp = Pathing.ConvertUrl(tmp)
                ' fileName is joined to TEMP_PATH. An empty name points at the folder itself,
                ' which File.Exists reports as false, so no task is queued.
                Dim avatarPath As String = System.IO.Path.Combine(TEMP_PATH, fileName)
                If System.IO.File.Exists(avatarPath) Then
                    ' A task keyed TitleImageChange_{key} is queued to update the tab title and
                    ' image using the form text and the avatar file.
                    ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, {xArg.Key, chatForm.Text, avatarPath})
                End If
            Else
                If isVoicecall Then
                    ' Voice-call entries become a status line with a call icon chosen from the
                    ' text and the full timestamp; no bullet, body id or ack controls are
                    ' produced.
                    tmp &= "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(messageHTML) & "<span class=""msg_alertstatus"">" & messageHTML & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</div></div>"
                Else
                    ' Group chats and rooms show a name block with the sender's profile picture
                    ' and colour only when the previous line came from someone else (sameUser
                    ' false); the bullet follows in either case.
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then

                        Dim displayNameHtml As String = String.Empty
                        If Not sameUser Then
                            Dim U As LUser = UserCollection.GetUserByName(fromName)
                            Dim noProfileImgHtml As String = GetUserProfileHtml(U, fromName)
                            ' The dt attribute holds the 12-hour time in the invariant culture, so
                            ' 14:05 gives "02:05 PM", while the visible time comes from
                            ' ToFullDateTimeFormat.
                            displayNameHtml = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>", nickClass, chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), xArg.Gcolor(fromName), ToHtmlText(fromName), Modcommon.ToFullDateTimeFormat(chattime), noProfileImgHtml)
                        End If

                        tmp &= displayNameHtml & StatusSmallClass & "<span id=""b_" & msgID & """  class=""bullet" & StatusBigClass & CustomBulletClass & """>" & statusImg & "</span>"
                    Else
                        ' One-to-one layout. IIf evaluates both of its arguments, so the name
                        ' markup is always built; sameUser only decides whether that string or an
                        ' empty one is used.
                        tmp &= IIf(Not sameUser, "<span class=""" & nickClass & """ dt='" & chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & ToHtmlText(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>", "") & StatusSmallClass & "<span id=""b_" & msgID & """  class=""bullet" & StatusBigClass & CustomBulletClass & """>" & statusImg & "</span>"
                    End If

                    ' Holds the starred marker markup from GetStarredMessage, or an empty string.
                    Dim isStarredClass As String = String.Empty
                    If isStarred Then
                        isStarredClass = GetStarredMessage(msgID)
                    End If
                    ' Text entries get timing and sender attributes, reply markup and ack controls
                    ' on their body. File entries get a plain c_ body carrying only the file
                    ' description, followed by the starred marker.
                    If String.IsNullOrEmpty(filestr) Then
                        Dim AckHtml As String = String.Empty
                        Dim ackButtonHtml As String = String.Empty
                        ' Ack markup is built only when a badge image was chosen above. The table
                        ' name passed along is derived from chattime by CTableName, and own
                        ' messages (type "S") get the ack-s-status class.
                        If Not String.IsNullOrEmpty(AcknowledgementImg) Then
                            AckHtml = GetAckBulletMessage(xArg, msgID, AcknowledgementImg, Modcommon.OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                            ' The Acknowledge button is added only for an r-inactive badge: a
                            ' received message that is not yet acknowledged or, in a chat room,
                            ' one whose acknowledger list lacks the current user.
                            If StringHelper.GetClassnameFromHTML(AcknowledgementImg) = "r-inactive" Then
                                ackButtonHtml = GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime))
                            End If
                        End If
                        ' When ack markup exists the body style gets ;max-width:70%. Inside the
                        ' body, normal reply markup comes first, then the text, then the reply
                        ' markup for the "1" marker, then the file description, followed outside
                        ' the body by the starred marker, button and badge.
                        tmp &= "<div id='c_" & msgID & "' " & Modcommon.GetTmArg(chattime) & Modcommon.GetUnArg(fromName) & " class=""msg_body"" style='" & IIf(Not String.IsNullOrEmpty(AckHtml), ";max-width:70%", "") & "'>" & replyMessageHtmlString & messageHTML & ReplyMessageHTML & GetFileDescriptionHtml(fileDescription) & "</div>" & isStarredClass & ackButtonHtml & AckHtml
                    Else
                        tmp &= "<div id='c_" & msgID & "' class=""msg_body"">" & messageHTML & GetFileDescriptionHtml(fileDescription) & "</div>" & isStarredClass
                    End If
                    ' Each normal message and file entry ends with a sep div, and
                    ' FormatCopyMessage later splits copied HTML on such separators.
                    tmp &= "<div class='sep'></div>"
                End If
            End If

            Return tmp
        Catch ex As Exception
            ' Logs the exception; the function then ends without a Return, so the caller gets
            ' Nothing.
            Func.LogData(ex)
        Finally
            ' This runs after the Return value has been taken, so clearing these locals does not
            ' change what the caller receives.
            tmp = String.Empty
            statusImg = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Renders a message the same way as GetGalleryHistoryChat, for the main chat window, with two
    ''' differences. It stores chattime in xArg.ChatTime, and it inserts a Today, Yesterday or
    ''' day-and-month header whenever the entry's date differs from xArg.PreviousDate. The header
    ''' goes into tmp ahead of the message, and showing it forces the sender line to appear. A
    ''' branch changed in one of these two methods usually needs the same change in the other.
    ''' </summary>
    Public Function GetHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, ByVal sameUser As Boolean, ByVal chattime As DateTime, ByVal userID As Long, type As String,
                                    toName As String,
                                    fromName As String,
                                    Optional ByVal msg As String = "",
                                    Optional ByVal msgID As String = "",
                                    Optional ByVal filestr As String = "",
                                    Optional ByVal isUnread As Boolean = False,
                                    Optional ByVal isEdit As Boolean? = False,
                                    Optional ByVal isApiNotify As Boolean? = False,
                                    Optional ByVal apiColor As String = "",
                                    Optional ByVal apiTitle As String = "",
                                    Optional ByVal isDelivered As Boolean? = False,
                                    Optional ByVal isServerDelivered As Boolean? = False,
                                    Optional ByVal isVoicecall As Boolean? = False,
                                    Optional ByVal isGroupChatSubject As Boolean = False,
                                    Optional ByVal fileName As String = "",
                                    Optional isRightSideNotify As Boolean = False,
                                    Optional msgformat As String = "",
                                    Optional replyMessageID As String = "",
                                    Optional fileAttachedPath As String = "",
                                    Optional ByVal isAcknowledgement As Boolean? = False,
                                    Optional ByVal ackUsers As String = "",
                                    Optional ByVal isAcknowledged As Boolean? = False,
                                    Optional ByRef jMessage As JsonMessage = Nothing,
                                    Optional isPluginFile As Boolean = False,
                                    Optional fileDescription As String = "",
                                    Optional isHtml As Boolean = False) As String Implements IChatView.GetHistoryChat

        Dim tmp As String = String.Empty

        Dim ismessageHTML As Boolean

        Dim ReplyMessageHTML As String = String.Empty
        Dim messageHTML As String
        Dim StatusBigClass As String = String.Empty
        Dim StatusSmallClass As String = String.Empty
        Dim CustomBulletClass As String = String.Empty
        Dim statusImg As String
        Dim AcknowledgementImg As String = String.Empty
        Dim replyMessageHtmlString As String = String.Empty
        Dim AcknowledgementMessageClass As String
        Dim isStarred As Boolean = False
        Try

            ' The reply markup is built first, as in the gallery version: a replyMessageID of "1"
            ' moves it after the body, and a non-Nothing jMessage replaces msg.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessageHtmlString = HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID)
                If replyMessageID = "1" Then
                    ReplyMessageHTML = replyMessageHtmlString
                    replyMessageHtmlString = String.Empty
                End If
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            isStarred = StarredMessagesHelper.CheckMessageExists(msgID)

            If isDelivered Is Nothing Then
                isDelivered = False
            End If

            If isServerDelivered Is Nothing Then
                isServerDelivered = False
            End If

            statusImg = HtmlHelper.GetBulletImage("", "read")

            ' The badge class rules match the gallery version: inactive or active by
            ' acknowledgement and type "S", a chat-room downgrade when the current user is not in
            ' ackUsers, and an override for own group or room messages based only on whether
            ' ackUsers is empty.
            If isAcknowledgement Then
                If Not isAcknowledged Then
                    If type.Equals("S") Then
                        AcknowledgementMessageClass = "s-inactive"
                    Else
                        AcknowledgementMessageClass = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        AcknowledgementMessageClass = "s-active"
                    Else
                        AcknowledgementMessageClass = "r-active"
                    End If

                    If (xArg.IsChatRoom) Then
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            AcknowledgementMessageClass = "r-inactive" 'Not Allowed to acknowledge
                        End If
                    End If

                End If

                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If (type.Equals("S")) Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            AcknowledgementMessageClass = "s-inactive"
                        Else
                            AcknowledgementMessageClass = "s-active"
                        End If
                    End If
                End If
                AcknowledgementImg = GetAcknowledgementBulletImage(AcknowledgementMessageClass)
            End If


            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        statusImg = HtmlHelper.GetBulletImage("", "delivered")
                    ElseIf isServerDelivered Then
                        statusImg = HtmlHelper.GetBulletImage("", "server-delivered")
                    Else
                        statusImg = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                Else
                    statusImg = HtmlHelper.GetBulletImage("", "unread")
                End If
            End If
            If isEdit Is Nothing Then
                isEdit = False
            End If
            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then
                    Return ""
                Else
                    statusImg = HtmlHelper.GetBulletImage("", "edit")
                End If
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            statusImg = HtmlHelper.GetBulletImage("", "edit-delivered")
                        ElseIf isServerDelivered Then
                            statusImg = HtmlHelper.GetBulletImage("", "edit-server-delivered")
                        Else
                            statusImg = HtmlHelper.GetBulletImage("", "edit-non-delivered")
                        End If
                    Else
                        statusImg = HtmlHelper.GetBulletImage("", "o_edit")
                    End If
                End If
                StatusBigClass = " edit_bullet"
            End If

            ' This view tracks the live chat time in xArg.ChatTime; the gallery variant writes
            ' GalleryChatTime instead.
            xArg.ChatTime = chattime

            ' Sender colours go into the same xArg.Gcolor table as in the gallery renderer, so
            ' whichever renderer first sees a name fixes its colour for both.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If Not sameUser Then
                    If Not xArg.Gcolor.ContainsKey(fromName) Then
                        If xArg.Gcolor.Count >= 5 Then
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count Mod 5))
                        Else
                            xArg.Gcolor.Add(fromName, USER_COLORS(xArg.Gcolor.Count))
                        End If
                    End If
                End If
            End If
            ' A header is written when PreviousDate still has the year-1900 value or falls on a
            ' different calendar day from chattime. A previous entry at 23:50 and this one at
            ' 00:10 the next day give a DateDiff of 1 and therefore a header. This method reads
            ' PreviousDate but does not update it.
            If xArg.PreviousDate.Year = 1900 OrElse Not DateDiff(DateInterval.Day, xArg.PreviousDate.Date, chattime.Date) = 0 Then
                ' When TodayLogClick is set, no header is written and sameUser keeps the caller's
                ' value.
                If xArg.TodayLogClick = False Then
                    ' A new day starts with the sender line, even for consecutive messages from
                    ' the same person.
                    sameUser = False
                    ' Today's entries show "Today", except in a group chat whose PreviousDate
                    ' still has the 1900 value, where no header appears. Yesterday's entries show
                    ' "Yesterday". Older or future dates show the day as two digits, so 5 becomes
                    ' "05", above the invariant three-letter month abbreviation.
                    If chattime.Date.Equals(Now.Date) Then
                        If Not xArg.IsGroupChat OrElse xArg.PreviousDate.Year <> 1900 Then
                            tmp &= "<div class=""dashedline""><div class=""todaydateheader""><div class=""todaydatebox""> <span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>"
                        End If
                    ElseIf chattime.Date.Equals(DateTime.Today.AddDays(-1).Date) Then
                        tmp &= "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""> <span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
                    Else
                        tmp &= "<div class=""dashedline""><div class='dateheader'><div class=""datebox""><span class=""datefont"">" & chattime.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) & "<br></span><span class=""monthfont"">" & chattime.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) & "</span></div></div></div><div class='sep'></div>"
                    End If
                End If
            End If

            If isPluginFile Then
                messageHTML = HtmlHelper.GetPluginFileHTML(msg, False)
            Else

                If Not isVoicecall Then
                    If String.IsNullOrEmpty(filestr) Then
                        msg = Modcommon.ReplaceEmojiSymbolToImage(msg)
                        messageHTML = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", ismessageHTML), ismessageHTML)
                        If Not isApiNotify Then
                            messageHTML = StringHelper.ReplaceAMP(messageHTML)
                            messageHTML = Pathing.ConvertUrlsToLinks(messageHTML)
                            messageHTML = Pathing.ConvertLocalPath(messageHTML)
                            messageHTML = PluginReplaceMessage.ReplaceMessage(messageHTML)
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                messageHTML = Pathing.ConvertNameToLink(messageHTML)
                            End If
                        Else
                            messageHTML = Pathing.ConvertUrl(messageHTML)
                        End If
                        messageHTML = StringHelper.ReplaceRegisteredSign(messageHTML)
                    Else
                        messageHTML = filestr
                        CustomBulletClass = " filebullet"
                        StatusSmallClass = "<div class='bottom_sep'></div>"
                    End If
                Else
                    messageHTML = msg
                End If
            End If

            Dim nickClass As String = "nickname"
            Dim NorespClass As String = String.Empty
            If type.Equals("S") Then
                nickClass = "currentusernickname"
            End If

            If isApiNotify Then 'API Notification
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If
                tmp &= ApiNotification.GetNotificationMessage(apiTitle, chattime, messageHTML, apiColor, String.Format("c_{0}", msgID), True, msgID)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                tmp &= BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                ' Because the subject branch assigns tmp rather than appending, a date header
                ' built above for this entry is discarded and only the subject div is returned.
                tmp = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", messageHTML, xArg.Key)
                tmp = StringHelper.ReplaceNewlineToBR(tmp)
                tmp = Pathing.ConvertUrl(tmp)
                Dim avatarPath As String = System.IO.Path.Combine(TEMP_PATH, fileName)
                If System.IO.File.Exists(avatarPath) Then
                    ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, {xArg.Key, chatForm.Text, avatarPath})
                End If
            Else
                If isVoicecall Then
                    tmp &= "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(messageHTML) & "<span class=""msg_alertstatus"">" & messageHTML & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</div></div>"
                Else
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then

                        Dim displayNameHtml As String = String.Empty
                        If Not sameUser Then
                            Dim U As LUser = UserCollection.GetUserByName(fromName)
                            Dim noProfileImgHtml As String = GetUserProfileHtml(U, fromName)
                            displayNameHtml = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>", nickClass, chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), xArg.Gcolor(fromName), ToHtmlText(fromName), Modcommon.ToFullDateTimeFormat(chattime), noProfileImgHtml)
                        End If

                        tmp &= displayNameHtml & StatusSmallClass & "<span id=""b_" & msgID & """  class=""bullet" & StatusBigClass & CustomBulletClass & """>" & statusImg & "</span>"
                    Else
                        tmp &= IIf(Not sameUser, "<span class=""" & nickClass & """ dt='" & chattime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & ToHtmlText(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>", "") & StatusSmallClass & "<span id=""b_" & msgID & """  class=""bullet" & StatusBigClass & CustomBulletClass & """>" & statusImg & "</span>"
                    End If

                    Dim isStarredClass As String = String.Empty
                    If isStarred Then
                        isStarredClass = GetStarredMessage(msgID)
                    End If
                    If String.IsNullOrEmpty(filestr) Then
                        Dim AckHtml As String = String.Empty
                        Dim ackButtonHtml As String = String.Empty
                        If Not String.IsNullOrEmpty(AcknowledgementImg) Then
                            AckHtml = GetAckBulletMessage(xArg, msgID, AcknowledgementImg, Modcommon.OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                            If StringHelper.GetClassnameFromHTML(AcknowledgementImg) = "r-inactive" Then
                                ackButtonHtml = GetAckButton(xArg, msgID, Modcommon.OMLOGDB.CTableName(chattime))
                            End If
                        End If
                        tmp &= "<div id='c_" & msgID & "' " & Modcommon.GetTmArg(chattime) & Modcommon.GetUnArg(fromName) & " class=""msg_body"" style='" & IIf(Not String.IsNullOrEmpty(AckHtml), ";max-width:70%", "") & "'>" & replyMessageHtmlString & messageHTML & ReplyMessageHTML & GetFileDescriptionHtml(fileDescription) & "</div>" & isStarredClass & ackButtonHtml & AckHtml
                    Else
                        tmp &= "<div id='c_" & msgID & "' class=""msg_body"">" & messageHTML & GetFileDescriptionHtml(fileDescription) & "</div>" & isStarredClass
                    End If
                    tmp &= "<div class='sep'></div>"
                End If
            End If

            Return tmp
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            tmp = String.Empty
            statusImg = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds a received one-to-one message: an optional sender line, the bullet span, and a body
    ''' div with timing and sender attributes and the inline style, followed by the ack button, the
    ''' ack badge and the seal placeholder in that order. The caller supplies the bullet's class,
    ''' style and image.
    ''' </summary>
    Public Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetIncomingMessage
        ' The dt attribute carries the 12-hour invariant time for script use; the visible time
        ' uses the full format.
        Dim timeArg As String = " dt='" & receivedDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim RcvMessageTime As String = "<span class=""msg_time"" >" & Modcommon.ToFullDateTimeFormat(receivedDate) & "</span>"
        Dim AcknowledgementMessage As String = String.Empty
        Dim ackButtonHtml As String = String.Empty
        If Not String.IsNullOrEmpty(ackMessage) Then
            ' The ack status span gets ack-s-status when the sender's display name equals the
            ' current client's, and the table name comes from receivedDate through CTableName.
            AcknowledgementMessage = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client().Displayname, "ack-s-status", ""))
            ' An r-inactive badge means the user can still acknowledge, so the button is added.
            If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then 'Cannot Ack
                ackButtonHtml = GetAckButton(xArg, messageID, Modcommon.OMLOGDB.CTableName(receivedDate))
            End If
        End If


        ' The body content runs reply markup, text, forwarded markup, then file description.
        ' sealMsg comes last, so the placeholder follows the body that GetSealedStyle hides.
        Return IIf(Not sameUser, "<span class=""nickname"" " & timeArg & ">" & ToHtmlText(displayName) & " </span>" & RcvMessageTime & "<div class='sep'></div>", "") &
                "<span id=""b_" & messageID & """ class='" & bulletClass & "' style='" & bulletStyle & "'>" & readImg & "</span>" &
               "<div id=""c_" & messageID & """class=""msg_body"" " & Modcommon.GetTmArg(receivedDate) & Modcommon.GetUnArg(displayName) & " style='" & textStyle & IIf(Not String.IsNullOrEmpty(AcknowledgementMessage), ";max-width:70%", "") & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & "</div>" & ackButtonHtml & AcknowledgementMessage & sealMsg &
                "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Builds the current user's own one-to-one message with the currentusernickname name line.
    ''' Only the ack badge is added here; no Acknowledge button is built.
    ''' </summary>
    Public Function GetOutgoingMessage(xArg As ExtendsChatArgs,
                                       messageID As String,
                                       sameUser As Boolean,
                                       displayName As String,
                                       sentDate As Date,
                                       bulletClass As String,
                                       bulletStyle As String,
                                       readImg As String,
                                       textStyle As String,
                                       content As String,
                                       Optional replyMessage As String = "",
                                       Optional forwardMessage As String = "",
                                       Optional sealMsg As String = "",
                                       Optional ackMessage As String = "",
                                       Optional isRTLLanguage As Boolean = False,
                                       Optional fileDescription As String = "",
                                       Optional customCss As String = "") As String Implements IChatView.GetOutgoingMessage
        Dim timeArg As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim sentMessageTime As String = "<span class=""msg_time"" >" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span>"
        Dim AcknowledgementMessage As String = String.Empty
        ' The badge is built without a className argument, so GetAckBulletMessage uses its empty
        ' default class and non-group mode.
        If Not String.IsNullOrEmpty(ackMessage) Then
            AcknowledgementMessage = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(sentDate))
        End If
        If Not String.IsNullOrEmpty(AcknowledgementMessage) Then
            ' The width cap is written into textStyle itself, so "color:#000" becomes
            ' "color:#000;max-width:70%".
            textStyle &= ";max-width:70%"
        End If
        Return IIf(Not sameUser, "<span  class=""currentusernickname""  " & timeArg & " >" & ToHtmlText(displayName) & " </span>" & "<span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>", "") &
               "<span id=""b_" & messageID & """ class='" & bulletClass & "' style='" & bulletStyle & "'>" & readImg & "</span>" &
               "<div id=c_" & messageID & Modcommon.GetTmArg(sentDate) & Modcommon.GetUnArg(displayName) & " class=""msg_body"" style='" & textStyle & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & "</div>" & AcknowledgementMessage &
               "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Builds a received group-chat message. The name block shows the profile picture and the
    ''' sender's colour from xArg.Gcolor, and the ack markup is built in group mode with the
    ''' sender's name and an empty acknowledger list.
    ''' </summary>
    Public Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetGroupchatIncomingMessage
        Dim AcknowledgementMessage As String = String.Empty
        Dim ackButtonHtml As String = String.Empty
        If Not String.IsNullOrEmpty(ackMessage) Then
            AcknowledgementMessage = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client().Displayname, "ack-s-status", ""), True, displayName, "")
            If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then 'Cannot Ack
                ackButtonHtml = GetAckButton(xArg, messageID, Modcommon.OMLOGDB.CTableName(receivedDate))
            End If
        End If

        Dim displayNameHtml As String = String.Empty
        If Not sameUser Then
            Dim U As LUser = UserCollection.GetUserByName(displayName)
            Dim noProfileImgHtml As String = GetUserProfileHtml(U, displayName)
            ' Format slots: {0} colour, {1} encoded name, {2} full time, and {3} the profile
            ' markup placed first in the container.
            displayNameHtml = String.Format("<div class='name-container'>{3}<span class=""nickname"" style='color:{0}'>{1} </span><span class=""msg_time"">{2}</span></div><div class='sep'></div>", xArg.Gcolor(displayName), ToHtmlText(displayName), Modcommon.ToFullDateTimeFormat(receivedDate), noProfileImgHtml)
        End If
        Return displayNameHtml &
               "<span id=""b_" & messageID & """ class=""bullet"" style='" & bulletStyle & "'>" & readImg & "</span>" &
               "<div id='c_" & messageID & "' " & Modcommon.GetTmArg(receivedDate) & Modcommon.GetUnArg(displayName) & " class=""msg_body"" style='" & textStyle & IIf(Not String.IsNullOrEmpty(AcknowledgementMessage), ";max-width:70%", "") & "'>" & replyMessage & content & GetFileDescriptionHtml(fileDescription) & "</div>" & ackButtonHtml & AcknowledgementMessage &
               "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Builds the current user's own group-chat message. No ack controls are built, and the name
    ''' span carries the dt attribute and the sender colour.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        Dim timeArg As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim displayNameHtml As String = String.Empty
        If Not sameUser Then

            Dim U As LUser = UserCollection.GetUserByName(displayName)
            Dim noProfileImgHtml As String = GetUserProfileHtml(U, displayName)
            displayNameHtml = String.Format("<div class='name-container'>{4}<span class=""currentusernickname"" {0} style='color:{1}' >{2} </span><span class=""msg_time"">{3}</span></div><div class='sep'></div>", timeArg, xArg.Gcolor(displayName), ToHtmlText(displayName), Modcommon.ToFullDateTimeFormat(sentDate), noProfileImgHtml)
        End If
        Return displayNameHtml &
               "<span id=""b_" & messageID & """ class=""bullet"" style='" & bulletStyle & "'>" & readImg & "</span>" &
               "<div id=c_" & messageID & Modcommon.GetTmArg(sentDate) & Modcommon.GetUnArg(displayName) & " class=""msg_body"" style='" & textStyle & "'>" & replyMessage & content & GetFileDescriptionHtml(fileDescription) & "</div>" &
               "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Builds the replacement block for an edited message. It shows the name line unconditionally,
    ''' uses a div bullet with edit_bullet, and ends with a line break rather than a sep div.
    ''' </summary>
    Public Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String Implements IChatView.GetEditMessage
        Dim timeArg As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Return "<span class=""nickname"" " & timeArg & ">" & ToHtmlText(displayName) & " </span>" &
               "<span id=""newmsg"" class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" &
               "<div id=""b_" & messageID & """ class=""bullet edit_bullet"" style='" & bulletStyle & "'>" & readImg & "</div>" &
               "<div id=""c_" & messageID & """class=""msg_body"" style='" & textStyle & "'>" & replyMessage & content & "</div><br />"
    End Function

    ''' <summary>
    ''' Builds the deleted-message block with the fixed text "This message has been removed".
    ''' ShowCURDMenu, ShowViewLogCURDMenu, EditLastMessage and DeleteMessage compare element text
    ''' against this exact sentence, so it cannot be localised or reworded in one place only.
    ''' </summary>
    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatView.GetDeleteMessage
        Dim timeArg As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Return "<span class=""nickname"" " & timeArg & ">" & ToHtmlText(displayName) & " </span>" &
               "<span id=""newmsg"" class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" &
               "<div id=""b_" & messageID & """ class=""bullet edit_bullet"" style='height:12pt'>" & HtmlHelper.GetBulletImage("", "delete") & "</div>" &
               "<div id=""c_" & messageID & """class=""msg_body"" style='margin-top:4px; color: grey;font-size:8pt;'>This message has been removed</div><div class='sep'></div>"
    End Function

    Public Function GetVoiceMessage(content As String, receivedDate As Date) As String Implements IChatView.GetVoiceMessage
        ' Produces the same markup as the voice-call branch of the history renderers, built from
        ' content that is already final.
        Return "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(receivedDate) & "</div></div>"
    End Function

    Public Function GetNotificationMessage(bgID As String, content As String, receivedDate As Date) As String Implements IChatView.GetNotificationMessage
        ' A non-empty bgID becomes an id attribute; an empty one leaves the div without an id.
        If Not String.IsNullOrEmpty(bgID) Then
            bgID = String.Format("id='{0}'", bgID)
        End If
        Return String.Format("<div {2} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='msg_time'>{1}</div></div>", content, Modcommon.ToFullDateTimeFormat(receivedDate), bgID)
    End Function

    ''' <summary>
    ''' Builds the file card for a file log entry. It first finds a usable local path, falling back
    ''' to an offline copy by hash, then derives URIs and preview flags and downgrades to a plain
    ''' icon when the file is missing. The layout comes from fileType and the lower-cased fileMode,
    ''' and a pending entry must match a live transfer in Util.FileForms or it is shown as failed.
    ''' Exceptions are logged and Nothing is returned.
    ''' </summary>
    Public Function GetFileLogHtml(chatForm As ChatMaster, xArg As ExtendsChatArgs, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional fileType As String = "",
                                   Optional ByVal messageID As String = "",
                                   Optional ByVal fileID As String = "",
                                   Optional ByVal parentKey As String = "") As String Implements IChatView.GetFileLogHtml
        Dim html As New StringBuilder
        Try
            HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")

            ' Preview box defaults of 200 by 200, used unless GetAvgSize is given an image to size
            ' below.
            Dim width As Integer = 200
            Dim height As Integer = 200
            Dim extendImg As String
            Dim previewPath As String = String.Empty
            Dim isValidImage As Boolean
            Dim isAudioFile As Boolean
            Dim isReadyDownload As Boolean = True
            Dim fileUri As String
            Dim encodedUri As String
            Dim extendsImgFileName As String
            Dim extendsImgFileNameSrv As String
            Dim sf As FileTransfer
            Dim isExist As Boolean
            ' Script callbacks use xArg.Key when xArg is given, otherwise the form's own key.
            Dim chatKey As String = chatForm.Key
            If xArg IsNot Nothing Then
                chatKey = xArg.Key
            End If
            ' A Nothing path or name becomes an empty string so the string tests below work on it.
            If filePath Is Nothing Then
                filePath = String.Empty
            End If
            If fileName Is Nothing Then
                fileName = String.Empty
            End If

            ' With no path, or a bare name with no directory part, the file is looked up among
            ' offline files by hash. The first stored path is taken and that offline record is
            ' removed, so a second call for the same hash finds nothing.
            If (String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(Path.GetDirectoryName(filePath))) Then ' filePath is not found
                If OfflineFileActions.CheckOfflineFileExists(fileHash) Then

                    Dim offilePath As String = OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(offilePath) Then
                        filePath = offilePath
                        fileName = Path.GetFileName(filePath)
                        OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If

                End If
            End If
            ' Two URI forms are kept. fileUri comes from the normal Uri constructor and goes into
            ' script arguments; encodedUri comes from the Uri(String, Boolean) constructor with
            ' True and goes into src attributes.
            If Not String.IsNullOrEmpty(filePath) Then
                fileUri = New Uri(filePath).AbsoluteUri
                encodedUri = New Uri(filePath, True).AbsoluteUri

                ' Audio is checked only when the extension is not an image, so a file counts as
                ' one of the two at most.
                isValidImage = ImageHandler.IsValidImageExtension(filePath)
                If Not isValidImage Then
                    isAudioFile = ImageHandler.IsAudioFile(filePath)
                End If

            End If
            ' A path containing a straight or curly apostrophe, raw or percent-encoded, gets its
            ' src form converted by ConvertCharacterToHTML and its script form rewritten. '
            ' becomes \' for the single-quoted JavaScript argument, and ’ or %E2%80%99 becomes
            ' &#8217;.
            If fileUri IsNot Nothing Then
                If fileUri.Contains("'") OrElse fileUri.Contains("%E2%80%99") OrElse fileUri.Contains("’") Then
                    encodedUri = Func.ConvertCharacterToHTML(encodedUri)
                    fileUri = fileUri.Replace("'", "\'")
                    fileUri = fileUri.Replace("’", "&#8217;")
                    fileUri = fileUri.Replace("%E2%80%99", "&#8217;")
                End If
            End If

            ' The displayed name is the last path segment of fileName; when fileName is empty it
            ' stays Nothing.
            If Not String.IsNullOrEmpty(fileName) Then
                extendsImgFileName = Path.GetFileName(fileName)
            End If
            ' Measures the text width of the name; the result is used only for the w attribute in
            ' the sent-side pending layout.
            Dim fileSize As SizeF = Modcommon.GetTextSize(extendsImgFileName)
            ' Image dimensions come from the stored width and height when both are positive,
            ' otherwise from the file itself.
            If isValidImage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    OM.Common.ImageHelper.GetAvgSize(imageWidth, imageHeight, width, height)
                Else
                    OM.Common.ImageHelper.GetAvgSize(filePath, width, height)
                End If
            End If
            ' Failures in this block are logged, and rendering continues with the flags as they
            ' stand at that point.
            Try
                ' An encoded apostrophe (&#39; or &#8217;) in the stored path is turned back into
                ' the real character for the existence check, and the file is shown as an icon
                ' rather than an image preview.
                If filePath.Contains("&#39;") Then
                    previewPath = filePath.Replace("&#39;", "'")
                    isValidImage = False
                Else
                    previewPath = filePath
                End If

                If filePath.Contains("&#8217;") Then
                    previewPath = previewPath.Replace("&#8217;", "’")
                    isValidImage = False
                End If

                ' With no path at all, the display name is used so that an extension icon can
                ' still be chosen.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = extendsImgFileName
                End If

                extendImg = ImageHandler.GetExtensionImgString(filePath)
                extendsImgFileNameSrv = Path.GetFileName(extendImg)

                ' If the preview path does not exist on disk, the entry loses its image and audio
                ' preview and counts as not downloaded, which switches layouts to their Download
                ' link where one is offered.
                If Not System.IO.File.Exists(previewPath) Then
                    isValidImage = False
                    isReadyDownload = False
                    isAudioFile = False
                End If

            Catch ex As Exception
                Func.LogData(ex)
            End Try

            ' fileMode is compared in lower case below and must not be Nothing.
            fileMode = fileMode.ToLower

            ' A pending entry is live only if Util.FileForms has a transfer keyed by fileHash, or
            ' one whose SaveHash equals fileHash. sf is then that transfer, and the pending
            ' layouts read sf.Hash, sf.SaveHash and sf.SessionID from it.
            If fileMode = "pending" Then
                'Check user show or send file
                If Util.FileForms.ContainsKey(fileHash) Then
                    sf = Util.FileForms(fileHash)
                    isExist = True
                ElseIf Util.FileForms.Count > 0 Then
                    For Each key As String In Util.FileForms.Keys
                        sf = Util.FileForms(key)
                        If sf IsNot Nothing AndAlso sf.SaveHash = fileHash Then
                            isExist = True
                            Exit For
                        End If
                    Next
                End If

                ' Without a live transfer the entry is drawn as failed, so the pending layouts
                ' only run with a matched sf.
                If Not isExist Then
                    fileMode = "failed"
                End If
            End If

            ' fileType "S" uses the sent-side layouts below; any other value, including the empty
            ' default, uses the second Select. A mode not listed in the chosen Select produces no
            ' card, only the quick-forward markup.
            If fileType = "S" Then
                Select Case fileMode
                    ' Sent or offline card: an image preview, audio player or extension icon, with
                    ' the file name hidden when a preview is shown.
                    Case "file sent", "offline"
                        With html
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            ' Clicking a preview opens the local file. Clicking a generic icon
                            ' goes through OpenOrDownloadFile with the chat key, standard date
                            ' string, hash, escaped names, and the message, file and parent ids.
                            If isValidImage Then
                                .Append("<div class='small_file' style='display:inline;'><img src=""" & encodedUri & """ onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')"" width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                            ElseIf isAudioFile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(encodedUri))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" & extendImg & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                            End If
                            ' Previews are wrapped in s_file_block_size, so the hidden name sits
                            ' inside that block.
                            If isValidImage OrElse isAudioFile Then
                                .Append("<div class='s_file_block_size'>")
                            End If
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImage OrElse isAudioFile, "display:none;", "")).Append(ToHtmlText(extendsImgFileName)).Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            If isValidImage OrElse isAudioFile Then
                                .Append("</div>")
                            End If

                            ' A Download link appears only when the file is not on disk and the
                            ' server stores files (SAVE_FILE_ON_SERVER).
                            If Not isReadyDownload AndAlso SAVE_FILE_ON_SERVER Then
                                .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If
                            .Append("</div>")
                        End With

                    ' Failed-transfer card; its status text is picked from the mode and localised.
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received"

                        With html
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isValidImage Then
                                .Append("<div class='small_file' style='display:inline;'><img src=""" & encodedUri & """  onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" & extendImg & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                            End If

                            Dim msg As String
                            ' Mapping: timeout gives Timeout, nodevices gives No Device Found,
                            ' failed gives Failed, and both cancelled modes give Cancelled.
                            Select Case fileMode
                                Case "timeout"
                                    msg = "Timeout"
                                Case "nodevices"
                                    msg = "No Device Found"
                                Case "failed"
                                    msg = "Failed"
                                Case Else
                                    msg = "Cancelled"
                            End Select
                            .Append("<div class='filename'>").Append(ToHtmlText(extendsImgFileName))
                            .AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(msg))
                            .Append("</div>")

                            ' A missing file with server storage offers Download; otherwise a
                            ' Retry link is shown.
                            If Not isReadyDownload AndAlso SAVE_FILE_ON_SERVER Then

                                .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            Else
                                .Append("<div class='retryfile' style='display:inline;'>")
                                ' This onclick attribute is single-quoted, so its arguments use
                                ' double quotes, and any ' left in fileUri is replaced by &#39;.
                                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" & chatKey & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & Replace(fileUri, "'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>")
                                .Append("</div>")
                            End If
                            .Append("</div>")
                        End With
                    ' Sent-side progress card for a live transfer. The outer div is c_{fileHash},
                    ' and the container inside is keyed by sf.Hash, as are the progress meter
                    ' (meter-ex_), the preview image (s_) and the cancel calls.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, sf, "", True, #1/1/1900#)

                        Dim cancelImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        With html
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", sf.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isValidImage Then
                                .Append("<div class='small_file' style='display:inline;'><img id='s_" & sf.Hash & "' src=""" & encodedUri & """  onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" & extendImg & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                            End If
                            Dim sepClass As String = String.Empty
                            If isValidImage OrElse isAudioFile Then
                                ' w is the measured name width with a floor of 185: a width of 120
                                ' gives w='185' and a width of 240 gives w='240'.
                                sepClass = String.Format(" w='{0}' ", IIf(fileSize.Width < 185, 185, fileSize.Width))
                            End If

                            .AppendFormat("<div class='single_inline_block' {0}>", sepClass)
                            .Append("<div class='filename'>").Append(ToHtmlText(extendsImgFileName)).Append("</div>").Append(vbCrLf)
                            .Append("<div class='status'>" & ChangeLanguageForText("Sending...") & "</div><br />").Append(vbCrLf)
                            ' Sending progress bar
                            .Append("<div class='sending'>")
                            .Append("<div class='meter-container'>").Append(vbCrLf) 'This the meter itself.
                            .Append("<div class='meter-wrap' id='meter-ex_" & sf.Hash & "' >").Append(vbCrLf) 'This the fill animation element .related to .meter-value
                            .Append("<div class='meter-value'>").Append(vbCrLf) 'Holds the value when the animation is complete, also used to calculate the progress step.
                            .Append("<div class='meter-text'>0%</div>").Append(vbCrLf) ' Do not remove! (JQueryUI compatibility)
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            ' Cancel button
                            .Append("<div class='cancel_file' >").Append(vbCrLf)
                            ' Cancel updates the page first through cancelsendingfile, then
                            ' notifies the host through CancelSendingFile, both with sf.Hash.
                            .Append("<img src=""" & cancelImg & """  onclick=""javascript:cancelsendingfile('" & sf.Hash & "');window.external.CancelSendingFile('" & sf.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>")
                            ' Retry link for failed files
                            .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                            .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" & chatKey & """,""" & ToStandardDateString(createdTime) & """, """ & sf.SaveHash & """, """ & Replace(fileUri, "'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)
                            .Append("</div>")
                            .Append("</div>")
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                        End With
                    ' Completed-file card on the sent side, with mouse-over handlers for the
                    ' open-folder controls.
                    Case "file received"
                        With html
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isValidImage Then
                                .Append("<div class='small_file' style='display:inline;'><img src=""" & encodedUri & """  onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                            ElseIf isAudioFile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(encodedUri))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" & extendImg & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                            End If
                            Dim sepClass As String = String.Empty
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImage OrElse isAudioFile, "r_file_block_size", ""), sepClass)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImage OrElse isAudioFile, "display:none;", "")).Append(ToHtmlText(extendsImgFileName)).Append("</div><br />")

                            ' When the file exists, Open, Open Folder and Move actions are shown;
                            ' otherwise only a Download link appears.
                            If isReadyDownload Then

                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isValidImage OrElse isAudioFile, "", "display:block;")).Append(vbCrLf)

                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"">" & ChangeLanguageForText("Open") & "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">" & ChangeLanguageForText("Open Folder") & "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">" & ChangeLanguageForText("Move") & "</span>").Append(vbCrLf)

                                .Append("</div>").Append(vbCrLf)

                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If

                            .Append("</div>")
                            .Append("</div>")
                        End With
                End Select
            Else
                ' Second Select, for any fileType other than "S". Only the three failure modes,
                ' pending and file received produce a card here; nodevices, cancelled sent, file
                ' sent and offline produce none.
                Select Case fileMode
                    ' Receiving-side failure card. Unlike the sent side it offers Download in
                    ' every case, regardless of SAVE_FILE_ON_SERVER or whether the file exists.
                    Case "cancelled received", "timeout", "failed"
                        With html
                            Dim msg As String
                            Select Case fileMode
                                Case "timeout"
                                    msg = "Timeout"
                                Case "failed"
                                    msg = "Failed"
                                Case Else
                                    msg = "Cancelled"
                            End Select
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                            .Append("<div class='file_format'><img src=""" & extendImg & """ /></div>")
                            .Append("<div class='filename'>").Append(ToHtmlText(extendsImgFileName))
                            .AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(msg))
                            .Append("</div>")
                            .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                            .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>")
                        End With
                    ' Receiving progress card. The received, open, cancelled and download blocks
                    ' are all emitted with display:none, and this method shows none of them.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, sf, "", True, #1/1/1900#)

                        Dim cancelImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        With html
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", sf.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            .Append("<div class='file_format'><img src=""" & extendImg & """ onclick='window.external.OpenReceivedFile(""" & fileUri & """)' /></div>")
                            ' The preview img has no src yet; it carries the id s_{sf.Hash}.
                            .Append("<div class='small_file'><img id='s_" & sf.Hash & "' onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')"" onclick='window.external.OpenReceivedFile(""" & fileUri & """)' />").Append("</div>")

                            .AppendFormat("<div class='single_inline_block {0}'>", IIf(isValidImage, "r_file_block_size", ""))
                            .Append("<div class='filename'>").Append(ToHtmlText(extendsImgFileName) & "</div>").Append(vbCrLf)
                            .Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)
                            ' Receiving progress bar
                            .Append("<div class='receiving'>")
                            .Append("<div class='meter-container'>").Append(vbCrLf) 'This the meter itself.
                            .Append("<div class='meter-wrap' id='meter-ex_" & sf.Hash & "'>").Append(vbCrLf) 'This the fill animation element .related to .meter-value
                            .Append("<div class='meter-value'>").Append(vbCrLf) 'Holds the value when the animation is complete, also used to calculate the progress step.
                            .Append("<div class='meter-text'>0%</div>").Append(vbCrLf) ' Do not remove! (JQueryUI compatibility)
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                            ' Cancel button
                            .Append("<div class='cancel_file'>").Append(vbCrLf)
                            .Append("<img src=""" & cancelImg & """ onclick=""javascript:cancelreceivingfile('" & sf.Hash & "');window.external.CancelReceivingFile('" & sf.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                            .Append("</div>")
                            .Append("</div>")
                            ' Received Link
                            .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                            .Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)

                            .Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fileUri & "')"">" & ChangeLanguageForText("Open") & "</span>")
                            .Append("<span class='fsep'>" & "." & "</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            .Append("<span class='fsep'>" & "." & "</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            .Append("</div>")

                            .Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                            .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)

                            ' Download link for user send
                            .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                            ' This Download link uses the display name and sf.SessionID, and
                            ' passes empty message, file and parent ids.
                            .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(extendsImgFileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "', '" & StringHelper.EscapeSingleQuotes(sf.SessionID) & "','','','') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            .Append("</div>")
                            .Append("</div>")
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)
                        End With
                    ' Completed-file card on the receiving side, built like the sent-side file
                    ' received case.
                    Case "file received"
                        With html
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isValidImage Then
                                .Append("<div class='small_file' style='display:inline;'><img src=""" & encodedUri & """  onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                            ElseIf isAudioFile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(encodedUri))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" & extendImg & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                            End If
                            Dim sepClass As String = String.Empty
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImage OrElse isAudioFile, "r_file_block_size", ""), sepClass)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImage OrElse isAudioFile, "display:none;", "")).Append(ToHtmlText(extendsImgFileName)).Append("</div><br />")
                            If isReadyDownload Then

                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isValidImage OrElse isAudioFile, "", "display:block;")).Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"">" & ChangeLanguageForText("Open") & "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">" & ChangeLanguageForText("Open Folder") & "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">" & ChangeLanguageForText("Move") & "</span>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)

                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If
                            .Append("</div>")
                            .Append("</div>")
                        End With
                End Select
            End If
            ' Quick-forward markup is appended after whatever layout was built, or on its own when
            ' no case matched, with the starred state looked up by file hash.
            html.Append(HtmlHelper.GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), isReadyDownload))
            Return html.ToString
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' Clear runs after ToString has produced the returned string, so the result is
            ' unaffected.
            html.Clear()
        End Try
    End Function

    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        ' The day difference from today picks the header. 0 gives Today and 1 gives Yesterday;
        ' anything else, including future dates with negative differences, gives the two-digit day
        ' above the invariant three-letter month.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return "<div class=""dashedline""><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>"
            Case 1
                Return "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
            Case Else
                Return "<div class=""dashedline""><div class=""dateheader""><div class=""datebox""><span class=""datefont"">" & dt.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) & "<br></span><span class=""monthfont"">" & dt.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) & "</span></div></div></div><div class='sep'></div>"
        End Select
    End Function

    Public Function GetDisplaynameHTML(displayName As String, dt As Date, Optional userColor As String = "") As String Implements IChatView.GetDisplaynameHTML
        ' Own-name line with the current-user class, the invariant 12-hour dt attribute and the
        ' full visible time.
        Return "<span  class=""currentusernickname""  dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & ToHtmlText(displayName) & " </span>" & "<span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function

    Public Function GetToUserDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        ' The other party's name line, using the nickname class.
        Return "<span  class=""nickname""  dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' >" & ToHtmlText(displayName) & " </span>" & "<span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>"
    End Function

    Public Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        ' Delegates to the two-argument overload with displayName, dt and userColor.
        Return GetToUserDisplaynameHTML(displayName, dt, userColor)
    End Function

    ''' <summary>
    ''' Appends a file message sent by the current user. The name line uses the client's display
    ''' name and appears only when sameUser is false; it is followed by a spacer, the file bullet
    ''' b_{hash}, the body c_{hash} holding the file HTML and description, and a closing sep.
    ''' </summary>
    Public Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String, sameUser As Boolean, fileDescription As String) As String Implements IChatView.AppendFile
        Dim html As New StringBuilder
        With html
            If Not sameUser Then
                .Append(GetDisplaynameHTML(ExClient.Client().Displayname, sentDate))
            End If
            .Append("<div class='bottom_8_sep'></div>").Append(vbCrLf)
            .AppendFormat("<div id='b_{0}' class='bullet filebullet'>{1}</div>", hash, readImg)
            .Append("<div id='c_" & hash & "' class=""msg_body"">")
            .Append(fileHTML).Append(GetFileDescriptionHtml(fileDescription))
            .Append("</div>").Append(vbCrLf)
            .Append("<div class='sep'></div>").Append(vbCrLf)
        End With
        Return html.ToString()
    End Function

    Public Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        ' Message bodies in this view use the single class msg_body, whatever the display name.
        Return "msg_body"
    End Function


    Public Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "") As Object Implements IChatView.GetBubbleBulletMessage
        ' Bubble layouts produce nothing in this view.
        Return String.Empty
    End Function
    Public Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, bulletStyle As String) As String Implements IChatView.GetBulletMessage
        ' Id "42", class "sent" and style "height:12pt" give <div id='b_42' class='bullet
        ' filebullet sent' style='height:12pt'> wrapped around readImg.
        Return String.Format("<div id='b_{0}' class='bullet filebullet {2}' style='{3}'>{1}</div>", messageID, readImg, bulletClass, bulletStyle)
    End Function

    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBubbleBulletMessage
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the hover popover that lists acknowledgers, with a count badge; it returns Nothing if
    ''' the list cannot be parsed.
    ''' </summary>
    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        Try
            Dim ackUserPopup As New StringBuilder
            Dim acklist As New StringBuilder
            Dim numOfAck As Int16

            If Not String.IsNullOrEmpty(ackUsers) Then
                ' ackUsers is a semicolon list of name||time pairs, and empty segments such as a
                ' trailing ';' are skipped. "userA||t1;userB||t2;" gives two list items and a
                ' count of 2. An entry without "||" has no second part, so indexing it throws and
                ' the whole popover is lost.
                For Each user As String In ackUsers.Split(";"c)
                    If Not String.IsNullOrEmpty(user) Then
                        numOfAck += 1
                        Dim ackDetail = Split(user, "||")
                        acklist.Append("<li Class='ack-item'>")
                        acklist.AppendFormat("<span Class='ack-user'>{0}</span>", ToHtmlText(ackDetail(0)))
                        ' The time part is parsed by ToDateTime and shown in short date-time
                        ' format.
                        acklist.AppendFormat("<span Class='ack-Date'>{0}</span>", ToShortDateTimeFormat(OM.Common.Modcommon.ToDateTime(ackDetail(1))))
                        acklist.Append("</li>")
                    End If
                Next
            End If

            Dim userKey As String = String.Empty
            If xArg IsNot Nothing Then
                userKey = xArg.Key
            End If
            ' The container shows and hides the au_{messageID} popover through showackusers(key,
            ' id, 10) and hideackusers.
            ackUserPopup.AppendFormat("<div class='popover-container' onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')"">", messageID, userKey)
            ' The count badge is blank when nobody has acknowledged, and hidden outside group
            ' mode.
            ackUserPopup.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>", IIf(numOfAck > 0, numOfAck, ""), IIf(isGroupChat = False, "display:none", ""))
            ackUserPopup.AppendFormat("<div id='au_{0}' class='popover right' style='display: none;'>", messageID)
            ackUserPopup.Append("<div class='arrow'></div>")
            ackUserPopup.Append("<div class='popover-content'>")
            ackUserPopup.Append("<ul class='ack-list'>")
            ackUserPopup.Append(acklist.ToString)
            ackUserPopup.Append("</ul>")
            ackUserPopup.Append("</div>") 'content popover
            ackUserPopup.Append("</div>") 'popover
            ackUserPopup.Append("</div>") 'container

            Return ackUserPopup.ToString

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function
    ''' <summary>
    ''' Builds the ack status span a_{id} around the given badge image. In group mode, or for own
    ''' (s-*) badges, it also adds the acknowledger popover and hover handlers. The badge class read
    ''' from ackImg drives the title and the visibility.
    ''' </summary>
    Public Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBulletMessage
        Dim AckClassname As String = StringHelper.GetClassnameFromHTML(ackImg)
        Dim ackUserHtml As String = String.Empty
        ' r-inactive badges start hidden; a non-empty acknowledger list below makes them visible
        ' again.
        Dim acknoResp As String = IIf(AckClassname = "r-inactive", "display:none", "")
        Dim acknowledgeEvent As String = String.Empty
        Dim title As String = String.Empty

        ' Received badges are titled Acknowledged and s-inactive badges Request Acknowledgement;
        ' s-active gets no title.
        If String.Equals(AckClassname, "r-inactive") OrElse String.Equals(AckClassname, "r-active") Then
            title = ChangeLanguageForText("Acknowledged")
        ElseIf String.Equals(AckClassname, "s-inactive") Then
            title = ChangeLanguageForText("Request Acknowledgement")
            ' Outside group mode an s-inactive badge drops any acknowledger list, so its popover
            ' below lists nobody.
            If Not isGroupChat Then
                ackUsers = String.Empty
            End If
        End If


        ' Group mode and own badges get the popover, with hover events bound to the same message
        ' id and chat key.
        If isGroupChat OrElse String.Equals(AckClassname, "s-inactive") OrElse String.Equals(AckClassname, "s-active") Then
            'Acknowledgement users
            ackUserHtml = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)

            ' A non-empty list clears the hidden style, so even an r-inactive badge shows once
            ' someone has acknowledged.
            If Not String.IsNullOrEmpty(ackUsers) Then
                acknoResp = String.Empty
            End If

            Dim userKey As String = String.Empty
            If xArg IsNot Nothing Then
                userKey = xArg.Key
            End If
            acknowledgeEvent = String.Format("onmouseover=""javascript: showackusers('{1}','{0}', 10)"" onmouseout=""javascript: hideackusers('{0}')""", messageID, userKey)

        End If
        ' Slots: {0} id, {1} badge image, {3} extra class, {4} inline style, {5} popover placed
        ' after the span, {6} hover handlers, {7} title. Id 42 with an r-active badge outside
        ' group mode gives span a_42 with class 'ack-status ', an empty style, the localised
        ' Acknowledged title and no popover.
        Return String.Format("<span id='a_{0}' class='ack-status {3}' {6} style='{4}' title='{7}'>{1}</span>{5}", messageID, ackImg, tableName, className, acknoResp, ackUserHtml, acknowledgeEvent, title)

    End Function
    ''' <summary>
    ''' Works out which message a right-click in the log viewer hit and shows the matching menu
    ''' entries. It climbs from the clicked element to the message container according to tag and
    ''' class and reads the id through Actions.GetViewlogMessageDetails. When a time is known, it
    ''' looks up the stored log row to decide whether Reply privately applies. It returns False when
    ''' the click gets no message menu or an exception occurs; messageID receives the resolved id.
    ''' </summary>
    Public Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowViewLogCURDMenu
        Try
            Dim el As mshtml.IHTMLElement = pEvtObj.srcElement
            Dim className As String
            Dim tagName As String
            Dim IsImageFile As Boolean
            Dim messageDetail As MessageDetails
            Dim messageTime As String
            ' Text inside pre or p elements is treated as a click on their parent.
            Select Case el.tagName.ToUpper
                Case "P", "PRE"
                    el = el.parentElement
            End Select

            If String.IsNullOrEmpty(el.tagName) Then
                Return False
            End If
            ' A missing class attribute becomes an empty string, so the Contains tests below work
            ' on it.
            className = el.getAttribute("classname")
            If className Is Nothing Then
                className = String.Empty
            End If
            className = className.Trim
            Dim IsGroupChatReply As Boolean = False
            ' Clicks inside notification blocks are normalised to the notify_container element,
            ' two levels up or one level for a plain notify child, so the branch below reads its
            ' id.
            If className.Contains("notify-context") Then
                If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                    If el.parentElement.parentElement.className.Contains("notify_container") Then
                        el = el.parentElement.parentElement
                        className = "notify_container"
                    End If
                ElseIf className.Contains("notify_container") Then
                    className = "notify_container"
                ElseIf className.Contains("notify") AndAlso el.parentElement.className.Contains("notify_container") Then
                    el = el.parentElement
                    className = "notify_container"
                End If
            End If
            tagName = el.tagName.ToLower
            ' Links sit two levels inside the message, so the details come from the grandparent.
            If tagName.Equals("a") Then
                messageDetail = Actions.GetViewlogMessageDetails(vlog, el.parentElement.parentElement)
                messageID = messageDetail.MessageId
            Else
                ' Handles clicks on a body or on an emoji inside it. With no innerText the element
                ' holds only markup; for an emoji the grandparent is used, and its outer HTML is
                ' parsed into a document for the details lookup.
                If Not className Is Nothing AndAlso _
                    (className.ToLower = "msg_body" OrElse className.ToString.Contains("icon-emoji")) Then
                    If el.innerText Is Nothing Then
                        If className.ToString.Contains("icon-emoji") Then
                            el = el.parentElement.parentElement
                        End If
                        messageDetail = Actions.GetViewlogMessageDetails(vlog, vlog.GetIHtmlDocument(el.outerHTML))
                        messageID = messageDetail.MessageId
                        messageTime = messageDetail.MessageTime
                        ' When the element yields no time, the parent's details supply it.
                        If messageDetail.MessageTime Is Nothing Then
                            messageTime = Actions.GetViewlogMessageDetails(vlog, el.parentElement).MessageTime
                        End If
                    Else
                        ' The removed-message placeholder gets only the general viewer menu and
                        ' False, so no message actions are offered.
                        If el.innerText.Trim.Equals("This message has been removed") Then
                            vlog.mnuViewLog1.Show(vlog.webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
                            Return False
                        End If
                        messageDetail = Actions.GetViewlogMessageDetails(vlog, el)
                        messageID = messageDetail.MessageId
                        messageTime = messageDetail.MessageTime
                        If messageDetail.MessageTime Is Nothing Then
                            messageTime = Actions.GetViewlogMessageDetails(vlog, el.parentElement).MessageTime
                        End If
                    End If
                ElseIf className = "reply_message" Then 'reply message
                    ' Reply quotes sit three levels inside their message; without an id there the
                    ' click is ignored.
                    messageID = el.parentElement.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If

                    messageDetail = Actions.GetViewlogMessageDetails(vlog, el.parentElement.parentElement.parentElement)
                    messageID = messageDetail.MessageId

                ElseIf tagName = "img" OrElse className = "forward_message" OrElse className = "reply_container" OrElse tagName = "audio" Then
                    ' Images, forwarded blocks, reply containers and audio sit two levels inside
                    ' the message; only img marks the click as a file, which enables Open Folder
                    ' and Move.
                    IsImageFile = tagName.Equals("img")
                    messageID = el.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If

                    messageDetail = Actions.GetViewlogMessageDetails(vlog, el.parentElement.parentElement)
                    messageID = messageDetail.MessageId

                ElseIf className = "filename" Then
                    ' For file names the message id is the grandparent id minus its c_ prefix. No
                    ' time is read, so Reply privately keeps its current visibility.
                    IsImageFile = True
                    messageID = el.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If
                    messageID = messageID.Replace("c_", "")
                ElseIf className = "notify_container" Then
                    ' Notification containers use their own id, and IsGroupChatReply then blocks
                    ' Reply privately.
                    messageID = el.getAttribute("id")
                    messageID = messageID.Replace("c_", "")
                    IsGroupChatReply = True
                    messageDetail = Actions.GetViewlogMessageDetails(vlog, el)
                    messageTime = messageDetail.MessageTime
                ElseIf Not el.parentElement Is Nothing AndAlso el.parentElement.getAttribute("classname") = "reply" Then
                    Return False
                End If
            End If

            ' Fallback: the parent's id, except the greybk and whitebk background ids, which mean
            ' no message.
            If String.IsNullOrEmpty(messageID) Then
                messageID = el.parentElement.getAttribute("id")
                If Not messageID Is Nothing Then
                    Select Case messageID
                        Case "greybk", "whitebk"
                            messageID = String.Empty
                        Case Else
                            messageID = messageID.Replace("c_", "")
                    End Select
                End If
            End If
            ' With an id, the star, forward and reply entries are made visible; Reply privately is
            ' the only entry this method ever hides.
            If Not String.IsNullOrEmpty(messageID) Then
                vlog.mnustarredmessage.Visible = True
                vlog.mnuSepForward.Visible = True
                vlog.mnuForward.Visible = True
                vlog.mnuReplyMessage.Visible = True
                If Not String.IsNullOrEmpty(messageTime) Then
                    ' The log row is fetched from the table for the message's date, given by
                    ' CTableName of messageTime.
                    Dim ul As OM.OMDB.DTO.UserLog = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(CDate(messageTime)), 0, messageID, "", False, False, False, 0)
                    ' Nullable result: no row gives False and IsGroupChat True gives True.
                    ' Otherwise, if IsChatRoom is set, a room gives True and a non-room gives the
                    ' row's IsGroupChat (False or Nothing); if IsChatRoom is Nothing the result is
                    ' Nothing. IsGroupChat Nothing with IsChatRoom True gives True; False with
                    ' False gives False.
                    Dim isGroupChat As Boolean? = If(ul Is Nothing, False, If(ul.IsGroupChat IsNot Nothing AndAlso ul.IsGroupChat = True, True, If(ul.IsChatRoom IsNot Nothing, If(ul.IsChatRoom = True, True, ul.IsGroupChat), Nothing)))

                    ' AndAlso on nullable values keeps Nothing when the left side is Nothing and
                    ' the right is True, and the If below treats Nothing as false, which hides
                    ' Reply privately.
                    isGroupChat = isGroupChat AndAlso Not IsGroupChatReply
                    If isGroupChat Then

                        vlog.mnuReplyPrivateMessage.Visible = True ' Reply privately
                    Else
                        vlog.mnuReplyPrivateMessage.Visible = False ' Reply privately
                    End If
                End If

                If IsImageFile Then
                    vlog.mnuOpenFileFolder.Visible = True
                    vlog.mnuMoveFile.Visible = True
                End If
            End If
            ' Normal completion returns True.
            ShowViewLogCURDMenu = True
        Catch ex As Exception
            Func.LogData(ex)
            ' Any exception jumps to NoAction, past Exit Function, so the result becomes False.
            GoTo NoAction
        End Try
        Exit Function
NoAction:
        ShowViewLogCURDMenu = False
    End Function

    ''' <summary>
    ''' Live-chat version of the menu lookup. It resolves the clicked element to a message and calls
    ''' chatForm.ShowEditMessageMenu with the id, time, sender and bullet class, plus flags for an
    ''' image, the IsOTRMessage result, isVc and cancompare. It returns False for clicks that get no
    ''' message menu, for tab and profile clicks that open the close-tabs menu instead, and on
    ''' exceptions.
    ''' </summary>
    Public Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As mshtml.IHTMLEventObj, ByRef messageID As String) As Boolean Implements TortaTro.IChatView.ShowCURDMenu
        Try
            Dim el As mshtml.IHTMLElement = pEvtObj.srcElement
            Dim className As String
            Dim tagName As String
            Dim IsImageFile As Boolean
            Dim messageDetail As MessageDetails
            Dim isOTRMsg As Boolean
            Dim cancompare As Boolean
            Select Case el.tagName.ToUpper
                Case "P", "PRE"
                    el = el.parentElement
            End Select

            className = el.getAttribute("classname")
            If className Is Nothing Then
                className = String.Empty
            End If
            If Not className Is Nothing Then
                className = className.Trim
            End If

            ' Elements with the class middle get no menu.
            If className = "middle" Then
                Return False
            End If
            tagName = el.tagName.ToLower
            ' Reply names and room ids inside a vc_container, and vc links two levels inside one,
            ' count as clicks on the container. For vc_link the tag is blanked so that the link
            ' branch below does not take it.
            If className = "reply_name" OrElse className = "room-id" Then
                If el.parentElement.className.Contains("vc_container") Then
                    className = "vc_container"
                End If
            ElseIf className = "vc_link" Then
                If el.parentElement.parentElement.className.Contains("vc_container") Then
                    el = el.parentElement
                    className = "vc_container"
                    tagName = String.Empty
                End If
            End If
            If className.Contains("notify-context") Then
                If className.Contains("msg_notify") OrElse className.Contains("nickname") Then
                    If el.parentElement.parentElement.className.Contains("notify_container") Then
                        el = el.parentElement.parentElement
                        className = "notify_container"
                    End If
                ElseIf className.Contains("notify_container") Then
                    className = "notify_container"
                ElseIf className.Contains("notify") AndAlso el.parentElement.className.Contains("notify_container") Then
                    el = el.parentElement
                    className = "notify_container"
                End If
            End If
            ' For links the message details come from two levels up, and an empty id ends with
            ' False.
            If tagName.Equals("a") Then
                messageDetail = Actions.GetMessageDetails(chatForm, el.parentElement.parentElement)
                messageID = messageDetail.MessageId
                If String.IsNullOrEmpty(messageID) Then
                    Return False
                End If
                ' The OTR flag is read from the bullet b_{id} in the live document.
                isOTRMsg = IsOTRMessage(chatForm, messageID)
                chatForm.ShowEditMessageMenu(messageDetail.MessageId, messageDetail.MessageTime, messageDetail.DisplayName, messageDetail.ReadClassName, False, isOTRMsg, False, False)
            Else
                If Not className Is Nothing AndAlso (className.ToLower = "msg_body" OrElse className.ToString.Contains("icon-emoji")) Then
                    If el.innerText Is Nothing Then
                        If className.ToString.Contains("icon-emoji") Then
                            el = el.parentElement.parentElement
                        End If
                        messageDetail = Actions.GetMessageDetails(chatForm, chatForm.GetIHtmlDocument(el.outerHTML))
                        messageID = messageDetail.MessageId
                        isOTRMsg = IsOTRMessage(chatForm, messageID)
                        chatForm.ShowEditMessageMenu(messageDetail.MessageId, messageDetail.MessageTime, messageDetail.DisplayName, messageDetail.ReadClassName, False, isOTRMsg, False, False)
                    Else
                        ' Exact text comparison with the deleted placeholder; a match shows the
                        ' plain receive menu at the click point and returns False.
                        If el.innerText.Equals("This message has been removed") Then
                            chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                            Return False
                        End If
                        messageDetail = Actions.GetMessageDetails(chatForm, el)
                        messageID = messageDetail.MessageId
                        isOTRMsg = IsOTRMessage(chatForm, messageID)
                        chatForm.ShowEditMessageMenu(messageDetail.MessageId, messageDetail.MessageTime, messageDetail.DisplayName, messageDetail.ReadClassName, False, isOTRMsg, False, False)
                    End If
                ElseIf className.Contains("my-user-photo") Then
                    ' Profile pictures and tab names in the tab strip set CLOSECHAT_KEY from their
                    ' container id, with the profile_ or tab_ prefix removed, and open the
                    ' close-tabs menu instead.
                    CLOSECHAT_KEY = CStr(el.parentElement.getAttribute("id")).Replace("profile_", "")
                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf className.Contains("user-name") Then
                    CLOSECHAT_KEY = CStr(el.parentElement.parentElement.getAttribute("id")).Replace("tab_", "")
                    chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                    Return False
                ElseIf tagName = "img" OrElse className = "forward_message" OrElse className = "vc_container" OrElse className = "notify_container" OrElse tagName = "audio" OrElse tagName = "td" Then

                    ' Handles img, forwarded blocks, vc and notification containers, audio and
                    ' table cells together. An img whose parent is a vc_container counts as a vc
                    ' click rather than an image file.
                    IsImageFile = tagName.Equals("img")
                    Dim isVc As Boolean = className.Equals("vc_container")

                    Dim tempClassName As String
                    If tagName = "img" Then 'photo or vc
                        tempClassName = el.parentElement.getAttribute("classname")
                        If Not String.IsNullOrEmpty(tempClassName) AndAlso tempClassName.Contains("vc_container") Then
                            IsImageFile = False
                        End If
                    End If
                    ' Except for notification containers, which already are the message element
                    ' and set cancompare, the message element is three levels up; if that lands on
                    ' a table, it is two further levels up.
                    If Not className = "notify_container" Then
                        el = el.parentElement.parentElement.parentElement
                    Else
                        cancompare = True
                    End If

                    Dim elTagname As String = el.tagName.ToLower
                    If elTagname = "table" Then
                        el = el.parentElement.parentElement
                    End If
                    ' An element without an id ends with False; otherwise the id is resolved again
                    ' through GetMessageDetails.
                    messageID = el.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If
                    className = el.getAttribute("classname")
                    messageDetail = Actions.GetMessageDetails(chatForm, el)
                    messageID = messageDetail.MessageId
                    isOTRMsg = IsOTRMessage(chatForm, messageID)
                    chatForm.ShowEditMessageMenu(messageDetail.MessageId, messageDetail.MessageTime, messageDetail.DisplayName, messageDetail.ReadClassName, IsImageFile, isOTRMsg, isVc, cancompare)
                ElseIf className = "filename" Then
                    ' File-name clicks set the menu entries directly instead of calling
                    ' ShowEditMessageMenu. Reply privately appears only when the chat key contains
                    ' "conference", and starring is hidden for OTR messages.
                    messageID = el.parentElement.parentElement.getAttribute("id")
                    If String.IsNullOrEmpty(messageID) Then
                        Return False
                    End If
                    messageID = messageID.Replace("c_", "")
                    chatForm.tsSepEditMessage.Visible = True
                    chatForm.mnuReplyMessage.Visible = True
                    If chatForm.Key.Contains("conference") Then
                        chatForm.mnuReplyPrivately.Visible = True
                    Else
                        chatForm.mnuReplyPrivately.Visible = False
                    End If
                    chatForm.mnuForwardMessage.Visible = True
                    isOTRMsg = IsOTRMessage(chatForm, messageID)
                    If isOTRMsg Then
                        chatForm.mnustarredmsg.Visible = False
                    Else
                        chatForm.mnustarredmsg.Visible = True
                    End If
                ElseIf Not el.parentElement Is Nothing AndAlso el.parentElement.getAttribute("classname") = "reply" Then
                    Return False
                End If
            End If
            ShowCURDMenu = True
        Catch ex As Exception
            Func.LogData(ex)
            GoTo NoAction
        End Try
        Exit Function
NoAction:
        ShowCURDMenu = False
    End Function

    Private Shared Function ToHtmlText(value As String) As String
        ' Decodes and then encodes, so text ends up encoded exactly once: "a &amp; b" and "a & b"
        ' both become "a &amp; b", and "<b>" becomes "&lt;b&gt;".
        Return System.Net.WebUtility.HtmlEncode(System.Net.WebUtility.HtmlDecode(value))
    End Function

    ''' <summary>
    ''' Returns True only when the live document has a b_{messageID} bullet whose class contains
    ''' lock_bullet; a missing element or any exception gives False.
    ''' </summary>
    Private Function IsOTRMessage(chatForm As ChatMaster, messageID As String)
        Dim isOTRMsg As Boolean
        Try
            If chatForm.webChat.Document.GetElementById("b_" & messageID) IsNot Nothing Then
                Dim bulletClass As String = chatForm.webChat.Document.GetElementById("b_" & messageID).GetAttribute("classname")
                If Not String.IsNullOrEmpty(bulletClass) AndAlso bulletClass.Contains("lock_bullet") Then isOTRMsg = True
            End If
        Catch ex As Exception

        End Try
        Return isOTRMsg
    End Function

    ''' <summary>
    ''' Puts a clicked message into the send box for editing. It cancels any edit already in
    ''' progress and accepts body, file-name and emotion elements and links inside a body. It then
    ''' highlights the message in the edit colours, stores its id in xArg.EditMsgID, and turns its
    ''' HTML back into plain text, moving any reply quote into xArg.ReplyMessage. The send box
    ''' colours are saved before ChangeSendBoxBGForEdit switches them.
    ''' </summary>
    Public Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement) Implements IChatView.EditLastMessage
        Try
            If element Is Nothing Then
                Exit Sub
            End If
            Dim bk_Type As String
            ' An empty EditMsgID means no edit is active; otherwise the earlier edit is cancelled
            ' before a new one starts. EditMsgID must not be Nothing.
            If Not xArg.EditMsgID.Equals("") Then
                chatForm.CancelEditMessage()
            End If
            Dim EditContent As String = element.InnerHtml
            bk_Type = element.GetAttribute("classname").ToLower()
            ' Deleted placeholders cannot be edited.
            If element.InnerHtml.Equals("This message has been removed") Then
                Exit Sub
            End If
            If bk_Type = "msg_body" OrElse bk_Type = "filename" OrElse bk_Type.StartsWith("emotion") OrElse
                (element.TagName.Equals("A") AndAlso element.Parent.Parent.GetAttribute("classname").ToLower = "msg_body") Then
                ' The highlight style is appended to the element's own style; it starts with ';'
                ' so that it can follow any declarations already there.
                Dim selectCSS As String = String.Format(";background-color:{0}; border-width:1px;border-style:solid;border-color:{1}", FromColor(EDIT_BG_COLOR), FromColor(EDIT_BORDER_COLOR))

                ' For an emotion div the parent is the message body, so the content, the id and
                ' the highlight all come from the parent.
                If bk_Type.StartsWith("emotion") AndAlso element.TagName = "DIV" Then
                    EditContent = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    element.Parent.Style = element.Parent.Style & selectCSS
                Else
                    ' For a link the body is two levels up: its text is taken and its id stored,
                    ' but the highlight goes on the link's direct parent.
                    If element.TagName.Equals("A") Then
                        EditContent = element.Parent.Parent.InnerText
                        xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                        element.Parent.Style = element.Parent.Style & selectCSS
                    Else
                        ' A body containing links but no reply container is reduced to the inner
                        ' text of its first pre element, which drops the link markup.
                        If EditContent.ToLower.Contains("</a") AndAlso Not EditContent.Contains("class=""reply_container""") Then
                            EditContent = StringHelper.GetFirstPreTagInnerText(element)
                        End If
                        xArg.EditMsgID = element.GetAttribute("id")
                        element.Style = element.Style & selectCSS
                    End If
                End If
                ' The send box is cleared before AppendText so that the edit text replaces any
                ' draft.
                chatForm.txtSend.Text = String.Empty
                ' The conversion order matters. Emoji images become symbols, LF becomes CRLF and
                ' pre tags are removed; then the reply quote is captured into xArg.ReplyMessage
                ' before ReplaceReplyMessageToEmpty strips it, and only after that are BR, &gt;
                ' and &lt; unescaped and anchor tags removed. Stripping before capturing would
                ' lose the quote.
                EditContent = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(EditContent))
                EditContent = StringHelper.ReplaceVblfToVbcrlf(EditContent)
                xArg.ReplyMessage = String.Empty
                EditContent = EditContent.Replace(vbCrLf & "<DIV class=emotion>", "<DsIV class=emotion>")
                EditContent = StringHelper.ReplacePREToEmpty(EditContent)
                xArg.ReplyMessage = StringHelper.GetReplyMessage(EditContent)
                EditContent = StringHelper.ReplaceReplyMessageToEmpty(EditContent)
                EditContent = StringHelper.ReplaceBRamp(EditContent)
                EditContent = StringHelper.ReplaceGTamp(EditContent)
                EditContent = StringHelper.ReplaceLTamp(EditContent)
                EditContent = Pathing.RemoveAnchorTag(EditContent)
                chatForm.txtSend.AppendText(EditContent)
                xArg.EditContent = EditContent
                ' The current send box colour is saved, and the chat document's background is
                ' stored as lowercase hex, so R 255, G 128, B 0 gives "#ff8000", before the edit
                ' background is switched on.
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                xArg.SendBoxBackColorRGB = String.Format("#{0:x2}{1:x2}{2:x2}", chatForm.webChat.Document.BackColor.R, chatForm.webChat.Document.BackColor.G, chatForm.webChat.Document.BackColor.B)
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation and marks a message as deleted. On Yes it takes the id from the
    ''' element or its parent, sets messageID to the second underscore-separated piece, switches the
    ''' bullet to the delete look and cancels a matching edit. In certain modes it also replaces the
    ''' text locally and sets deleteInDb. It returns True after a confirmed delete, and False for
    ''' unsupported elements, a No answer or an exception.
    ''' </summary>
    Public Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean) As Boolean Implements TortaTro.IChatView.DeleteMessage
        Try
            If activeElement Is Nothing Then
                GoTo NoAction
            End If
            Dim bk_Type As String = activeElement.GetAttribute("classname").ToLower
            If bk_Type.Contains("msg_body") OrElse bk_Type = "filename" OrElse bk_Type.StartsWith("emotion") OrElse
                (activeElement.TagName.Equals("A") AndAlso activeElement.Parent.Parent.GetAttribute("classname").ToLower = "msg_body") Then
                ' A No answer returns False and leaves messageID, deleteID and deleteInDb as the
                ' caller passed them.
                If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    deleteID = activeElement.GetAttribute("id")
                    If deleteID.Equals("") Then
                        deleteID = activeElement.Parent.GetAttribute("id")
                    End If
                    ' Only the second underscore-separated piece is used: "c_123" gives "123" and
                    ' "c_12_3" gives "12". An id with no underscore throws, and the method returns
                    ' False.
                    messageID = deleteID.Split("_"c)(1)
                    Dim e As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", messageID))
                    ' The bullet gets the edit_bullet class, and its first img gets the class
                    ' delete.
                    If e IsNot Nothing Then
                        e.SetAttribute("className", "bullet edit_bullet")
                        e.GetElementsByTagName("img")(0).SetAttribute("className", "delete")
                    End If
                    If xArg.EditMsgID.Equals(deleteID) Then
                        chatForm.CancelEditMessage()
                    End If
                    Dim messageElement As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)
                    If messageElement IsNot Nothing Then
                        ' The text is replaced here and deleteInDb is set only when
                        ' Is_Above_1_9_40_Server is false, logs are not saved on the server, the
                        ' chat is secure or this is a peer client. Otherwise the page is left
                        ' unchanged and deleteInDb keeps its incoming value.
                        If Not Modcommon.Is_Above_1_9_40_Server() OrElse Not SAVE_LOG_ON_SERVER OrElse chatForm.IsSecureChat(xArg) OrElse ExClient.Client().IsPeerClient = True Then
                            messageElement.InnerText = "This message has been removed"
                            ' Same style string that GetDeleteMessageInlineStyle returns.
                            messageElement.Style = "color: grey;font-size:8pt;font-family: segoe ui;"
                            deleteInDb = True
                        End If
                    End If
                    DeleteMessage = True
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
            GoTo NoAction
        End Try
NoAction:
        DeleteMessage = False
    End Function

    ''' <summary>
    ''' Any class list containing msg_body matches; a Nothing name throws, the exception is
    ''' swallowed and the result is False.
    ''' </summary>
    Public Function IsMatchCss(cssName As String) As Boolean Implements TortaTro.IChatView.IsMatchCss
        Try
            IsMatchCss = cssName.Contains("msg_body")
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds the last message element by counting back through the chat's divs. It normally takes
    ''' the second-to-last div, three back when that one is a status div, five back when it is
    ''' msg_leftgc, and leaves a retryfile div as it is. It returns Nothing when no element is
    ''' found; on an exception the error is logged and whatever element was found so far is
    ''' returned.
    ''' </summary>
    Public Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements TortaTro.IChatView.GetLastMessageElement
        Dim el As HtmlElement = Nothing
        Try
            Dim totalRow As Int16 = ICHAT_TABS.GetDivCount(chatForm, xArg)
            el = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, totalRow - 2)
            If el Is Nothing Then
                Exit Try
            End If
            Dim classTitle As String = el.GetAttribute("classname").ToLower()
            Select Case classTitle.ToLower
                ' An empty case: retryfile keeps the element already chosen.
                Case "retryfile"
                Case Else
                    If classTitle.Equals("status") Then
                        el = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, totalRow - 3)
                    ElseIf classTitle.Equals("msg_leftgc") Then
                        el = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, totalRow - 5)
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return el

    End Function

    ''' <summary>
    ''' Theme colours for reply quotes; with wantThemeColor False the function returns Nothing.
    ''' </summary>
    Public Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements TortaTro.IChatView.GetReplyMessageColor
        Try
            If wantThemeColor Then
                Return New ReplyMessageColorArguments With {
                    .BgColor = FromColor(REPLY_BG_COLOR),
                    .MessageColor = FromColor(FORE_COLOR)
                }
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Forwarded blocks use the same reply background and foreground colours; False gives Nothing.
    ''' </summary>
    Public Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements TortaTro.IChatView.GetForwardMessageColor
        Try
            If wantThemeColor Then
                Return New ReplyMessageColorArguments With {
                    .BgColor = FromColor(REPLY_BG_COLOR),
                    .MessageColor = FromColor(FORE_COLOR)
                }
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' An empty or Nothing description gives "". Otherwise emoji symbols and URLs are converted and
    ''' the result is wrapped in a file-description div as it stands.
    ''' </summary>
    Public Function GetFileDescriptionHtml(description As String) As String Implements TortaTro.IChatView.GetFileDescriptionHtml
        Dim html As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(description) Then

                description = ReplaceEmojiSymbolToImage(description)
                description = Pathing.ConvertUrlsToLinks(description)
                html = String.Format("<div Class='file-description'>{0}</div>", description)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return html
    End Function
    ''' <summary>
    ''' Wraps the user picture in an uphoto div; on an exception the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetUserProfileHtml(U As LUser, displayName As String) As String Implements TortaTro.IChatView.GetUserProfileHtml
        Dim userProfile As String
        Try
            userProfile = String.Format("<div class='uphoto'>{0}</div>", HtmlHelper.GetUserImage(U, "middle", "", displayName))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return userProfile

    End Function

    ''' <summary>
    ''' Log viewer date header. It begins with a sep and the full dd/MM/yyyy date, then shows the
    ''' same Today, Yesterday or day-and-month box as the live chat, using log header classes.
    ''' </summary>
    Public Function GetViewLogDateHeaderBox(dt As Date) As String Implements TortaTro.IChatView.GetViewLogDateHeaderBox
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0

                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</div><div class=""logdate""><div class=""todaylogdateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div>"
            Case 1

                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</div><div class=""logdate""><div class=""logdateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div>"
            Case Else

                Return "<div class='sep'></div><div class=""logdateorange"">" & dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</div><div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" & dt.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) & "<br></span><span class=""monthfont"">" & dt.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) & "</span></div></div></div>"
        End Select
    End Function

    ''' <summary>
    ''' Search results use the bare date box without the header wrappers.
    ''' </summary>
    Public Function GetViewLogSearchDateHeaderBox(dt As Date) As String Implements TortaTro.IChatView.GetViewLogSearchDateHeaderBox
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                Return "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"
            Case 1
                Return "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"
            Case Else
                Return "<div class=""datebox""><span class=""datefont"">" & dt.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) & "<br></span><span class=""monthfont"">" & dt.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) & "</span></div>"
        End Select
    End Function

    ''' <summary>
    ''' View-log version of the file card. Preview and download decisions come from the stored path
    ''' and whether it exists; failure cards get a Download link only for fileType "R", and pending
    ''' is drawn as a failure. Callbacks go to ViewLogDownloadFile and OpenReceivedFile. Exceptions
    ''' are logged and Nothing is returned.
    ''' </summary>
    Public Function GetViewFileLogHtml(chatKey As String, ByVal createdTime As Date, ByVal filename As String,
                                           ByVal filepath As String, ByVal filemode As String, ByVal fromname As String, ByVal filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional fileType As String = "", Optional ByVal messageID As String = "",
                                   Optional ByVal fileID As String = "",
                                   Optional ByVal parentKey As String = "") As String Implements TortaTro.IChatView.GetViewFileLogHtml
        Dim html As New StringBuilder
        HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")


        Dim extendImg As String
        Dim encodedPath As String = String.Empty
        ' The image and audio checks use the original filepath, before an empty path is replaced
        ' by the file name below.
        Dim isValidImage As Boolean = ImageHandler.IsValidImageExtension(filepath)
        Dim previewPath As String
        Dim width As Integer = 200
        Dim height As Integer = 200
        Dim isAudioFile As Boolean
        ' The display name is HTML-encoded once here and then used as-is in text and alt
        ' attributes below.
        Dim extendsImgFileName As String = ToHtmlText(Path.GetFileName(filename))
        Dim isReadyDownload As Boolean = True
        Try
            If Not isValidImage Then
                isAudioFile = ImageHandler.IsAudioFile(filepath)
            End If
            ' encodedPath, the escaped URI, goes into script calls and previewPath, the
            ' Uri(String, Boolean) form, into src attributes, matching fileUri and encodedUri in
            ' GetFileLogHtml. With an empty path neither URI is built.
            If String.IsNullOrEmpty(filepath) Then
                filepath = filename
            Else
                encodedPath = New Uri(filepath).AbsoluteUri
                previewPath = New Uri(filepath, True).AbsoluteUri

            End If
            Dim fileSize As SizeF = Modcommon.GetTextSize(extendsImgFileName)
            ' Apostrophes are handled the same way as in GetFileLogHtml: \' for script arguments,
            ' &#8217; for curly or percent-encoded forms.
            If encodedPath.Contains("'") OrElse encodedPath.Contains("%E2%80%99") OrElse encodedPath.Contains("’") Then
                previewPath = Func.ConvertCharacterToHTML(previewPath)
                encodedPath = encodedPath.Replace("'", "\'")
                encodedPath = encodedPath.Replace("’", "&#8217;")
                encodedPath = encodedPath.Replace("%E2%80%99", "&#8217;")
            End If
            If isValidImage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    OM.Common.ImageHelper.GetAvgSize(imageWidth, imageHeight, width, height)
                Else
                    OM.Common.ImageHelper.GetAvgSize(filepath, width, height)
                End If

            End If

            extendImg = ImageHandler.GetExtensionImgString(filepath)
            Dim extendsImgFileNameSrv As String = Path.GetFileName(extendImg)

            ' A missing file turns off the preview and marks the entry as not downloaded.
            If Not System.IO.File.Exists(filepath) Then
                isValidImage = False
                isReadyDownload = False
                isAudioFile = False
            End If
            filemode = filemode.ToLower
            Dim msg As String
            Select Case filemode
                Case "file sent", "offline"

                    With html
                        .AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", filehash).Append(vbCrLf)

                        If isValidImage Then
                            .Append("<div class='small_file' style='display:inline;'><img src=""" & previewPath & """ onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')"" alt=""" & extendsImgFileName & """ width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" />").Append("</div>")

                        ElseIf isAudioFile Then

                            .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(previewPath))
                            .Append("</div>")

                        Else
                            .Append("<div class='file_format'><img src=""" & extendImg & """ alt=""" & extendsImgFileName & """ onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" /></div>")
                        End If
                        If isValidImage OrElse isAudioFile Then
                            .Append("<div class='s_file_block_size'>")
                        End If
                        .AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImage OrElse isAudioFile, "display:none;", "")).Append(extendsImgFileName).Append(vbCrLf)
                        .Append("</div>").Append(vbCrLf)

                        If isValidImage OrElse isAudioFile Then
                            .Append("</div>")
                        End If

                        If Not isReadyDownload AndAlso SAVE_FILE_ON_SERVER Then

                            .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)

                            .Append("<div class='status'></div>")
                            .Append("</div>").Append(vbCrLf)

                        End If
                        .Append("</div>")
                    End With


                ' Pending entries are drawn with the failure cards, and the status mapping below
                ' labels them Failed.
                Case "cancelled received", "cancelled sent", "timeout", "failed", "nodevices", "pending"

                    With html
                        .AppendFormat("<div id='{0}' class='file_container'>", filehash).Append(vbCrLf)

                        If isValidImage Then
                            .Append("<div class='small_file' style='display:inline;'><img src=""" & previewPath & """ onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')"" alt=""" & extendsImgFileName & """ width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" />").Append("</div>")
                        Else
                            .Append("<div class='file_format'><img src=""" & extendImg & """ alt=""" & extendsImgFileName & """ onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" /></div>")
                        End If
                        Select Case filemode
                            Case "timeout"
                                msg = "Timeout"
                            Case "nodevices"
                                msg = "No Device Found"
                            Case "failed", "pending"
                                msg = "Failed"
                            Case Else
                                msg = "Cancelled"
                        End Select
                        .Append("<div class='filename'>").Append(extendsImgFileName)
                        .AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(msg))
                        .Append("</div>").Append(vbCrLf)
                        ' Only received entries (fileType "R") get a Download link on failure
                        ' cards.
                        If fileType = "R" Then
                            .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")

                            .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                            .Append("</div>").Append(vbCrLf)
                        End If
                        .Append("</div>")
                    End With
                Case "file received"

                    With html
                        .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)'>", filehash).Append(vbCrLf)

                        If isValidImage Then
                            .Append("<div class='small_file' style='display:inline;'><img src=""" & previewPath & """ onerror=""javascript:errorimage(this, '" & extendsImgFileNameSrv & "')"" alt=""" & extendsImgFileName & """ width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" />").Append("</div>")
                        ElseIf isAudioFile Then
                            .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(previewPath))
                            .Append("</div>")
                        Else
                            .Append("<div class='file_format'><img src=""" & extendImg & """ alt=""" & extendsImgFileName & """ onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"" /></div>")
                        End If
                        Dim sepClass As String = String.Empty
                        ' Only images, not audio, get r_file_block_size here.
                        .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImage, "r_file_block_size", ""), sepClass)
                        .AppendFormat("<div class='filename' style='{0}'>", IIf(isValidImage OrElse isAudioFile, "display:none;", "")).Append(extendsImgFileName).Append("</div><br />")

                        If isReadyDownload Then

                            .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isValidImage OrElse isAudioFile, "", "display:block;")).Append(vbCrLf)

                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & encodedPath & "')"">" & ChangeLanguageForText("Open") & "</span>").Append(vbCrLf)
                            .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & encodedPath & "')"">" & ChangeLanguageForText("Open Folder") & "</span>").Append(vbCrLf)
                            .Append("<span class='fsep'>" & "." & "</span>").Append(vbCrLf)
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & encodedPath & "')"">" & ChangeLanguageForText("Move") & "</span>").Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)

                        Else
                            .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            .Append("<div class='status'></div>")
                            .Append("</div>").Append(vbCrLf)
                        End If
                        .Append("</div>")
                        .Append("</div>")
                    End With

            End Select

            Return html.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Announcement header: type "R" reads "From" and anything else "To"; the time comes from
    ''' ToShortTimeString, so it follows the current culture.
    ''' </summary>
    Public Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As Date, type As String) As String Implements TortaTro.IChatView.GetViewLogAnnouncementDisplayname
        Dim text As String
        If type.Equals("R") Then
            text = "   Announcement From: "
        Else
            text = "   Announcement To: "

        End If
        Return "<div id=""" & bgID & """ class='" & bgColor & "'><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png", "", "bottom", "") & text & ToHtmlText(fromName) & "</span> <span Class=""msg_timeannounce"">" & dt.ToShortTimeString() & "</span></div><br />"
    End Function

    ''' <summary>
    ''' Mail header; a CC line is added only for a non-empty ccName, and the whole block sits inside
    ''' the bgID div.
    ''' </summary>
    Public Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As Date, Optional ccName As String = "", Optional type As String = "") As String Implements TortaTro.IChatView.GetViewLogMailDisplayname
        Dim text As String
        If type = "R" Then 'received
            text = "   Mail From: "
        Else
            text = "   Mail To: "
        End If
        Return "<div id=""" & bgID & """>" &
                   "<div class='bottom_8_sep'></div>" &
                   "<span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", "", "bottom", "") & text & ToHtmlText(fromName) & "</span> <span class=""msg_timeannounce"">" & dt.ToShortTimeString() & "</span>" &
                   IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">   Mail CC: " & ToHtmlText(ccName) & "</div>", "") &
               "</div>" &
               "<br />"
    End Function

    ''' <summary>
    ''' Log header for a one-to-one partner, with the picture looked up by user id.
    ''' </summary>
    Public Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String Implements TortaTro.IChatView.GetViewlogDisplaynameHTML
        Return "<br /><div id=""" & bgID & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(UserCollection.GetUser(userID), "middle", "", "") & "   " & ToHtmlText(displayName) & "</div></div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Announcement body; the attachments line, when present, is a separate div carrying the same
    ''' bgID.
    ''' </summary>
    Public Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements TortaTro.IChatView.GetViewLogAnnouncement
        Return (IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched""> Files Attached : " & attachedFiles & "</div>", "")) &
               "<div id=""" & bgID & """><span class=""bullet"">" & readImg & "</span><span draggable=""false"" class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"
    End Function

    ''' <summary>
    ''' Mail body: the subject line, optional attachments, then the bullet and the c_{messageID}
    ''' body.
    ''' </summary>
    Public Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements TortaTro.IChatView.GetViewLogMail
        Return "<div id=""" & bgID & """>" &
               "<div id=""" & bgID & """ draggable=""false"" class=""msg_body""> Subject : " & subject & "</div><br />" &
               IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ class=""msg_body""> Files Attached: " & attachedFiles & "</div><br />", "") &
               "<span class=""bullet"">" & readImg & "</span>" &
               "<span draggable=""false""  class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"

    End Function

    ''' <summary>
    ''' Voice-call line for the log, followed by a sep.
    ''' </summary>
    Public Function GetViewLogVoice(bgID As String, content As String, dt As Date) As String Implements TortaTro.IChatView.GetViewLogVoice
        Return "<div id=""" & bgID & """ class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</div></div><div class='sep'></div>"

    End Function

    ''' <summary>
    ''' One log message wrapped in the bgID div with timing and sender attributes. The name line
    ''' appears only when sameUser is false, with the current-user or nickname class chosen by
    ''' BrowserHelper.IsCurrentUser. The starred marker after the body gets starred-s when sameUser
    ''' is true.
    ''' </summary>
    Public Function GetViewLogMessage(bgID As String, sameUser As Boolean, fromName As String, dt As Date, fileSep As String, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional userColor As String = "", Optional type As String = "") As String Implements TortaTro.IChatView.GetViewLogMessage
        Dim starredHTML As String = String.Empty
        Dim IsCurrentUser As Boolean = BrowserHelper.IsCurrentUser(fromName, type)
        If isstarredmsg Then
            starredHTML = GetStarredMessage(messageID, CStr(IIf(sameUser, "starred-s", "")))
        End If
        Return "<div id=""" & bgID & """" & GetTmArg(dt) & GetUnArg(fromName) & """>" &
               IIf(Not sameUser, "<span class=""" & IIf(IsCurrentUser, "currentusernickname", "nickname") & """ dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "'> " & ToHtmlText(fromName) & " </span>" & "<span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "") &
               fileSep &
               "<span class=""bullet" & editbullet & fileBullet & """>" & readImg & "</span>" &
               "<div draggable=""false"" class=""msg_body"" id='c_" & messageID & "' >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & "</div>" &
               starredHTML &
               "</div><div class='sep'></div>"
    End Function
    Public Function GetViewlogGroupchatDisplayname(bgID As String, logo As String, users As String) As String Implements TortaTro.IChatView.GetViewlogGroupchatDisplayname
        ' Group log header; the logo and users text are inserted as given.
        Return "<div id=""" & bgID & """><div  class=""logfromName"">" & logo & "   " & users & "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(bgID As String, content As String, fromName As String, dt As DateTime) As String Implements TortaTro.IChatView.GetViewlogGroupchatRightSideMessage
        ' Delegates to the right-side notice builder used by the history renderers, with bgID as
        ' the id.
        Return BrowserHelper.GetRightSideHtml(content, Modcommon.IsTaskMsg(content), dt, fromName, bgID)
    End Function

    ''' <summary>
    ''' Group log message, built like GetViewLogMessage except that the name colour comes from the
    ''' Gcolor table and there is no file separator or trailing sep.
    ''' </summary>
    Public Function GetViewLogGroupchatMessage(bgID As String, sameUser As Boolean, fromname As String, dt As Date, Gcolor As Hashtable, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "") As String Implements TortaTro.IChatView.GetViewLogGroupchatMessage
        Dim starredHTML As String = String.Empty
        If isstarredmsg Then
            starredHTML = GetStarredMessage(messageID, CStr(IIf(sameUser, "starred-s", "")))
        End If
        Return "<div id=""" & bgID & """" & GetTmArg(dt) & GetUnArg(fromname) & """>" &
               IIf(Not sameUser, "<span class=""nickname"" dt='" & dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' style='color:" & Gcolor(fromname) & "' >" & ToHtmlText(fromname) & " </span>" & "<span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "") &
               "<span class=""bullet" & editbullet & fileBullet & """>" & readImg & "</span>" &
               "<div class=""msg_body"" id='c_" & messageID & "' >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & "</div>" &
               starredHTML &
               "</div> "
    End Function

    Public Function GetWebTabCSS() As String Implements TortaTro.IChatView.GetWebTabCSS
        ' The tab CSS comes from the compact-view builder in ICHAT_TABS.
        Return ICHAT_TABS.GetCompactViewWebTabCSS()
    End Function

    ''' <summary>
    ''' Turns copied chat HTML into plain text. It splits on sep dividers, pulls the text, name and
    ''' time out of each piece with regexes, and writes "name  time" headers followed by the message
    ''' lines. txtMsg comes back unchanged when there are fewer than two pieces, nothing is parsed,
    ''' or an exception occurs.
    ''' </summary>
    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements TortaTro.IChatView.FormatCopyMessage
        Try
            ' The separator is matched literally as <DIV class="sep"></DIV>, so the HTML passed in
            ' must use exactly that case and quoting.
            Dim arrMessage() As String = Split(htmlMsg, "<DIV class=""sep""></DIV>")
            If arrMessage.Count < 2 Then
                Exit Try
            End If
            Dim messageDetail As New StringBuilder
            Dim lastuser, lasttime As String
            ' Named groups: msg from the first pre element, name from the first nickname or
            ' currentusernickname span, and time from the first msg_time span in each piece.
            Dim pattern As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
            Dim patternDisplayname As String = "<span\s*class=""?(currentusernickname|nickname)""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
            Dim patternDate As String = "<span\s*class=""?msg_time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
            Dim txtmessage, displayName, msgTime As String
            For Each line In arrMessage
                txtmessage = String.Empty
                displayName = String.Empty
                msgTime = String.Empty
                txtmessage = StringHelper.GetRegexValue(line, pattern, "msg")
                displayName = StringHelper.GetRegexValue(line, patternDisplayname, "name")
                msgTime = StringHelper.GetRegexValue(line, patternDate, "time")
                If Not String.IsNullOrEmpty(txtmessage) Then
                    txtmessage = txtmessage.Replace(Chr(10), vbCrLf)
                    txtmessage = StringHelper.ReplaceLinksToUrl(txtmessage)
                    txtmessage = StringHelper.ReplaceEmojiToEmpty(txtmessage)
                    txtmessage = RegexHelper.RemoveHTMLTag(txtmessage)
                    txtmessage = StringHelper.ReplaceGTamp(txtmessage)
                    txtmessage = StringHelper.ReplaceLTamp(txtmessage)
                End If
                If Not String.IsNullOrEmpty(txtmessage) Then
                    ' A piece with text but no name takes the name and time from an earlier piece
                    ' that had a name and no text. The pieces "name A, time T" and "text hi" give
                    ' "A  T" followed by "hi".
                    If String.IsNullOrEmpty(displayName) Then
                        displayName = lastuser
                        msgTime = lasttime
                    End If
                    If Not String.IsNullOrEmpty(displayName) Then
                        displayName = displayName.Trim.Replace(vbCrLf, "")
                        msgTime = msgTime.Trim.Replace(vbCrLf, "")
                        ' A blank line separates each new header from the message before it.
                        If messageDetail.Length > 0 Then messageDetail.Append(vbCrLf)
                        messageDetail.AppendFormat("{0}  {1}", displayName, msgTime).Append(vbCrLf)
                    End If
                    messageDetail.Append(txtmessage).Append(vbCrLf)
                    ' The held name is used once; later pieces with text but no name get no
                    ' header.
                    lastuser = String.Empty
                    lasttime = String.Empty
                ElseIf Not String.IsNullOrEmpty(displayName) Then
                    lastuser = displayName
                    lasttime = msgTime
                End If

            Next

            If messageDetail.Length > 0 Then

                ' Drops the final CRLF, so "A  T\r\nhi\r\n" becomes "A  T\r\nhi".
                messageDetail.Remove(messageDetail.Length - 2, 2)
                txtMsg = messageDetail.ToString
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return txtMsg

    End Function

    Public Function GetDeleteMessageInlineStyle() As String Implements TortaTro.IChatView.GetDeleteMessageInlineStyle
        ' Same style that DeleteMessage applies to removed messages.
        Return "color: grey;font-size:8pt;font-family: segoe ui;"
    End Function

    ''' <summary>
    ''' Builds the reply and forward theme rules as text. Each string added to the XElement becomes
    ''' text content, and Value returns it all joined. The result is a .reply rule with a 3px left
    ''' border and background colour and a .forward rule with a 3px left border, the three colours
    ''' coming from FromColor.
    ''' </summary>
    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        Dim root As New XElement("css")
        root.Add(vbLf & ".reply {" & vbLf & "border-left:3px solid ")
        root.Add(FromColor(REPLY_LEFT_COLOR))
        root.Add(";" & vbLf & "background-color:")
        root.Add(FromColor(REPLY_BG_COLOR))
        root.Add(";" & vbLf & "}" & vbLf & ".forward{" & vbLf & "border-left: 3px solid ")
        root.Add(FromColor(FORWARD_LEFT_COLOR))
        root.Add(";" & vbLf & "}" & vbLf & vbLf & "                        ")
        Return root.Value
    End Function
End Class
