' Serves peers' requests to download files that were logged as sent, checks that each file is
' still on disk, and shows the outcome in the chat and log web views. A request is matched to a
' log row one of three ways: plugin attachments and files in a sub folder match on the message id
' and the attached-path list, and other files match on the file hash and chat room key. A found
' file goes to a FileTransfer, and a missing one gets an error reply. The rest sends system
' messages with "mt" and "cmd" attributes, turns their replies into local state or synthesized
' messages, and finds the local IPv4 address.
Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client.media
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.forms
Imports System.Text
Imports OM.OMDB
Imports System.IO
Imports OM.DragDrop
Imports OM.ChatCommands
Imports OM.Snip
Imports System.Web
Imports OM.File
Imports OM.File.Class
Imports OM.Plugin

Partial Class Actions
   Private Shared Sub ProcessDownloadFileRequest(ByVal m As OM.Packet.protocol.client.Message)
      Try
         Dim fileHash As String = m.GetAttribute("hash")
         Dim fileName As String = m.GetAttribute("filename")
         Dim chatroomkey As String = m.GetAttribute("chatroomkey")
         Dim isValidM As Boolean = True
         Dim isChatRoom As Boolean = Not String.IsNullOrEmpty(chatroomkey)
         Dim fid As String = String.Empty
         Dim messageId As String = m.Id
         Dim fpath As String = String.Empty
         Dim isInSeccurityLog As Boolean = False
         Dim errorMessage As String = String.Empty
         Dim mail As String = String.Empty
         Dim sdt As String = String.Empty
         Dim sessionKey As String = String.Empty
         Dim isInOMSubFolder As Boolean = m.HasAttribute("rid")
         Dim resumeFrom As String = String.Empty
         ' The request date picks the log table through OMLOGDB.CTableName, so a missing "dt"
         ' attribute makes the lookup use the current time's table.
         Dim dt As DateTime = If(m.HasAttribute("dt"), StringHelper.UTCFormatDate(m.GetAttribute("dt")), Now)

         If m.HasAttribute("sid") Then
            sessionKey = m.GetAttribute("sid")
         End If

         If m.HasAttribute("folder") Then
            sdt = m.GetAttribute("folder")
         End If

         Dim logMessage As OM.OMDB.DTO.UserLog
         ' Each branch loads one log row, and a Nothing row makes the request invalid. Only the
         ' first branch sets isInSeccurityLog, which later skips the open-chat lookup and goes
         ' into the transfer.
         If m.HasAttribute("pluginid") Then ' For RD and Attachments
            mail = m.GetAttribute("mail")
            isInSeccurityLog = True
            fid = m.GetAttribute("pluginid")
            ' The two flags passed next are always opposite, both taken from whether the mail
            ' attribute is exactly "M".
            Dim sdi As Boolean = mail.Equals("M")
            ' The hash is cleared here, so plugin transfers and any error reply carry an empty
            ' hash.
            fileHash = String.Empty

            logMessage = _
            OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), UserID(m.From), messageId, "", Not sdi, sdi, True, 0)
            If logMessage Is Nothing Then
               isValidM = False
            Else
               isValidM = IsValidAttachedFile(logMessage.Files_Attached_Path, fileName, fpath)

               ' Only names longer than 50 characters before the extension get a resume value, and
               ' it goes unchanged into FileTransfer.Init.
               If Path.GetFileNameWithoutExtension(fileName).Length > 50 Then
                  resumeFrom = GetPostAppendOfTrimFileName(fileName)
               End If
            End If
         ElseIf isInOMSubFolder Then
            logMessage = _
            OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), UserID(m.From), messageId, "", False, False, False, 0)
            If logMessage Is Nothing Then
               isValidM = False
            Else
               isValidM = IsValidAttachedFile(logMessage.Files_Attached_Path, fileName, fpath)
            End If
         Else
            isInSeccurityLog = False
            logMessage = _
            OMLOGDB.GetLogMessage(OMLOGDB.CTableName(dt), UserID(m.From), fileHash, chatroomkey, False, False, True, 0)
            If logMessage Is Nothing Then
               isValidM = False
            Else
               fpath = logMessage.FilePath
            End If
         End If

         ' A log row can outlive its file, so the path is checked on disk before anything is sent.
         If isValidM AndAlso Not IO.File.Exists(fpath) Then
            isValidM = False
         End If

         If isValidM Then
            Dim openWebContainer As Boolean = True
            Dim fromFileTransfer As Boolean = False
            Dim chatfrm As ChatMaster
            Dim extendArg As ExtendsChatArgs
            Dim isSecure As Boolean = False
            Dim fileContainer As HtmlElement
            If Not isInSeccurityLog Then
               Dim tmp As Long
               ' A sender id that does not parse as a positive number skips the chat-window
               ' lookup, so the transfer opens its own web container.
               Long.TryParse(UserID(m.From), tmp)
               If tmp > 0 Then

                  If ICHAT_TABS.IsChatFormExsits(m.From.Bare) Then
                     chatfrm = ICHAT_TABS.GetChatForm(m.From.Bare)
                  End If
                  If chatfrm IsNot Nothing Then
                     extendArg = ICHAT_TABS.GetExtendsArg(chatfrm, m.From.Bare)
                     isSecure = chatfrm.IsSecureChat(extendArg)

                     openWebContainer = False
                     ' An existing element "c_" plus hash means the chat already shows this file,
                     ' so the transfer reuses it instead of opening a new container.
                     fileContainer = chatfrm.webChat.Document.GetElementById(String.Format("c_{0}", fileHash))

                     If fileContainer Is Nothing Then
                        ' If there is no element then create
                        openWebContainer = True
                     End If
                  End If

                  ' A row whose mode is "file sent" always opens a new container and is flagged as
                  ' coming from a file transfer, even when an element was found.
                  If logMessage.FileMode = "file sent" Then
                     openWebContainer = True
                     fromFileTransfer = True
                  End If

               End If
            End If

            Dim transfer As New OM.File.FileTransfer
            transfer.Init(m.From, fpath, sdt, isInSeccurityLog, messageId, False, "", _
                            "", 1, fileHash, openWebContainer, "", True, chatroomkey, _
                            fid, mail, sessionKey, False, isSecure, False, False, False, fromFileTransfer, _
                            False, isInOMSubFolder, #1/1/1900#, "", "", "", False, resumeFrom, False, False)

            ' A FileWorker is built only when the open chat window already has the file's element,
            ' which ties the transfer to that window.
            If Not openWebContainer AndAlso chatfrm IsNot Nothing AndAlso fileContainer IsNot Nothing Then
               Dim worker As New FileWorker(chatfrm, extendArg, transfer, "", False, #1/1/1900#)
            End If
         Else
            errorMessage = ChangeLanguageForText("File does not exists!")
            ' The error reply echoes the request's ids, hash, name, date and session key so the
            ' peer can match it to its pending download.
            SendDownloadFileResponse(m.To, m.From, fileHash, errorMessage, fid, messageId, fileName, dt, mail, sessionKey, chatroomkey)
         End If
      Catch ex As Exception
         ' Any exception is only logged, so the peer gets no reply in that case.
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Splits the semicolon-separated list of attached paths and returns the first entry whose file
   ''' name matches the requested name under any of several forms. The match is case-insensitive and
   ''' also accepts shortened and counted forms. On a match, validFilePath gets the whole stored
   ''' entry, directory included. The result is the text "True" or "False", which the Boolean caller
   ''' converts back. For example, "C:\a\x.txt;C:\b\y.txt" with "Y.TXT" matches the second entry and
   ''' sets validFilePath to "C:\b\y.txt".
   ''' </summary>
   Public Shared Function IsValidAttachedFile(ByVal filesAttachedPath As String, _
                                      ByVal fileName As String, ByRef validFilePath As String) As String
      If String.IsNullOrEmpty(filesAttachedPath) Then
         Return False
      End If

      fileName = fileName.ToLower
      Dim files As String() = filesAttachedPath.Split(";")
      Dim countOrgFileName = RegexHelper.CountFileName(fileName)
      Dim validM As Boolean = False
      Dim i As Int16 = 0
      For Each savedFile As String In files
         ' The index is raised before empty entries are skipped, so it stays the entry's 1-based
         ' position in the raw list. GetTrimFileName gets that position to rebuild numbered names.
         i += 1
         If String.IsNullOrEmpty(savedFile) Then Continue For
         Dim savedFileLower = Path.GetFileName(savedFile).ToLower
         Dim countSavedFile = RegexHelper.CountFileName(savedFileLower)
         Dim oldrf As String = GetOldReducedFile(savedFileLower).ToLower
         Dim newrf As String = GetTrimFileName(savedFileLower, "").ToLower
         Dim newrfWithCount As String = GetTrimFileName(savedFileLower, i).ToLower

         ' The accepted forms are: the exact lowered name, the counted form of the request, the
         ' old 60-character shortening, the trimmed name with and without the index, and equal
         ' counted forms on both sides.
         If savedFileLower.Equals(fileName) _
         OrElse countOrgFileName.Equals(savedFileLower) OrElse oldrf = fileName OrElse newrf = fileName OrElse newrfWithCount = fileName OrElse countSavedFile = countOrgFileName Then
            validM = True
            validFilePath = savedFile
            Exit For
         End If
      Next

      Return CStr(validM)
   End Function

   ''' <summary>
   ''' Rebuilds the older display form of long names: names over 60 characters become their first 60
   ''' characters, then "...", then the extension. A 64-character "…report.pdf" becomes 60
   ''' characters plus "...pdf" with its dot, 67 in all. Shorter input comes back unchanged.
   ''' </summary>
   Private Shared Function GetOldReducedFile(ByVal fname As String) As String
      If Path.GetFileName(fname).Length > 60 Then
         fname = String.Format("{0}...{1}", Left(Path.GetFileName(fname), 60), Path.GetExtension(fname))
      End If

      Return fname
   End Function

   Private Shared Sub ProcessDownloadFileResponse(ByVal msg As OM.Packet.protocol.client.Message)
      Try
         ' Plugin replies are passed whole to MessageGrabber and get none of the chat handling
         ' below.
         If msg.HasAttribute("pluginid") Then
            OM.Plugin.MessageGrabber.OnElement(msg)
            Return
         End If

         Dim from As String = msg.From.Bare
         Dim fileHash As String = msg.GetAttribute("hash")
         Dim chatroomkey As String = msg.GetAttribute("chatroomkey")
         Dim chm As ChatMaster
         ' A chat room key selects the group chat window. Otherwise the sender's bare JID selects
         ' a direct chat window, and chm stays Nothing when neither is open.
         If Not String.IsNullOrEmpty(chatroomkey) Then
            If ICHAT_TABS.IsGroupChatFormExsits(chatroomkey) Then
               chm = ICHAT_TABS.GetGroupChatForm(chatroomkey)
            End If
         Else
            If ICHAT_TABS.IsChatFormExsits(from) Then
               chm = ICHAT_TABS.GetChatForm(from)
            End If
         End If

         ' Only this exact offline text is personalized. Every "User" in it is replaced by the
         ' sender's name when the sender is in the user collection.
         If msg.Body = "User is not online. Please try again later" Then
            Dim uz As LUser
            uz = UserCollection.GetUser(CInt(UserID(msg.From)))
            If uz IsNot Nothing Then
               msg.Body = msg.Body.Replace("User", uz.Name)
            End If
         End If

         ' The same status script runs in the log viewer and in the open chat, each only when it
         ' holds the file, with the hash and reply text as arguments.
         If ViewLogDownloadFileHelper.CheckFileExists(fileHash) AndAlso Not frmViewLog.IsDisposed Then
            frmViewLog.webViewLog.Document.InvokeScript("updatedownloadfilestatus", New String() {fileHash, msg.Body})
         End If

         If chm IsNot Nothing Then
            chm.webChat.Document.InvokeScript("updatedownloadfilestatus", New String() {fileHash, msg.Body})
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Shows a file the local user sent in the open chat window, saves it to the log, and refreshes
   ''' the recent-users tab. The log and the tab are handled even when no chat window is open.
   ''' </summary>
   Private Shared Sub AppendFileHtml(ByVal iq As OM.Packet.protocol.client.IQ, ByVal key As String, _
                                     ByVal displayName As String, Optional ByVal isGroupFile As Boolean = False, _
                                     Optional ByVal isChatRoom As Boolean = False)
      Try
         ExClient.Client().IsActive = False
         ' If file has been renamed then get the original hash that contains in orghash
         Dim hash As String = iq.GetAttribute("hash")
         ' A renamed file carries its first hash in "orghash", and that hash is used so the entry
         ' matches earlier records.
         If iq.HasAttribute("orghash") Then
            hash = iq.GetAttribute("orghash")
         End If

         ' With no hash there is no key to check for duplicates or to log under, so nothing is
         ' shown or saved.
         If String.IsNullOrEmpty(hash) Then Return

         ' The name comes from the SI child's file element with colons removed. A packet with no
         ' SI child throws here, and the catch below logs it.
         Dim fname As String = (TryCast(iq.SelectSingleElement(GetType(SI)), SI)).File.Name.Replace(":", "")
         Dim msgDate As DateTime = Now
         Dim uid As Long = UserID(iq.To)
         Dim fdesc As String = iq.GetAttribute("fdescription")
         If iq.HasAttribute("dt") Then
            msgDate = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime
         End If

         Dim chm As ChatMaster
         If isGroupFile Then
            If ICHAT_TABS.IsGroupChatFormExsits(key) Then
               chm = ICHAT_TABS.GetGroupChatForm(key)
            End If

         Else
            If ICHAT_TABS.IsChatFormExsits(key) Then
               chm = ICHAT_TABS.GetChatForm(key)
            End If
         End If

         Dim args As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)

         If chm IsNot Nothing Then
            ' The file is appended only when its hash is not already in the web view, so a
            ' repeated IQ adds no second copy.
            Dim ischm As Boolean = chm.CheckMessageExistsInWebbrowser(hash)
            If Not ischm Then
               Dim fileLogHTml As String = ICHAT_DESIGN.GetFileLogHtml(chm, args, msgDate, fname, "", _
                 "file sent", ExClient.Client().Displayname, hash, 0, 0, 0, "S", "", "", "")
               Dim sb As New StringBuilder
               Dim statusImageText As String
               ' Group and room files get the group's default status bullet, and direct files
               ' start as "server-delivered".
               If isGroupFile OrElse isChatRoom Then
                  statusImageText = HtmlHelper.GetBulletImage(String.Empty, ICHAT_DESIGN.GetGroupChatDefaultMessageStatus)
               Else
                  statusImageText = HtmlHelper.GetBulletImage(String.Empty, "server-delivered")
               End If


               ' IsLastUser is checked before PreviousName and PreviousDate are updated, so it
               ' compares against the message shown before this one. The update then makes this
               ' message the reference for the next.
               Dim isLastUser As Boolean = _
                  chm.IsLastUser(args, ExClient.Client().Displayname, msgDate)
               sb.Append(ICHAT_DESIGN.AppendFile(msgDate, _
                 hash, statusImageText, fileLogHTml, isLastUser, fdesc))

               args.PreviousName = ExClient.Client().Displayname
               args.PreviousDate = msgDate

               chm.AppendHtml(key, sb.ToString(), "")
               chm.ScrollToBottom(args, False)
            End If
         End If
         ' The two SaveLog overloads split group and direct logs, and only the direct one records
         ' the "file sent" mode that download requests look for.
         If isGroupFile Then
            SaveLog(msgDate, displayName, key, fname, hash, isChatRoom, _
                  "", True, False, "", "", "", "", False, False, False, False, False, "", False, False, False, fdesc)
         Else
            Dim chatTab As Boolean = True
            SaveLog(msgDate, uid, "S", displayName, ExClient.Client().Displayname, _
                    hash, fname, False, True, chatTab, False, "", "", fname, "file sent", True, False, False, False, _
                    "", "", False, "", False, False, "", False, False, False, False, fdesc, False)
         End If

         If SHOW_RECENT_USERS Then
            frmUsers.ChangeRecentTabUserGrid(key, True, fname, _
                                       isGroupFile, isChatRoom, True, False, _
                                       ExClient.Client().Displayname, False, "", False, "", False, False, Nothing)
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Sends the current status and personal message as presence, then raises the local
   ''' status-change event for the current user.
   ''' </summary>
   Public Shared Sub SendPresence()
      Try
         Dim p = New Presence
         p.Type = PresenceType.unknown
         p.Show = ExClient.Client().UserStatus
         p.Status = ExClient.Client().PersonalMessage
         ExClient.Client().Send(p)
         UserServices.RaiseEvent_OnStatusChange(UserServices.GetCurrentUser())
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Toggles spell checking in chat tabs first, then in each announcement and mail form. The first
   ''' failing cast or call is logged and stops the rest.
   ''' </summary>
   Public Shared Sub DoggleSpellCheck()
      Try
         ICHAT_TABS.DoggleSpellCheck()
         For Each obj In AnnouncementForms.Keys
            CType(AnnouncementForms(obj), OM.Plugin.Details).RaiseDoggleSpellCheck()
         Next

         For Each obj In MailForms.Keys
            CType(MailForms(obj), OM.Plugin.Details).RaiseDoggleSpellCheck()
         Next
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Sends a system request with mt 5 and cmd 69 from the user's own JID. Its comma-separated
   ''' reply is handled by ProcessTempGroupChat.
   ''' </summary>
   Public Shared Sub RequestTempGroupChat()
      Try
         Dim msg As New Message
         msg.Type = MessageType.system
         msg.From = ExClient.Client().MyJid
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 69)
         ExClient.Client().Send(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Private Shared Sub ProcessTempGroupChat(ByVal m As OM.Packet.protocol.client.Message)
      Try
         If Not ExClient.Client().Authenticated Then Return
         ' Each key in the body becomes a queued invite and a join presence. Keys that already
         ' have a pending task or an open group form are skipped, so a repeated reply does not
         ' join twice.
         Dim gchatkeys = m.Body.Split(",")
         For Each gchatkey As String In gchatkeys
            If ToDoTask.CheckTaskExists(gchatkey) OrElse GroupChatForms.Contains(gchatkey) Then
               Continue For
            End If
            Dim msg = New Message
            Dim gjid = New Jid(gchatkey)
            msg.From = gjid
            Dim x As New Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}
            x.AddChild(New OM.Packet.protocol.iq.Invite() With {.From = _
                  ExClient.Client().MyJid, .Reason = String.Empty})
            msg.AddChild(x)
            msg.SetAttribute("noneedpresence", "1")
            ' The invite built from the muc#user namespace is queued for later handling, and the
            ' join presence below is sent right away.
            ToDoTask.Add(ExClient.Client(), gchatkey, msg, False, False, 0)
            SendAddingToGrupChat(gchatkey)
         Next
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Joins a room: the presence goes to the room JID with the display name as its resource and
   ''' carries an empty muc element. The extra "minify" attribute goes to the server.
   ''' </summary>
   Private Shared Sub SendAddingToGrupChat(ByVal gchatkey As String)
      Try
         Dim joinPresence As New Presence
         Dim gjid As New Jid(gchatkey)
         gjid.Resource = ExClient.Client().Displayname
         joinPresence.To = gjid
         joinPresence.AddChild(New Element("x") With {.Namespace = _
                          "http://jabber.org/protocol/muc"})

         joinPresence.SetAttribute("minify", "1")
         ExClient.Client().Send(joinPresence)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Public Shared Sub RequestActiveVoiceChat()
      Try
         Dim chatrms As String = GetChatRoomsKey()
         Dim msg As New Message
         msg.Type = MessageType.system
         msg.From = ExClient.Client().MyJid
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 108)
         ' The rooms attribute is added only when the user is in some chat room, so the request
         ' otherwise carries no room list.
         If Not String.IsNullOrEmpty(chatrms) Then
            msg.SetAttribute("rooms", chatrms)
         End If
         ExClient.Client().Send(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Private Shared Sub ProcessActiveVoiceChat(ByVal m As OM.Packet.protocol.client.Message)
      Try
         If Not ExClient.Client().Authenticated Then Return
         Dim matchedK = m.Body.Split(";")
         For Each mk As String In matchedK
            Dim ids As String() = mk.Split("|")
            Dim isChatRoom As Boolean = ids(1).Contains("conference.")
            Dim uid As Long = UserID(ids(0))

            Dim msg As New Message
            Dim displayName As String

            If isChatRoom Then
               displayName = String.Empty
               Dim uz As User = UserCollection.GetUser(CInt(uid))
               If uz IsNot Nothing Then
                  displayName = uz.Name
               End If
               Dim param As String() = ids(1).Split("^")
               msg.Type = MessageType.chat
               msg.From = CreateJID(param(0), displayName)

               If ids.Length > 2 AndAlso ids(2).Equals("1") Then
                  msg.SetAttribute("chatroom", "1")
               End If
            Else
               msg.Type = MessageType.system
               msg.From = CreateJID(ids(0))
            End If
            msg.SetAttribute("mt", 2)
            msg.SetAttribute("cmd", 56)
            msg.SetAttribute("K", ids(1))
            msg.SetAttribute("R", "1")
            ' Each entry becomes a synthesized mt 2 / cmd 56 message with R set to "1" and goes
            ' through the normal message handler, not a separate code path.
            Actions.ProcessMessage(ExClient.Client(), msg)
         Next
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Public Shared Sub RequestOTRUsers()
      Try
         Dim msg As New Message
         msg.Type = MessageType.system
         msg.From = ExClient.Client().MyJid
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 70)
         ExClient.Client().Send(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Replies only when SealHelper has users. The reply echoes the request's "sid" and lists users
   ''' as "id|bit", comma-joined, with the last comma removed. For example, two users give
   ''' "10|1,20|0".
   ''' </summary>
   Public Shared Sub ResponseOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
      Try
         If SealHelper.UsersCount() = 0 Then
            Return
         End If
         Dim m As New OM.Packet.protocol.client.Message
         m.Type = MessageType.system
         m.From = ExClient.Client().MyJid
         m.SetAttribute("mt", 5)
         m.SetAttribute("cmd", 71)
         m.SetAttribute("sid", msg.GetAttribute("sid"))
         Dim otrusers As OTRUser() = SealHelper.GetUsers()
         Dim uOTRS As New System.Text.StringBuilder
         If otrusers Is Nothing Then
            Return
         End If
         For Each uz As OTRUser In otrusers
            uOTRS.AppendFormat("{0}|{1},", uz.UserID, Func.CBit(uz.IsStarter))
         Next

         If uOTRS.Length > 0 Then
            uOTRS.Remove(uOTRS.Length - 1, 1)
            m.Body = uOTRS.ToString
            ExClient.Client().Send(m)
         End If
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Reads the same "id|bit" list. An entry with no second field counts as a starter, so "10|1,20"
   ''' adds user 20 as a starter.
   ''' </summary>
   Public Shared Sub ProcessOTRUsers(ByVal msg As OM.Packet.protocol.client.Message)
      Try
         If msg.Body Is Nothing Then Return
         Dim ids = msg.Body.Split(",")
         For Each id As String In ids
            Dim uidAndIsStarter As String() = id.Split("|")
            Dim IsStarter As Boolean = True
            If uidAndIsStarter.Length > 1 Then
               IsStarter = Func.CBoolean(CInt(uidAndIsStarter(1)))

            End If
            SealHelper.AddUser(uidAndIsStarter(0), IsStarter)
         Next
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Public Shared Sub SetLocalIP()
      Try

         Dim addresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName())
         For Each addr As System.Net.IPAddress In addresses
            If addr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
               Dim ipaddr As String = addr.ToString()
               If ipaddr <> "0.0.0.0" AndAlso ipaddr <> "127.0.0.1" Then
                  LOCAL_IP_ADDRESS = ipaddr
                  Exit For
               End If
            End If
         Next
         ' The fallback runs only if the first pass set nothing, and then takes the first IPv4
         ' address even if it is loopback.
         If String.IsNullOrEmpty(LOCAL_IP_ADDRESS) Then
            For Each addr As System.Net.IPAddress In addresses
               If addr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                  Dim ipaddr As String = addr.ToString()
                  LOCAL_IP_ADDRESS = addr.ToString()
                  Exit For
               End If
            Next

         End If

         SetBroadCastIP()

      Catch ex As Exception
         ' Only the exception message is logged, and SetBroadCastIP is skipped when resolution
         ' fails.
         LogData(ex.Message)
      End Try
   End Sub

   Private Shared Sub SetBroadCastIP()
      Try
         UDP_255 = System.Net.IPAddress.Broadcast.ToString
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Returns the first IPv4 unicast address on an interface of the given type that is up. It
   ''' returns an empty string when none is found or when enumeration throws, since the exception is
   ''' swallowed without logging.
   ''' </summary>
   Private Shared Function GetLocalIPv4(ByVal type As System.Net.NetworkInformation.NetworkInterfaceType) As String
      Dim output As String = String.Empty

      Try
         For Each item As System.Net.NetworkInformation.NetworkInterface _
          In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If item.NetworkInterfaceType = type AndAlso item.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Then
               For Each ip As System.Net.NetworkInformation.UnicastIPAddressInformation In item.GetIPProperties().UnicastAddresses
                  If ip.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                     output = ip.Address.ToString()
                     Return output
                  End If
               Next
            End If
         Next
      Catch ex As Exception
      End Try
      Return output
   End Function

   Public Shared Sub RequestAllDeviceSignout()
      Try
         Dim msg As New Message
         msg.Type = MessageType.system
         msg.From = ExClient.Client().MyJid
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 76)
         ' The body carries the SIGN_OUT setting as a bit.
         msg.Body = Func.CBit(SIGN_OUT)
         ExClient.Client().Send(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

   Public Shared Sub RequestLeaveGroupChat()
      Try
         Dim msg As New Message
         msg.Type = MessageType.system
         msg.From = ExClient.Client().MyJid
         msg.SetAttribute("mt", 5)
         msg.SetAttribute("cmd", 81)
         ' The body carries the LEAVE_GROUP_CHAT setting as a bit.
         msg.Body = Func.CBit(LEAVE_GROUP_CHAT)
         ExClient.Client().Send(msg)
      Catch ex As Exception
         LogData(ex)
      End Try
   End Sub

End Class
