' Builds and sends outgoing chat messages for the current chat tab and renders the local copy of
' each one. Call, seal and acknowledgement senders build a protocol Message and pass it to Send,
' which normalises the body, stamps a fresh Id, formatting, acknowledgement and mention
' attributes, and then hands it to OutgoingMessage before transmitting. SendEditMessage builds a
' replace message and transmits it directly. OutgoingMessage turns a message into HTML for the web
' view, saves it to the log (or to the offline store when not authenticated) and refreshes the
' recent-users grid. The blinking-arrow timer and scroll helpers share the per-tab ExtendsChatArgs
' state obtained through GetExtendsArg.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports OM.Packet.protocol
Imports OM.Common
Imports TortaTro.Modcommon
Imports OM.Packet
Imports OM.File
Imports OM.User
Imports OM.RD


Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Send Message"

    ''' <summary>
    ''' Posts a call summary line into the conversation. In a group chat, _duration is set to True
    ''' after the first post, so the check above stops any later call from posting again for the
    ''' same tab state. sname must match xArg.Vsender, otherwise nothing is sent.
    ''' </summary>
    Public Sub SendVoiceVideocallMessage(Optional ByVal duration As Boolean = False, Optional ByVal sname As String = "", Optional ByVal missedcall As Boolean = False, Optional ByVal callCancelledUser As String = "")

        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ''We skipped the first reply message
            If Not xArg.Vsender.Equals(sname) Then Exit Sub
            If xArg._duration Then Exit Sub

            Dim Msg As New OM.Packet.protocol.client.Message
            Msg.Type = xArg.MessageType
            ' Records who cancelled the call as a "canceller" attribute, only when a name is
            ' given.
            If Not String.IsNullOrEmpty(callCancelledUser) Then Msg.SetAttribute("canceller", callCancelledUser)

            Dim msgid As String = Func.GetUniqueAlphaNumericID()
            CheckNewMessageExists()
            xArg.CallEndTime = Now.ToLocalTime
            Dim timeSpentOnCall As TimeSpan
            ' A start time whose year is 1900 or earlier is treated as never set, so the duration
            ' is dropped and the shorter "Call from" text is used instead.
            If xArg.CallStartTime.Year > 1900 Then
                timeSpentOnCall = xArg.CallEndTime.Subtract(xArg.CallStartTime)
            Else
                duration = False
            End If

            ' Only the Minutes and Seconds components are used, zero-padded. For example, a start
            ' of 10:00:00 and an end of 10:02:05 gives "02" and "05", shown as "(02:05)". A call
            ' of 1h 3m 7s shows "(03:07)" because hours are not included.
            Dim mins As String = Format(timeSpentOnCall.Minutes, "00")
            Dim secs As String = Format(timeSpentOnCall.Seconds, "00")

            DisplayDateHeader(xArg.Key, Now, False)

            ' Send assigns its own unique Id later, so this value is replaced before transmission.
            Msg.Id = msgid

            ' Group chats name xArg.Vsender in the text, while one-to-one chats name sname. A
            ' missed call in a one-to-one chat carries no name at all.
            If xArg.IsGroupChat Then
                xArg._duration = True
                If missedcall Then
                    Msg.Body = ChangeLanguageForText("Missed call from " & xArg.Vsender)
                ElseIf Not duration Then
                    Msg.Body = ChangeLanguageForText("Call from " & xArg.Vsender)
                Else
                    Msg.Body = ChangeLanguageForText("Call from") & " " & xArg.Vsender & " (" & mins & ":" & secs & ")"
                End If
            Else
                If missedcall Then
                    Msg.Body = ChangeLanguageForText("Missed call")
                ElseIf Not duration Then
                    Msg.Body = ChangeLanguageForText("Call from") & " " & sname
                Else
                    Msg.Body = ChangeLanguageForText("Call from") & " " & sname & " (" & mins & ":" & secs & ")"
                End If
            End If

            ' The "call" attribute keeps Send from clearing the input box and makes
            ' OutgoingMessage render the entry as a call rather than ordinary text.
            Msg.SetAttribute("call", "1")
            Send(Msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends content as a sealed message, marked by the "seal" attribute, through the normal Send
    ''' pipeline. Any failure, including a missing chat arg, is only logged.
    ''' </summary>
    Public Sub SendSealMessage(content As String)

        Try
            CheckNewMessageExists()

            Dim xArg As ExtendsChatArgs = GetExtendsArg()

            Dim Msg As New OM.Packet.protocol.client.Message
            Msg.Type = xArg.MessageType
            Msg.Body = content
            Msg.SetAttribute("seal", "1")

            Send(Msg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same as the seal path, but it takes the chat arg from the caller and tags the message with
    ''' "ack".
    ''' </summary>
    Public Sub SendAcknowledgementMessage(xArg As ExtendsChatArgs, content As String)

        Try
            CheckNewMessageExists()

            Dim Msg As New OM.Packet.protocol.client.Message
            Msg.Type = xArg.MessageType
            Msg.Body = content
            Msg.SetAttribute("ack", "1")
            Send(Msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends a replacement for an already-sent message. The Id goes into a MessageReplace child,
    ''' and the message is passed straight to ExClient.Client.Send, so Send's new Id, local
    ''' rendering and namespace clearing do not happen here.
    ''' </summary>
    Public Sub SendEditMessage(msgg As String, msgid As String, Optional isTableMessage As Boolean = False)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim id As String = msgid
            Dim rid As String
            Dim replyMessageID As String = String.Empty
            ' The reply Id is looked up only for a non-empty edit. An empty msgg therefore goes
            ' out as a replace with an empty body and no reply wrapping.
            If Not String.IsNullOrEmpty(msgg) Then
                If Not String.IsNullOrEmpty(xArg._replyMessage) Then replyMessageID = StringHelper.GetReplyMessageID(xArg._replyMessage)
            End If
            If msgid.IndexOf("_") > -1 Then ''Remove the unqiue string when editing the message
                ' The part after the first underscore is the Id used for the replacement. For
                ' example, "x9_abc123" becomes "abc123". With two underscores, as in "a_b_c", only
                ' "b" is kept.
                id = msgid.Split("_"c)(1)
            End If
            If Not String.IsNullOrEmpty(msgg) Then
                msgg = StringHelper.ReplaceAmpLT(msgg)
                msgg = StringHelper.ReplaceAmpGT(msgg)
                If CONVERT_TO_NETWORK_PATH Then msgg = Pathing.ConvertUNCPath(msgg)
            End If

            Dim Msg As New OM.Packet.protocol.client.Message
            Msg.Type = xArg.MessageType
            Msg.To = _sendKey
            Msg.XReplace = New OM.Packet.protocol.advanced.MessageReplace
            Msg.XReplace.Id = id
            Msg.Body = msgg
            If Not String.IsNullOrEmpty(replyMessageID) Then
                ' Emoji images are turned back into symbols so the reply details can be parsed.
                ' The stored reply text is then converted back to images before the body is
                ' rebuilt.
                xArg._replyMessage = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(xArg._replyMessage))
                Dim msgobj As OM.Common.JsonMessageDetails = StringHelper.GetReplyMessageDetails(xArg._replyMessage, rid)
                xArg._replyMessage = Modcommon.ReplaceEmojiSymbolToImage(xArg._replyMessage)
                ' For a reply, the body becomes a JSON reply envelope that holds the new text plus
                ' the quoted sender, date and message, with "<br>" turned back into newlines. The
                ' "rid" attribute carries the quoted message Id.
                Msg.Body = StringHelper.GetReplyJsonMessage(msgg, msgobj.Displayname, msgobj.Date, msgobj.Message.Replace("<br>", vbNewLine), msgobj.IsFile, "", "", "", False, "")
                Msg.SetAttribute("rid", replyMessageID)
            End If

            If xArg.IsChatRoom Then
                Msg.SetAttribute("chatroom", "1")
            End If
            If isTableMessage Then Msg.SetAttribute("ishtml", "1")
            ' When acknowledgement mode is active, the edit carries "ack" and
            ' ToggleAcknowledgementMessage is called, just as Send does for new messages.
            If xArg.IsActiveAcknowledgement Then
                Msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage()
            End If

            ExClient.Client.Send(Msg)
            ScrollToBottom(xArg, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is the common send path. The first Try normalises the body; the second Try sets
    ''' attributes, renders locally and transmits. If the first block throws, for example on a null
    ''' Body, sendstr keeps whatever value it reached. An empty result then stops the send at the
    ''' check below.
    ''' </summary>
    Public Overridable Sub Send(msg As OM.Packet.protocol.client.Message, Optional isTableMessage As Boolean = False)
        Dim sendstr As String = String.Empty
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Try
            ' Buzz and call messages are produced by the program itself, so the user's typed text
            ' is left in place for them.
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then txtSend.Text = String.Empty
            Application.DoEvents()

            sendstr = msg.Body.Trim()

            If sendstr Is Nothing Then Exit Sub
            sendstr = StringHelper.ReplaceAmpLT(sendstr)
            sendstr = StringHelper.ReplaceAmpGT(sendstr)
            If CONVERT_TO_NETWORK_PATH Then sendstr = Pathing.ConvertUNCPath(sendstr)
        Catch ex As Exception
            Func.LogData("Send2", ex)
        End Try

        Try
            ' A body that is empty or only whitespace after trimming and entity replacement is
            ' never sent or rendered.
            If sendstr Is Nothing OrElse String.IsNullOrEmpty(sendstr.Trim()) Then Exit Sub

            ExClient.Client.IsActive = True  ''when we are sending a message then set IsActive is true

            msg.To = _sendKey
            msg.Body = sendstr

            ' Right-to-left text forces formatting on, so an "ft" attribute is attached.
            ' ChatFormat is cleared after use, which means each formatted message must turn it on
            ' again.
            If Not xArg.ChatFormat AndAlso IsRTL(sendstr, False) Then
                xArg.ChatFormat = True
            End If

            If xArg.ChatFormat Then
                msg.SetAttribute("ft", GetTextFormat(sendstr, False))
                xArg.ChatFormat = False
            End If
            ' Every message gets a fresh unique Id here, overwriting any Id the caller set.
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID()

            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage()
            End If

            ' Only chat and normal messages without "ack" are tracked as unread Ids.
            ' Acknowledgement messages and group chat messages are not tracked.
            If xArg.MessageType = OM.Packet.protocol.client.MessageType.Chat OrElse xArg.MessageType = OM.Packet.protocol.client.MessageType.Normal Then
                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(xArg, msg.Id, False)
                End If
            End If

            ' Group chat messages are not rendered locally at this point; every other type is
            ' rendered through OutgoingMessage before the namespaces are cleared.
            If xArg.MessageType <> OM.Packet.protocol.client.MessageType.groupchat Then
                OutgoingMessage(xArg, msg, False)
            End If

            ' The namespaces of the message and its first child are blanked just before
            ' transmission, after local rendering has already read the message.
            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then msg.FirstChild.Namespace = String.Empty
            If xArg.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")
                If xArg.IsRemoteServer Then msg.SetAttribute("remoteserver", "1")
            End If
            ' In chat rooms and group chats, @-mentions found in the text are sent as an
            ' "atnotification" list together with the room title. Nothing is added when no mention
            ' is found.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim atNotification As String = Pathing.GetUserIdsFromAtName(sendstr)
                If Not String.IsNullOrEmpty(atNotification) Then
                    msg.SetAttribute("atnotification", atNotification)
                    msg.SetAttribute("croomname", xArg.ChatRoomTitle)
                End If
            End If
            ExClient.Client.Send(msg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors Send, with these differences: the chat arg is supplied by the caller, the body is
    ''' not trimmed before processing, and chat rooms never get the "remoteserver" attribute.
    ''' </summary>
    Public Overridable Sub SendNotes(msg As OM.Packet.protocol.client.Message, xArg As ExtendsChatArgs)
        Dim sendstr As String = String.Empty
        Try
            If Not msg.HasAttribute("buzz") AndAlso Not msg.HasAttribute("call") Then txtSend.Text = String.Empty
            Application.DoEvents()
            sendstr = msg.Body
            If sendstr Is Nothing Then Exit Sub
            sendstr = StringHelper.ReplaceAmpLT(sendstr)
            sendstr = StringHelper.ReplaceAmpGT(sendstr)
            If CONVERT_TO_NETWORK_PATH Then sendstr = Pathing.ConvertUNCPath(sendstr)
        Catch ex As Exception
            Func.LogData("Send2", ex)
        End Try

        Try
            If sendstr Is Nothing OrElse String.IsNullOrEmpty(sendstr.Trim()) Then Exit Sub

            ExClient.Client.IsActive = True  ''when we are sending a message then set IsActive is true

            msg.To = _sendKey
            msg.Body = sendstr

            If Not xArg.ChatFormat AndAlso IsRTL(sendstr, False) Then
                xArg.ChatFormat = True
            End If

            If xArg.ChatFormat Then
                msg.SetAttribute("ft", GetTextFormat(sendstr, False))
                xArg.ChatFormat = False
            End If

            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID()


            If xArg.IsActiveAcknowledgement Then
                msg.SetAttribute("ack", "1")
                ToggleAcknowledgementMessage()
            End If

            If xArg.MessageType = OM.Packet.protocol.client.MessageType.Chat OrElse xArg.MessageType = OM.Packet.protocol.client.MessageType.Normal Then
                If Not msg.HasAttribute("ack") Then
                    AddUnReadMessageID(xArg, msg.Id, False)
                End If
            End If

            If xArg.MessageType <> OM.Packet.protocol.client.MessageType.groupchat Then
                OutgoingMessage(xArg, msg, False)
            End If

            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then msg.FirstChild.Namespace = String.Empty
            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim atNotification As String = Pathing.GetUserIdsFromAtName(sendstr)
                If Not String.IsNullOrEmpty(atNotification) Then
                    msg.SetAttribute("atnotification", atNotification)
                    msg.SetAttribute("croomname", xArg.ChatRoomTitle)
                End If
            End If
            ExClient.Client.Send(msg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a pipe-separated format of the form family|size|color|flags into an inline CSS string,
    ''' returning the font size and an RTL flag through ByRef. For example, "Segoe UI|12|c|BI"
    ''' yields the converted color, then "FONT-FAMILY: Segoe UI; FONT-SIZE: 12pt; FONT-WEIGHT: bold;
    ''' FONT-STYLE: italic;" and sets fontSize to "12". A default or empty format returns without
    ''' building any style. Exceptions are logged and whatever style was built so far is returned.
    ''' </summary>
    Public Function ApplyTextStyle(textformat As String, ByRef fontSize As String, ByRef isRTLLanguage As Boolean) As String
        Dim style As String
        Try

            If IsDefaultFontStyle(textformat) Then textformat = String.Empty
            If String.IsNullOrEmpty(textformat) Then
                textformat = GetTextFormat("", True)
                Exit Function
            End If

            Dim op() As String = textformat.Split("|"c)
            Dim pos As Int16 = op.Length

            ' The color is written before the family even though it is the third field. It is
            ' written only when at least three fields exist.
            If pos > 2 Then
                op(2) = OM.Common.Template.ConvertTemplateForeColor(op(2))
                style += "COLOR: " & op(2) & ";"
            End If

            style += " FONT-FAMILY: " & op(0) & ";"

            If pos > 1 Then
                style += " FONT-SIZE: " & op(1) & "pt;"
                fontSize = op(1)
            End If
            ' Flags are matched by letter: B, I, U and R. Any combination applies, and R also
            ' reports right-to-left through isRTLLanguage.
            If pos > 3 Then
                If op(3).Contains("B") Then
                    style += " FONT-WEIGHT: bold;"
                End If
                If op(3).Contains("I") Then
                    style += " FONT-STYLE: italic;"
                End If
                If op(3).Contains("U") Then
                    style += " TEXT-DECORATION: underline;"
                End If
                If op(3).Contains("R") Then
                    style += " TEXT-ALIGN: ;"
                    isRTLLanguage = True
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return style

    End Function

    ''' <summary>
    ''' Renders the message for the tab that is current at call time.
    ''' </summary>
    Public Overloads Sub OutgoingMessage(msg As OM.Packet.protocol.client.Message, Optional ByVal isOtherDevice As Boolean = False)
        OutgoingMessage(GetExtendsArg(), msg, isOtherDevice)
    End Sub

    ''' <summary>
    ''' Renders an outgoing message into the chat view and persists it. Reply, call, format, buzz
    ''' and HTML handling shape the body and style first. A replace element is then routed to delete
    ''' or edit. Otherwise the HTML is appended, logged, and stored offline when the client is not
    ''' authenticated.
    ''' </summary>
    Private Overloads Sub OutgoingMessage(xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message, Optional ByVal isOtherDevice As Boolean = False)
        Dim bulletstr As String = HtmlHelper.GetBulletImage("", "read")
        xArg.ChatTime = Now
        Dim rptname As Boolean = IsLastUser(xArg, ExClient.Client.Displayname, xArg.ChatTime)
        Dim body As String = msg.Body
        Dim style As String
        Dim txtformat As String = String.Empty
        Dim fontSize As String
        Dim BuzzMSG As Boolean
        Dim isCall As Boolean = False
        Dim isRTLLanguage As Boolean
        Dim replyHtml As String = String.Empty, rhtml As String = String.Empty, rid As String = String.Empty
        Dim jsonObj As OM.Common.JsonMessage  ''Replymessage
        Dim msgread As Boolean = True ''DefaultMsgRead
        Dim files As String = String.Empty
        Dim isAck As Boolean
        Dim ackImage As String = String.Empty
        Dim fileDesc As String

        Try
            If msg.HasAttribute("files") Then
                files = msg.GetAttribute("files")
            End If
            If msg.HasAttribute("fdescription") Then
                fileDesc = msg.GetAttribute("fdescription")
            End If
            If msg.HasAttribute("ack") Then
                isAck = msg.GetAttribute("ack").Equals("1")
                ' msgread still holds its default True here, so this always picks the "s-inactive"
                ' acknowledgement image.
                ackImage = ICHAT_DESIGN.GetAcknowledgementBulletImage(IIf(Not msgread, "s-active", "s-inactive"))
            End If


            If msg.HasAttribute("rid") Then
                rid = msg.GetAttribute("rid")
                replyHtml = HtmlHelper.GetReplyMessage(xArg, jsonObj, msg.Body, Modcommon.UserID(xArg.Key), xArg.Key, rid, xArg.Gcolor, "", Me, Nothing, "S", files, msg.Id)
                ' A reply Id of "1" moves the reply HTML into rhtml, which the outgoing template
                ' takes as a separate argument.
                If rid = "1" Then
                    rhtml = replyHtml
                    replyHtml = String.Empty
                End If
                If jsonObj IsNot Nothing Then
                    body = jsonObj.Message
                End If
            End If
            If msg.HasAttribute("call") AndAlso Not xArg.IsGroupChat Then
                ' A call body with no colon has no duration. Otherwise the duration is read from
                ' the body's tail: for "Call from X (02:05)", Mid starting at length-5 for 5
                ' characters gives "02:05" without the closing parenthesis.
                If Not msg.Body.ToString().Contains(":") Then
                    body = ChangeLanguageForText("Call to") & " " & UserCollection.GetUser(Modcommon.UserID(msg.To)).Name
                Else
                    body = ChangeLanguageForText("Call to") & " " & UserCollection.GetUser(Modcommon.UserID(msg.To)).Name & " (" & Mid(msg.Body.ToString(), msg.Body.ToString().Length - 5, 5) & ")"
                End If
                isCall = True
            End If
            ' When the message has an "ft" format, the style is rebuilt and cached on the chat
            ' arg. Without one, the last cached outgoing style and size are reused, so consecutive
            ' messages keep the same look.
            txtformat = msg.GetAttribute("ft")
            If txtformat IsNot Nothing Then
                style = ApplyTextStyle(txtformat, fontSize, isRTLLanguage)
                xArg._outtxtformat = style
                xArg._outFontSize = fontSize
            Else
                style = xArg._outtxtformat
                fontSize = xArg._outFontSize
            End If

            ''if the language is set to Arabic or Hebrew so display message in RTL
            If IsRTL(body, False) Then
                xArg.ChatFormat = True
                style = style & ";text-align:right"
            End If

            If msg.HasAttribute("buzz") Then
                PlayBuzzSound()
                StartBuzzTimer(True)

                BuzzMSG = True
                ' A buzz overrides any other style with fixed red, bold, 10pt Segoe UI text, and
                ' it also plays the sound and starts the buzz timer.
                style = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", "Red", "None", "Normal", "Bold", "Segoe UI", "10")
            End If

            body = ReplaceEmojiSymbolToImage(body)

            ' isHtml is instance state, not a local variable. It is set from "ishtml" on each call
            ' and later passed to SaveLog and Saveofflinemsg.
            If msg.HasAttribute("ishtml") AndAlso msg.GetAttribute("ishtml").Equals("1") Then
                isHtml = True
            Else
                isHtml = False
            End If

            ' Call entries use their own voice template, so they skip the PRE wrapping that
            ' applies the style.
            If Not isCall Then
                body = StringHelper.ReplaceToPRE(body, style, isRTLLanguage)
            End If

            body = Pathing.ConvertUrlsToLinks(body)
            body = Pathing.ConvertLocalPath(body)

            body = PluginReplaceMessage.ReplaceMessage(body)
            body = StringHelper.ReplaceAMP(body)
            body = StringHelper.ReplaceRegisteredSign(body)
            ' LastMessage keeps the raw body with &amp; and &nbsp; decoded. It is used as a
            ' fallback text in the recent-users grid.
            xArg.LastMessage = msg.Body
            xArg.LastMessage = xArg.LastMessage.Replace("&amp;", "&")
            xArg.LastMessage = xArg.LastMessage.Replace("&nbsp;", " ")
            If String.IsNullOrEmpty(fontSize) Then fontSize = "10"
            ''Increased the line height by 2pt
            Dim lineHeight As String = String.Format("height:{0}pt", IIf(fontSize > 9, CInt(fontSize) + 2, 12))
            Dim s As String = String.Empty


            Dim sdate As String

            Dim msgDate As DateTime = Now
            If msg.HasAttribute("dt") Then
                msgDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                ' A "dt" timestamp later than the local clock is clamped to now, so the shown time
                ' never lies in the future.
                If msgDate > Now Then
                    msgDate = Now
                End If
            End If
            ' With the invariant culture, 14:05 prints as "02:05 PM" whatever the system locale
            ' is.
            sdate = msgDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)

            If msg.SelectSingleElement("replace") IsNot Nothing Then
                ' A replace with an empty body is treated as a delete. A non-empty one is edited
                ' in place, and if EditMessage returns False the message falls through and is
                ' appended as a new entry.
                If String.IsNullOrEmpty(msg.Body) Then
                    DeleteMessage(xArg, msg, False)
                    Exit Sub
                End If

                If EditMessage(xArg, msg, body, sdate, lineHeight, style, True, replyHtml, rhtml, isOtherDevice, isAck) Then Exit Sub
            End If

            DisplayDateHeader(xArg.Key, msgDate, False)

            If xArg.MessageType = OM.Packet.protocol.client.MessageType.groupchat Then
                s = ICHAT_DESIGN.GetGroupchatOutgoingMessage(Me, xArg, msg.Id, rptname, ExClient.Client.Displayname, msgDate, lineHeight, bulletstr, style, body, replyHtml, ackImage, isRTLLanguage, fileDesc, "shown animated zoomIn fadeInUp")
                If isCall Then s = ICHAT_DESIGN.GetVoiceMessage(body, msgDate)
                AppendHtml(xArg.Key, s, msg.Id)
                Actions.SaveLog(msgDate, ExClient.Client.Displayname, xArg.Key, msg.Body, msg.Id, xArg.IsChatRoom, "", False, False, "", "", "", "", False, False, True, False, False, rid, False, False, isAck, "")
            Else

                ' A message carrying "cmd" counts as unread unless it also has "sunread". Only
                ' read messages get the delivery bullet image chosen below.
                If msg.HasAttribute("cmd") Then
                    msgread = False
                    If msg.HasAttribute("sunread") Then
                        msgread = True
                    End If
                End If

                Dim bulletcontent As String

                If Not xArg.IsSeal Then
                    bulletcontent = "bullet"
                    If msgread Then
                        bulletstr = HtmlHelper.GetBulletImage("", IIf(isOtherDevice, "server-delivered", "non-delivered"))
                    End If
                Else
                    bulletcontent = "bullet lock_bullet"
                    If msgread Then
                        bulletstr = HtmlHelper.GetBulletImage("", IIf(isOtherDevice, "lock-server-delivered", "lock-non-delivered"))
                    End If
                End If
                s = ICHAT_DESIGN.GetOutgoingMessage(xArg, msg.Id, rptname, ExClient.Client.Displayname, msgDate, bulletcontent, lineHeight, bulletstr, style, body, replyHtml, rhtml, "", ackImage, isRTLLanguage, fileDesc, "shown animated zoomIn fadeInUp")

                If isCall Then s = ICHAT_DESIGN.GetVoiceMessage(body, msgDate)
                AppendHtml(xArg.Key, s, msg.Id)
                ' Sealed messages and buzzes are not written to the log in this branch.
                If Not xArg.IsSeal AndAlso Not BuzzMSG Then
                    Dim isauto As Boolean = False
                    If msg.HasAttribute("sunread") Then
                        ' "sunread" marks the message as coming from another device. It is flagged
                        ' as automatic unless the recipient's status is Busy or NotHere.
                        isOtherDevice = True
                        Select Case xArg.ToUser.UserStatus
                            Case OM.User.UserStatus.Busy, OM.User.UserStatus.NotHere
                            Case Else
                                isauto = True
                        End Select
                    End If

                    ' For a one-to-one call whose text was rewritten above, the log stores the
                    ' displayed "Call to" text instead of the raw body.
                    If isCall AndAlso Not xArg.IsGroupChat AndAlso body <> msg.Body Then
                        Actions.SaveLog(msgDate, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, body, False, False, msgread, False, "", "", "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(style), rid, isauto, files, isAck, False, "", False, False, False, False, "", isHtml)
                    Else
                        Actions.SaveLog(msgDate, xArg.ToUser.UserId, "S", xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, msg.Body, False, False, msgread, False, "", "", "", "", isOtherDevice, False, isCall, False, ConvertTextFormat(style), rid, isauto, files, isAck, False, "", False, False, False, False, "", isHtml)
                    End If

                End If
                ' While not authenticated, the entry is marked as sealed or non-delivered, flagged
                ' unread in today's log table, and saved as an offline message with its original
                ' format.
                If Not ExClient.Client.Authenticated Then
                    If xArg.IsSeal Then
                        SetsealedMessage(xArg, msg.Id)
                    Else
                        SetNondeliveredMessage(xArg, msg.Id)
                    End If
                    OMLOGDB.UpdateUnreadMessage(OMLOGDB.CTableName(Now), xArg.ToUser.UserId, msg.Id, True)
                    frmMain.Saveofflinemsg(Now, ExClient.Client.UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString(), ExClient.Client.Displayname, msg.Id, msg.Body, txtformat, "", "", "", True, False, False, False, files, "", "", "", "", 0L, "", True, "", "", "", False, "", False, rid, isAck, isHtml)
                End If
            End If
            ' PrevName and PrevDate are updated only after rendering, so the IsLastUser check
            ' above compared the message against the previous sender and time.
            xArg.PrevName = ExClient.Client.Displayname
            xArg.PrevDate = Now

            ScrollToBottom(xArg, False)

            If SHOW_RECENT_USERS Then
                Dim recentText As String = GetLastMessage(xArg)
                ' When the rendered body differs from the grid's last message, its HTML is
                ' stripped for the recent entry. If nothing is left, the trimmed LastMessage is
                ' used instead.
                If Not body = recentText Then
                    recentText = RegexHelper.RemoveHTMLTag(body)
                    If recentText = String.Empty Then
                        recentText = xArg.LastMessage.Trim()
                    End If
                End If

                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, recentText, xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, rid, False, "", isAck, False, Nothing)
            End If
            If Not String.IsNullOrEmpty(rid) Then
                ' The form may have been disposed while this ran; the script call needs a live web
                ' view.
                If Me.IsDisposed Then
                    Exit Sub
                End If
                webChat.Document.InvokeScript("ellipsizetextlastelement", New String() {"reply_message"})
            End If

        Catch ex As Exception
            Func.LogData("OutgoingMessage", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each tick toggles the arrow's visibility, producing the blink. It stops when the view is at
    ''' the bottom, that is when scroll top equals scroll height minus client height: for a height
    ''' of 1200 and a client area of 400, that means top = 800. It also stops when the content is
    ''' shorter than the client area or when the browser document is gone.
    ''' </summary>
    Private Sub TmrArrowBlink_Tick(sender As Object, e As System.EventArgs) Handles TmrArrowBlink.Tick
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing OrElse webChat.Document.Body Is Nothing Then
                StopBlinkingArrow(xArg)
                Exit Sub
            End If
            Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
            Dim clientRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
            Dim scrollYPosition As Integer = scrollRect.Top
            Dim scrollHeight As Integer = scrollRect.Height
            Dim clientHeight As Integer = clientRect.Height

            If (scrollYPosition = scrollHeight - clientHeight) OrElse (scrollYPosition = scrollHeight - webChat.Height) OrElse scrollHeight - clientHeight < 0 Then
                StopBlinkingArrow(xArg)
                SetScrollPosition(xArg)
            ElseIf Not picArrowBlink.Visible Then
                picArrowBlink.Visible = True
            Else
                picArrowBlink.Visible = False
            End If
        Catch
            ''Don't remove the try..catch. There are some WebBrowser related exception there. So,we are managing the errors using try..catch
        End Try
    End Sub

    ''' <summary>
    ''' Disables the blink timer and hides the arrow. When replyarrow is True, the reply-message
    ''' arrow is hidden too. The chat arg may be Nothing; only its flags are skipped in that case.
    ''' </summary>
    Public Sub StopBlinkingArrow(xArg As ExtendsChatArgs, Optional ByVal replyarrow As Boolean = True)
        Try
            TmrArrowBlink.Enabled = False
            picArrowBlink.Visible = False
            If replyarrow Then
                picReplyMsgArrow.Visible = False
                If xArg IsNot Nothing Then xArg.IsReplyMsgArrow = False
            End If
            ' Application.DoEvents is skipped once the form is disposed, and so are the flag reset
            ' and CheckNewMessageExists.
            If Me.IsDisposed Then Exit Sub
            Application.DoEvents()

            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = False
            End If
            CheckNewMessageExists()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of StopBlinkingArrow. It replaces the reply arrow with the blinking arrow and
    ''' starts the timer, whose ticks run until the view reaches the bottom.
    ''' </summary>
    Public Sub StartBlinkingArrow(xArg As ExtendsChatArgs)
        Try
            picReplyMsgArrow.Visible = False
            picArrowBlink.Visible = True
            picArrowBlink.BringToFront()
            TmrArrowBlink.Enabled = True
            If xArg IsNot Nothing Then
                xArg.IsBlinkingArrow = True
                If xArg.IsReplyMsgArrow Then xArg.IsReplyMsgArrow = False
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Reports whether the view is scrolled above the stored bottom. A live reading of 0 falls back
    ''' to the last recorded scroll bottom. If an exception occurs, the function returns False.
    ''' </summary>
    Public Function IsScrollInMiddle(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim scrollBottom As Long = ICHAT_TABS.GetBodyScrollBottom(Me, xArg)
            If scrollBottom = 0 Then scrollBottom = xArg.LastScrollBottom
            Return scrollBottom < xArg.ScrollBot
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region


End Class
