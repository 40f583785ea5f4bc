' Stores chat messages and their later state changes in a log database through OMLOGDB, and seeds
' default user settings from configuration on first use. Every log operation picks its table by
' passing a date to OMLOGDB.CTableName, so a record is only reached when the date given on update
' maps to the same table used when it was saved. SaveLog builds a SaveLogDetail, either through
' GetLogDetail for one-to-one messages or inline for group chats, and hands it to ThreadSaveLog or
' SaveLogDetail. Deletion reuses the edit methods with an empty message, then removes a received
' file and the starred entry. Public methods catch and log their own exceptions with Func.LogData,
' so failures never reach the caller.
Imports OM.Common
Imports OM.Packet
Partial Friend NotInheritable Class Actions

#Region "SaveLog"
	''' <summary>
	''' Copies each argument into the matching SaveLogDetail property; isthreadsave is accepted to
	''' keep the parameter list aligned with SaveLog, but no property is set from it. If building
	''' the object throws, the error is logged and Nothing is returned.
	''' </summary>
	Public Shared Function GetLogDetail(createdTime As DateTime,
	 userId As Long,
	 type As String,
	 toName As String,
	 fromName As String,
	 messageId As String,
	 message As String,
	 Optional isAnnouncement As Boolean = False,
	 Optional isFile As Boolean = False,
	 Optional isUnread As Boolean = False,
	 Optional isApiNotify As Boolean = False,
	 Optional apiColor As String = "",
	 Optional apiTitle As String = "",
	 Optional fileName As String = "",
	 Optional fileMode As String = "",
	Optional isServerDelivered As Boolean = False,
	   Optional isthreadsave As Boolean = True, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False,
	   Optional msgFormat As String = "", Optional replyMessageID As String = "", Optional isClientDelivered As Boolean = False, Optional attachedFiles As String = "",
	   Optional isAcknowledgement As Boolean = False, Optional ByVal isEdit As Boolean = False, Optional ByVal groupChatKey As String = "",
	   Optional isGroupChat As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional ByVal isGroupChatSubject As Boolean = False,
	  Optional isRightSideNotify As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False) As SaveLogDetail
		' Left unassigned, so a failed initializer makes the Return below yield Nothing.
		Dim logDetail As SaveLogDetail
		Try
			logDetail = New SaveLogDetail With {.CreatedTime = createdTime, .UserID = userId, .Type = type, .ToName = toName, .FromName = fromName, .MsgFormat = msgFormat, .messageId = messageId, .Message = message, .IsAnnouncement = isAnnouncement, .IsFile = isFile, .IsVoiceCall = isVoiceCall, .IsUnread = isUnread, .IsApiNotify = isApiNotify, .ApiColor = apiColor, .ApiTitle = apiTitle, .FileName = fileName, .FileMode = fileMode, .IsServerDelivered = isServerDelivered, .IsClientDelivered = isClientDelivered, .IsPluginFile = isPluginFile, .ReplyMessageID = replyMessageID, .AttachedFiles = attachedFiles, .IsAcknowledgement = isAcknowledgement, .IsEdit = isEdit, .GroupChatKey = groupChatKey, .IsGroupChat = isGroupChat, .IsChatRoom = isChatRoom, .IsGroupChatSubject = isGroupChatSubject, .IsRightSideNotify = isRightSideNotify, .FileDescription = fileDescription, .IsHtml = isHtml}

		Catch ex As Exception

			Func.LogData(ex)
		End Try
		Return logDetail
	End Function
	''' <summary>
	''' Function that saves a message into database
	''' </summary>
	Public Shared Sub SaveLog(createdTime As DateTime,
	 userId As Long,
	 type As String,
	 toName As String,
	 fromName As String,
	 messageId As String,
	 message As String,
	 Optional isAnnouncement As Boolean = False,
	 Optional isFile As Boolean = False,
	 Optional isunread As Boolean = False,
   Optional isApiNotify As Boolean = False,
   Optional apiColor As String = "",
   Optional apiTitle As String = "",
   Optional fileName As String = "",
   Optional fileMode As String = "",
	Optional isServerDelivered As Boolean = False,
	   Optional isthreadsave As Boolean = True, Optional isVoiceCall As Boolean = False, Optional isPluginFile As Boolean = False,
	   Optional msgformat As String = "",
	Optional replyMessageID As String = "",
	  Optional isClientDelivered As Boolean = False, Optional attachedFiles As String = "",
	  Optional isAcknowledgement As Boolean = False, Optional ByVal isEdit As Boolean = False, Optional ByVal groupChatKey As String = "",
	  Optional ByVal isGroupChat As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional ByVal isGroupChatSubject As Boolean = False,
	  Optional ByVal isRightSideNotify As Boolean = False, Optional ByVal fileDescription As String = "",
	  Optional ByVal isHtmll As Boolean = False)
		Try
			' When CHATLOG_SAVE is off, the call is a silent no-op and nothing is built or stored.
			If Not CHATLOG_SAVE Then Exit Sub

			' Arguments are positional and many share the types Boolean or String, so this order
			' must track GetLogDetail's parameter list exactly; a shifted argument would still
			' compile but land in the wrong property.
			Dim logDetail As SaveLogDetail = GetLogDetail(createdTime, userId, type, toName, fromName, messageId, message, isAnnouncement, isFile, isunread, isApiNotify, apiColor, apiTitle, fileName, fileMode, isServerDelivered, isthreadsave, isVoiceCall, isPluginFile, msgformat, replyMessageID, isClientDelivered, attachedFiles, isAcknowledgement, isEdit, groupChatKey, isGroupChat, isChatRoom, isGroupChatSubject, isRightSideNotify, fileDescription, isHtmll)
			' isthreadsave defaults to True, so callers get ThreadSaveLog unless they pass False
			' to use SaveLogDetail instead.
			If isthreadsave Then
				ThreadSaveLog(logDetail)
			Else
				SaveLogDetail(logDetail)
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Group-chat overload: it always sets IsGroupChat and fills GroupChatKey and FromName, leaving
	''' UserID, Type and ToName at their defaults. It returns False only when CHATLOG_SAVE is off
	''' (Exit Function yields the default); after any save attempt, including one that threw, it
	''' returns True.
	''' </summary>
	Public Shared Function SaveLog(createdTime As DateTime,
	 displayName As String,
	 gcKey As String,
	 message As String,
	 messageid As String,
	 ischatRoom As Boolean,
	 Optional msgformat As String = "",
	 Optional isFile As Boolean = False,
	 Optional isApiNotify As Boolean = False,
	 Optional apiColor As String = "",
	 Optional apiTitle As String = "",
	 Optional fileName As String = "",
	 Optional fileMode As String = "",
	 Optional isgroupChatSubject As Boolean = False,
	 Optional isRightSideNotify As Boolean = False,
	 Optional isthreadsave As Boolean = True,
	 Optional isVoiceCall As Boolean = False,
	 Optional isPluginFile As Boolean = False,
	 Optional replyMessageID As String = "",
	 Optional isUnread As Boolean = False,
	 Optional isServerDelivered As Boolean = False,
	 Optional ByVal isAcknowledgement As Boolean = False,
	 Optional ByVal fileDescription As String = "") As Boolean
		Try
			If Not CHATLOG_SAVE Then Exit Function

			Dim logDetail As New SaveLogDetail With {
				.CreatedTime = createdTime, .FromName = displayName, .IsGroupChat = True, .GroupChatKey = gcKey, .Message = message, .messageId = messageid, .MsgFormat = msgformat, .IsChatRoom = ischatRoom, .IsFile = isFile,
				 .IsApiNotify = isApiNotify, .ApiColor = apiColor, .ApiTitle = apiTitle, .FileName = fileName, .FileMode = fileMode,
				   .IsGroupChatSubject = isgroupChatSubject, .IsRightSideNotify = isRightSideNotify, .IsVoiceCall = isVoiceCall, .IsPluginFile = isPluginFile, .ReplyMessageID = replyMessageID,
				 .IsUnread = isUnread, .IsServerDelivered = isServerDelivered, .IsAcknowledgement = isAcknowledgement, .FileDescription = fileDescription
			}
			If isthreadsave Then
				ThreadSaveLog(logDetail)
			Else
				SaveLogDetail(logDetail)
			End If
		Catch ex As Exception
			' The "SaveLog2" tag separates this overload's failures from the one-to-one overload
			' in the log.
			Func.LogData("SaveLog2", ex)
		End Try
		Return True
	End Function

	''' <summary>
	''' The table comes from createdTime, so this must be the message's original time, not the time
	''' of the edit. The False argument is passed through to UpdateFileLogMessage unchanged.
	''' </summary>
	Public Shared Sub EditFileLog(createdTime As DateTime,
	 userId As Long,
	 type As String,
	 messageId As String)
		Try

			Dim tablename = OMLOGDB.CTableName(createdTime)
			OMLOGDB.UpdateFileLogMessage(tablename, createdTime, messageId, type, False)

		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub


	Public Shared Sub EditLog(userID As Long, messageId As String, message As String, Optional isUnread As Boolean = False, Optional ByVal isDelivered As Boolean = False, Optional ByVal isServerDelivered As Boolean = False, Optional ByVal isAcknowledgement As Boolean = False)
		Try

			' Uses Date.Now for the table, so only messages stored in the table for the current
			' date are updated; older messages need the dated overload.
			EditLog(userID, messageId, message, Date.Now, isUnread, isDelivered, isServerDelivered, isAcknowledgement)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub EditLog(userID As Long, messageId As String, message As String, messageDate As DateTime, Optional isUnread As Boolean = False, Optional ByVal isDelivered As Boolean = False, Optional ByVal isServerDelivered As Boolean = False, Optional ByVal isAcknowledgement As Boolean = False)
		Try

			Dim tableName = OMLOGDB.CTableName(messageDate)
			' CInt narrows the Long id to Integer; an id outside the Int32 range throws
			' OverflowException, which is caught and logged, and no update happens.
			OMLOGDB.UpdateLogMessage(tableName, CInt(userID), messageId, message, isUnread, isDelivered, isServerDelivered, messageDate, isAcknowledgement)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub EditGroupChatLog(ByVal userID As String, messageId As String, message As String)
		Try

			' Passes False for both isUnread and isAcknowledgement, and today's date picks the
			' table.
			EditGroupChatLog(userID, messageId, message, Date.Now, False, False)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub EditGroupChatLog(ByVal userID As String, messageId As String, message As String, messageDate As DateTime, Optional isUnread As Boolean = False, Optional ByVal isAcknowledgement As Boolean = False)
		Try

			Dim tableName = OMLOGDB.CTableName(messageDate)
			OMLOGDB.UpdateGroupchatMessage(tableName, userID, messageId, message, isUnread, messageDate, isAcknowledgement)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Unlike the public methods, this has no Try block, so database errors propagate to the
	''' caller.
	''' </summary>
	Private Shared Function CheckChatMessageAlreadyExists(messageID As String, msg As String, messageDate As DateTime) As Boolean
		Dim tableName = OMLOGDB.CTableName(messageDate)
		Return OMLOGDB.CheckChatMessageAlreadyExists(tableName, messageID, msg)
	End Function

	''' <summary>
	''' Derives the lookup values from the incoming message: the bare From address is the group key,
	''' and a "replace" child's id attribute (an edit) takes priority over the message's own Id. The
	''' table date is the "dt" attribute parsed as UTC and then converted to local time, so it
	''' follows the same local calendar as the other CTableName calls.
	''' </summary>
	Private Shared Function CheckGroupchatMessageAlreadyExists(ByVal msg As protocol.client.Message) As Boolean
		Dim gKey As String = msg.From.Bare
		Dim messageID As String = If(msg.SelectSingleElement("replace") IsNot Nothing, msg.SelectSingleElement("replace").GetAttribute("id"), msg.Id)
		Dim messageDate As DateTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
		Dim body As String = msg.Body
		' Messages flagged with the "fi" attribute have their body passed through
		' RegexHelper.FileName before comparison, so the stored text is matched against that form
		' rather than the raw body.
		If msg.HasAttribute("fi") Then body = RegexHelper.FileName(body)
		Return CheckGroupchatMessageAlreadyExists(gKey, messageID, body, messageDate)
	End Function

	Private Shared Function CheckGroupchatMessageAlreadyExists(ByVal gKey As String, messageID As String, msg As String, messageDate As DateTime) As Boolean
		Dim tableName = OMLOGDB.CTableName(messageDate)
		Return OMLOGDB.CheckGroupchatMessageAlreadyExists(tableName, gKey, messageID, msg, messageDate)
	End Function

	''' <summary>
	''' Three steps in order: blank the message text in today's table, delete a received file, then
	''' drop any starred entry. EditLog and DeleteFileOfMessage catch their own errors, so the
	''' starred entry is removed even if the earlier steps fail.
	''' </summary>
	Public Shared Sub DeleteLog(userID As Long, messageId As String, Optional isUnread As Boolean = False)
		Try
			' Resolves to the EditLog overload without a date, which also passes False for the
			' delivered and server-delivered flags.
			EditLog(userID, messageId, "", isUnread, False, False)
			DeleteFileOfMessage(userID, "", messageId)
			OMLOGDB.DeleteStarredMessage(messageId)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' One-to-one callers pass an empty groupChatKey and group callers pass userID 0. The lookup
	''' reads only today's table.
	''' </summary>
	Private Shared Sub DeleteFileOfMessage(userID As Long, groupChatKey As String, messageId As String)
		Try
			Dim result = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(Date.Now), userID, messageId, groupChatKey, False, False, False, ExClient.Client.UserId)
			' With no record found, isFile becomes False, and the AndAlso below short-circuits
			' before result.Type is read, so a missing record cannot cause a null dereference.
			Dim isFile As Boolean? = If(result IsNot Nothing, result.IsFile, False)
			' Only type "R" counts. For example, a record with IsFile True and Type "S" gives
			' isFileSent False, and nothing is deleted.
			Dim isFileSent As Boolean? = (isFile = True AndAlso result.Type = "R")
			' Never Nothing, because both branches of If give a plain Boolean, so the If test
			' below cannot fail on a null.
			Dim shouldDeleteFile As Boolean? = If(isFileSent = True AndAlso Not String.IsNullOrEmpty(result.FilePath), True, False)
			If shouldDeleteFile Then Func.DeleteFile(result.FilePath)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' The userID string is used as the group key: EditGroupChatLog gets it directly, and
	''' DeleteFileOfMessage gets it as groupChatKey with user id 0.
	''' </summary>
	Public Shared Sub DeleteGroupChatLog(userID As String, messageId As String, Optional isUnread As Boolean = False)
		Try
			EditGroupChatLog(userID, messageId, "", Date.Now, isUnread)
			DeleteFileOfMessage(0, userID, messageId)
			OMLOGDB.DeleteStarredMessage(messageId)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' An empty tableName falls back to today's table. With isAcknowledgement set, the user is
	''' looked up without a null check, so if GetUser returns Nothing, user.Key throws and the catch
	''' skips the database update.
	''' </summary>
	Public Shared Sub UpdateUnreadMessage(toUserID As Long, messageIDs As String(), Optional ByVal tableName As String = "", Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isAcknowledged As Boolean = False)
		Try

			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			If isAcknowledgement Then
				Dim user As LUser = UserCollection.GetUser(toUserID)
				ICHAT_TABS.GetExtendsArg(user.Key)
			End If
			' The False argument is passed through to UpdateUnreadMessages unchanged, together
			' with both acknowledgement flags.
			OMLOGDB.UpdateUnreadMessages(tableName, toUserID, messageIDs, False, isAcknowledgement, isAcknowledged)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Function that updates the cell value of the unread cell 
	''' </summary>
	Public Shared Sub UpdateAcknowledgementMessage(toUserID As Long, messageID As String, Optional ByVal tableName As String = "", Optional ByVal isAcknowledge As Boolean = False, Optional ByVal isAcknowledged As Boolean = False, Optional ByVal needToSaveOfflineDB As Boolean = True, Optional ByVal isUnread As Boolean = True)
		Try
			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' The user lookup runs on every call, not only for acknowledgements. An unknown
			' toUserID only skips the tab lookup; the update and the offline queue still run.
			Dim user As LUser = UserCollection.GetUser(toUserID)
			If user IsNot Nothing Then ICHAT_TABS.GetExtendsArg(user.Key)
			' isUnread defaults to True here. isAcknowledge is not sent to this update; it reaches
			' only the offline queue below.
			OMLOGDB.UpdateAcknowledgementMessage(tableName, toUserID, messageID, isUnread, isAcknowledged)
			If needToSaveOfflineDB Then
				' While the client is not authenticated, the id, table and both acknowledgement
				' flags are written to the offline store. The toUserID > 0 test excludes 0 and
				' negative ids.
				If Not ExClient.Client.Authenticated AndAlso toUserID > 0 Then MessageAcknowledgement.SaveOfflineMessageIDs(toUserID, messageID, tableName, isAcknowledge, isAcknowledged, "", False, "")
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Function that updates the cell value of the unread cell 
	''' </summary>
	Public Shared Sub UpdateGroupChatAcknowledgementMessage(groupKey As String, messageID As String, Optional ByVal tableName As String = "", Optional ByVal isAcknowledge As Boolean = False, Optional ByVal isAcknowledged As Boolean = False, Optional ByVal needToSaveOfflineDB As Boolean = True, Optional ByVal isUnread As Boolean = True, Optional ByVal isChatRoom As Boolean = False)
		Try
			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' The tab lookup happens only for acknowledgements, and the key is used directly with
			' no user lookup.
			If isAcknowledge Then ICHAT_TABS.GetExtendsArg(groupKey)
			OMLOGDB.UpdateGroupChatAcknowledgementMessage(tableName, groupKey, messageID, isUnread)
			If needToSaveOfflineDB Then
				' Group entries are queued with user id 0 plus groupKey and isChatRoom. There is
				' no positive-id check here, unlike the one-to-one version.
				If Not ExClient.Client.Authenticated Then MessageAcknowledgement.SaveOfflineMessageIDs(0, messageID, tableName, isAcknowledge, isAcknowledged, groupKey, isChatRoom, "")
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Function that updates the cell value of the unread cell 
	''' </summary>
	''' <param name="key"></param>
	Public Shared Sub UpdateGroupUnreadMessage(key As String, messageIDs As String(), Optional ByVal tableName As String = "")
		Try

			' An empty tableName falls back to today's table. The False argument goes to
			' UpdateGroupChatUnreadMessages.
			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			OMLOGDB.UpdateGroupChatUnreadMessages(tableName, key, messageIDs, False)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub UpdateGroupAcknowledgedUsers(key As String, messageID As String, displayName As String, Optional ByVal tableName As String = "")
		Try

			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' Passes the acknowledging user's displayName to OMLOGDB, keyed by group key and
			' message id.
			OMLOGDB.UpdateGroupChatAcknowledgedUsers(tableName, key, messageID, displayName)

		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub UpdateSingleChatAcknowledgedUser(userID As Long, messageID As String, displayName As String, Optional ByVal tableName As String = "")
		Try
			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' Same as the group version but keyed by the Long user id.
			OMLOGDB.UpdateSingleChatAcknowledgedUser(tableName, userID, messageID, displayName)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Function that updates the cell value of the unread cell 
	''' </summary>
	''' <param name="toUserID"></param>
	Public Shared Sub UpdateUnreadMessage(toUserID As Long, messageID As String, Optional ByVal tableName As String = "")
		Try

			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' Single-message form of the array overload; it passes False and does no
			' acknowledgement or tab handling.
			OMLOGDB.UpdateUnreadMessage(tableName, toUserID, messageID, False)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Function that load and updates the cell value of the delivered cell in the database
	''' </summary>
	''' <param name="toUserID"></param>
	''' <param name="messageID"></param>
	Public Shared Sub UpdateDeliveredMessage(toUserID As Long, messageID As String, Optional ByVal tableName As String = "")
		Try

			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' Passes True to mark the message as delivered in the chosen table.
			OMLOGDB.UpdateDeliveredMessage(tableName, toUserID, messageID, True)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub UpdateServerDeliveredMessage(toUserID As Long, messageID As String, Optional ByVal tableName As String = "")
		Try

			If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Date.Now)
			' Passes True for the server-delivered flag. A message logged on a different day needs
			' its tableName passed in, since the default is today's table.
			OMLOGDB.UpdateServerDeliveredMessage(tableName, toUserID, messageID, True)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub SaveOfflineMessage(createdTime As DateTime, FromID As Long, ToID As Long, ToName As String, FromName As String, messageId As String, Message As String, Optional ByVal format As String = "", Optional ByVal subject As String = "", Optional ByVal priority As String = "", Optional ByVal readusers As String = "", Optional ByVal isunread As Boolean = False, Optional ByVal isannouncement As Boolean = False, Optional ByVal ismail As Boolean = False, Optional ByVal isfile As Boolean = False, Optional ByVal filesattached As String = "", Optional ByVal filename As String = "", Optional ByVal filepath As String = "", Optional ByVal filesize As String = "", Optional ByVal filemode As String = "", Optional ByVal pluginid As Long = 0, Optional ByVal autoclose As String = "", Optional ByVal mtype As Boolean = True, Optional ByVal ccusers As String = "", Optional ByVal plugin As String = "", Optional ByVal serverkey As String = "", Optional ByVal ischatroom As Boolean = False, Optional ByVal sid As String = "", Optional ByVal isEdit As Boolean = False, Optional ByVal isRetryFile As Boolean = False, Optional ByVal replyId As String = "", Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isHtml As Boolean = False)
		Try
			' Stores ToID as the DTO's UserID and replyId as ReplyMessageID. This path does not
			' check CHATLOG_SAVE, so offline messages are kept even when chat logging is off.
			OMLOGDB.AddOfflineMsg(New OM.OMDB.DTO.OfflineMessage() With {.CreatedTime = createdTime, .FromID = FromID, .UserID = ToID, .PluginID = pluginid, .FromName = FromName, .ToName = ToName, .CCusers = ccusers, .Message = Message, .Format = format, .MessageID = messageId, .Subject = subject, .MType = mtype, .Priority = priority, .ReadUsers = readusers, .IsUnread = isunread, .IsMail = ismail, .IsFile = isfile, .IsAnnouncement = isannouncement, .FilesAttached = filesattached, .AutoClose = autoclose, .FileName = filename, .FilePath = filepath, .FileSize = filesize, .Serverkey = serverkey, .IsChatRoom = ischatroom, .Plugin = plugin, .FileMode = filemode, .SID = sid, .IsEdit = isEdit, .IsRetryFile = isRetryFile, .ReplyMessageID = replyId, .IsAcknowledgement = isAcknowledgement, .IsHtml = isHtml})
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Public Shared Sub EditOfflineLog(userID As Long, messageId As String, message As String)
		Try
			' The offline store is addressed by user id and message id only; no date-derived table
			' is involved.
			OMLOGDB.UpdateOfflineMessage(userID, messageId, message)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

#End Region

	''' <summary>
	''' Reads the configuration once. IsDebug is applied whenever it is present, but every other
	''' value is applied only when the settings store is empty. Each non-empty config value
	''' overrides the matching field of the current defaults, and an empty value keeps the existing
	''' default.
	''' </summary>
	Private Shared Sub LoadDefaultAttributes()
		Try
			Dim struct = ConfigHelper.ReadAll
			' A missing configuration leaves both the debug flag and the defaults untouched.
			If struct Is Nothing Then Exit Sub

			If Not String.IsNullOrEmpty(struct.IsDebug) Then ExClient.Client.IsDebug = Func.CBoolean(struct.IsDebug)

            ' Any existing settings row stops here, so configuration never overwrites saved user
            ' settings.
            If OMDB.GetSettingsCount() > 0 Then Exit Sub
            Dim defaultAttributes = New DefaultAttributes()

            ' Replaces the object created above, so the overrides apply on top of the defaults
            ' from UserSettings.
            defaultAttributes = UserSettings.GetDefaultAttributes

			' Inverted: a true ProfilePicture setting means HidePhoto is False.
			If Not String.IsNullOrEmpty(struct.ProfilePicture) Then defaultAttributes.HidePhoto = Not Func.CBoolean(struct.ProfilePicture)
			If Not String.IsNullOrEmpty(struct.FavoritesTab) Then defaultAttributes.FavouriteUsers = Func.CBoolean(struct.FavoritesTab)
			If Not String.IsNullOrEmpty(struct.RecentTab) Then defaultAttributes.RecentUsers = Func.CBoolean(struct.RecentTab)
			If Not String.IsNullOrEmpty(struct.WindowView) Then defaultAttributes.WindowView = struct.WindowView
			If Not String.IsNullOrEmpty(struct.ChatView) Then defaultAttributes.CompactView = ConfigHelper.ConvertChatViewToDisplay(struct.ChatView)
			If Not String.IsNullOrEmpty(struct.StatusNotification) Then defaultAttributes.StatusPopup = Func.CBoolean(struct.StatusNotification)
			If Not String.IsNullOrEmpty(struct.OfflineUsersGroup) Then defaultAttributes.OfflineUser = Func.CBoolean(struct.OfflineUsersGroup)
			If Not String.IsNullOrEmpty(struct.SignOutAll) Then defaultAttributes.SignOut = Func.CBoolean(struct.SignOutAll)
			If Not String.IsNullOrEmpty(struct.MinimizeIdle) Then defaultAttributes.ChatIdle = Func.CBoolean(struct.MinimizeIdle)
			If Not String.IsNullOrEmpty(struct.IncludeOfflineUsersGroup) Then defaultAttributes.AddOffline = Func.CBoolean(struct.IncludeOfflineUsersGroup)
			If Not String.IsNullOrEmpty(struct.AutoSwitchNewTab) Then defaultAttributes.AutoSwitchNewTab = Func.CBoolean(struct.AutoSwitchNewTab)
			If Not String.IsNullOrEmpty(struct.HistoryDefault) Then defaultAttributes.ChatHistory = ConfigHelper.ConvertChatHistoryToDisplay(struct.HistoryDefault)
			If Not String.IsNullOrEmpty(struct.NewChatPopup) Then defaultAttributes.Popup = ConfigHelper.ConvertChatPopupToDisplay(struct.NewChatPopup)
			If Not String.IsNullOrEmpty(struct.NewMessagePopup) Then defaultAttributes.Bottom = Func.CBoolean(struct.NewMessagePopup)
			If Not String.IsNullOrEmpty(struct.RDColor) Then defaultAttributes.colormode = CType(ConfigHelper.ConvertRDColorToDisplay(struct.RDColor), Integer)
			If Not String.IsNullOrEmpty(struct.RDInterval) Then
				Dim value As Short
				' A value that fails to parse leaves value at 0. For example, "abc", or "40000"
				' (above the Short maximum of 32767), gives 0, and the existing interval is kept
				' because only positive values are applied.
				Short.TryParse(struct.RDInterval, value)
				If value > 0 Then defaultAttributes.updateinterval = CType(value, Integer)
			End If
			If Not String.IsNullOrEmpty(struct.RDShareCursor) Then defaultAttributes.sharecursor = Func.CBoolean(struct.RDShareCursor)
			If Not String.IsNullOrEmpty(struct.RDAllowControl) Then defaultAttributes.controldesktop = Func.CBoolean(struct.RDAllowControl)
			If Not String.IsNullOrEmpty(struct.SoundLogin) Then defaultAttributes.IsLoginSound = Func.CBoolean(struct.SoundLogin)
			If Not String.IsNullOrEmpty(struct.SoundLogout) Then defaultAttributes.IsLogoutSound = Func.CBoolean(struct.SoundLogout)
			If Not String.IsNullOrEmpty(struct.SoundMessage) Then defaultAttributes.IsMessageSound = Func.CBoolean(struct.SoundMessage)
			If Not String.IsNullOrEmpty(struct.SoundRing) Then defaultAttributes.IsRingSound = Func.CBoolean(struct.SoundRing)
			If Not String.IsNullOrEmpty(struct.SoundBuzz) Then defaultAttributes.IsBuzzSound = Func.CBoolean(struct.SoundBuzz)
			If Not String.IsNullOrEmpty(struct.ShowToolbar) Then defaultAttributes.ShowToolBar = Func.CBoolean(struct.ShowToolbar)
			If Not String.IsNullOrEmpty(struct.ShowUserPopupMessage) Then defaultAttributes.ShowPopupMessage = Func.CBoolean(struct.ShowUserPopupMessage)
			If Not String.IsNullOrEmpty(struct.ConfirmExit) Then defaultAttributes.ConfirmationExit = Func.CBoolean(struct.ConfirmExit)
			If Not String.IsNullOrEmpty(struct.WindowsStartup) Then defaultAttributes.LoadStartup = Func.CBoolean(struct.WindowsStartup)
			If Not String.IsNullOrEmpty(struct.SpellChecker) Then defaultAttributes.SpellCheck = Func.CBoolean(struct.SpellChecker)
			If Not String.IsNullOrEmpty(struct.SingleClickChat) Then defaultAttributes.ClickChat = Func.CBoolean(struct.SingleClickChat)
			If Not String.IsNullOrEmpty(struct.ShowIdle) Then defaultAttributes.ShowIdle = Func.CBoolean(struct.ShowIdle)
			If Not String.IsNullOrEmpty(struct.IdleInterval) Then
				Dim value As Short
				' Same parse rule as the remote-desktop interval: non-numeric, out-of-range, zero
				' or negative input keeps the existing IdleMinute.
				Short.TryParse(struct.IdleInterval, value)
				If value > 0 Then defaultAttributes.IdleMinute = CType(value, Integer)
			End If
			If Not String.IsNullOrEmpty(struct.AutoCopyText) Then defaultAttributes.AutoCopy = Func.CBoolean(struct.AutoCopyText)
			If Not String.IsNullOrEmpty(struct.ConvertNetworkPath) Then defaultAttributes.NetworkPath = Func.CBoolean(struct.ConvertNetworkPath)
			If Not String.IsNullOrEmpty(struct.LeaveGroupChat) Then defaultAttributes.LeaveGC = Func.CBoolean(struct.LeaveGroupChat)
			If Not String.IsNullOrEmpty(struct.DuplexMode) Then defaultAttributes.Duplex = Func.CBoolean(struct.DuplexMode)
			If Not String.IsNullOrEmpty(struct.EchoCancellation) Then defaultAttributes.EchoCancel = Func.CBoolean(struct.EchoCancellation)
			If Not String.IsNullOrEmpty(struct.DefaultLanguage) Then defaultAttributes.Language = struct.DefaultLanguage

            ' Runs only if every conversion above succeeded; the empty Catch means any failure
            ' drops all overrides silently, with nothing logged.
            UserSettings.SetDefaultAttributes(defaultAttributes)
        Catch ex As Exception
		End Try
	End Sub


End Class
