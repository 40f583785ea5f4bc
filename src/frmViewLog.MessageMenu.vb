' Handles the log viewer's context-menu actions. GetSelectMessageDetails reads the shared
' _activeElement field and walks the HTML around it to find the element that carries the un, id
' and tm attributes, and returns a SelectMessageArg whose IsValid flag gates each menu handler
' that calls it. The star, forward and reply handlers find the stored message in the log table for
' its date through OMLogDB.CTableName. The forward and reply handlers also clean the content with
' ReplaceMessage, turn file messages into a local path, and highlight the message with the page's
' selectelement and unselectelement scripts while a modal dialog is open. The remaining members
' write HTML into page elements by id, read a message's status icon, and reset the gallery
' filters.
Imports System.IO
Imports OM
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet
Imports Newtonsoft.Json.Linq
Imports TortaTro.BackupDesignManager

Partial Public Class frmViewLog
	Inherits OM.Plugin.frmBorder

	''' <summary>
	''' Builds the message description from _activeElement and may reassign that field to a
	''' forwarded div or to a parent, so later reads of the field see the moved element. The result
	''' stays invalid in four cases: there is no element, the message was removed, the class matches
	''' none of the accepted kinds, or an exception is thrown. IsValid is set as the last step, so
	''' an exception at any earlier point leaves it False.
	''' </summary>
	Private Function GetSelectMessageDetails() As SelectMessageArg
		Dim arg As New SelectMessageArg
		Try
			If _activeElement Is Nothing Then Return arg
			Dim isFile As Boolean
			Dim html As String = _activeElement.InnerHtml
			' The class is lowercased once here, so every later comparison is made against
			' lowercase literals.
			Dim classname As String = _activeElement.GetAttribute("classname").ToLower
			Dim messageID As String = String.Empty
			Dim userName As String = String.Empty
			Dim dateMessage As String = String.Empty

			If classname IsNot Nothing Then
				classname = classname.Trim
			End If

			' The default content is the inner HTML of the first pre tag. A missing pre tag
			' becomes an empty string rather than Nothing.
			html = StringHelper.GetFirstPreTagInnerHtml(_activeElement)
			If html Is Nothing Then
				html = String.Empty
			End If
			' Handles a forwarded message by checking each div inside the element. A
			' forward_message div becomes the active element and supplies the text, and the loop
			' continues so that a later small_file div can still override it. A small_file div
			' makes the message a file: its parent becomes the active element, the img src becomes
			' the content, and the loop stops.
			If _activeElement.InnerHtml.Contains("class=""forward_message""") Then
				Dim forwardDivElementCollection = _activeElement.GetElementsByTagName("div")
				If forwardDivElementCollection.Count > 0 Then
					arg.IsForward = True
					For Each forwarddivElement As HtmlElement In forwardDivElementCollection
						Dim forwardClassName As String = forwarddivElement.GetAttribute("classname")
						If forwardClassName = "forward_message" Then
							_activeElement = forwarddivElement
							html = forwarddivElement.InnerText
							If forwarddivElement.Parent.Parent.Parent IsNot Nothing Then
								' ParentID is the id of the forward div's great-grandparent with
								' "c_" removed. For example, "c_123" gives "123". The star,
								' forward and reply handlers use ParentID in place of the
								' message's own id.
								arg.ParentID = forwarddivElement.Parent.Parent.Parent.GetAttribute("id")
							End If
							If Not String.IsNullOrEmpty(arg.ParentID) Then
								arg.ParentID = arg.ParentID.Replace("c_", "")
							End If
							Continue For
						ElseIf forwardClassName = "small_file" Then
							_activeElement = forwarddivElement.Parent
							isFile = True
							html = StringHelper.GetSrcInImgTag(forwarddivElement.InnerHtml)
							Exit For
						End If
					Next
				End If
			End If
			If classname IsNot Nothing Then
				classname = classname.Trim
			End If
			' The removed-message check is an exact, case-sensitive comparison against the whole
			' content.
			If html Is Nothing OrElse html.Equals("This message has been removed") Then
				Return arg
			End If
			' Any class that contains notify_container is reduced to that single value, so the
			' checks below treat all such classes as one case.
			If classname.Contains("notify_container") Then
				classname = "notify_container"
			End If
			' Only these element kinds produce a valid result: a class that matches the design
			' CSS, filename, forward_message, notify_container, any emotion class, or an anchor
			' whose grandparent's class matches the design CSS.
			If MODCOMMON.ICHAT_DESIGN.IsMatchCss(classname) OrElse classname = "filename" OrElse
				classname = "forward_message" OrElse
				classname = "notify_container" OrElse classname.StartsWith("emotion") OrElse
			(_activeElement.TagName.Equals("A") AndAlso MODCOMMON.ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower)) Then

				' The message attributes are read from the parent for an emotion div and from the
				' grandparent for an anchor. Every other element reads them from itself.
				If classname.StartsWith("emotion") AndAlso _activeElement.TagName = "DIV" Then
					html = _activeElement.Parent.InnerHtml
					userName = _activeElement.Parent.GetAttribute("un")
					messageID = _activeElement.Parent.GetAttribute("id")
					dateMessage = _activeElement.Parent.GetAttribute("tm")
				ElseIf _activeElement.TagName.Equals("A") Then
					html = _activeElement.Parent.Parent.InnerText
					userName = _activeElement.Parent.Parent.GetAttribute("un")
					messageID = _activeElement.Parent.Parent.GetAttribute("id")
					dateMessage = _activeElement.Parent.Parent.GetAttribute("tm")
				Else
					Dim strActiveElementHTML As String = ""
					If _activeElement.OuterHtml IsNot Nothing Then
						strActiveElementHTML = _activeElement.OuterHtml
					End If
					' When the content contains a closing anchor tag outside a reply container, or
					' the element is a notification, the plain text of the first pre tag replaces
					' the HTML, which drops the link markup.
					If (html.ToLower.Contains("</a") AndAlso (Not strActiveElementHTML.Contains("class=""reply_container"""))) OrElse classname = "notify_container" Then
						html = StringHelper.GetFirstPreTagInnerText(_activeElement)
					End If
					userName = _activeElement.GetAttribute("un")
					messageID = _activeElement.GetAttribute("id")
					dateMessage = _activeElement.GetAttribute("tm")

					If _activeElement.FirstChild IsNot Nothing Then
						Dim firstChildClassName As String = _activeElement.FirstChild.GetAttribute("classname").ToLower.Trim
						If firstChildClassName = "reply" Then
							firstChildClassName = String.Empty
						End If
						' A first child with no class (a "reply" class counts as none) together
						' with a missing tm attribute means the attributes live one level up. The
						' active element therefore moves to its parent and the user and date are
						' re-read there. The messageID keeps the child's id.
						If String.IsNullOrEmpty(firstChildClassName) AndAlso String.IsNullOrEmpty(dateMessage) Then
							_activeElement = _activeElement.Parent
							userName = _activeElement.GetAttribute("un")
							dateMessage = _activeElement.GetAttribute("tm")
						End If
					End If

					Dim firstChildElement = _activeElement.FirstChild
					If firstChildElement IsNot Nothing Then
						' A leading message-data child is skipped, so the file-type check looks at
						' the second child instead.
						If firstChildElement.GetAttribute("classname").ToLower.Contains("message-data") AndAlso _activeElement.Children.Count > 1 Then
							firstChildElement = _activeElement.Children(1)
						End If

						' For a file_container, the content becomes the img src inside the child,
						' and a missing user or date is filled first from the child and then from
						' the parent. For file and single_inline, the user and date come from the
						' active element, with the child as fallback.
						Select Case firstChildElement.GetAttribute("classname").ToLower.Trim
							Case "file_container"
								isFile = True
								If userName.Equals("") Then
									userName = firstChildElement.GetAttribute("un")
								End If
								If userName.Equals("") Then
									userName = _activeElement.Parent.GetAttribute("un")
								End If
								html = StringHelper.GetSrcInImgTag(firstChildElement.InnerHtml)
								If dateMessage.Equals("") Then
									dateMessage = firstChildElement.GetAttribute("tm")
								End If
								If dateMessage.Equals("") Then
									dateMessage = _activeElement.Parent.GetAttribute("tm")
								End If
							Case "file", "single_inline"
								isFile = True
								userName = _activeElement.GetAttribute("un")
								If String.IsNullOrEmpty(userName) Then
									userName = firstChildElement.GetAttribute("un")
								End If
								dateMessage = _activeElement.GetAttribute("tm")
								If String.IsNullOrEmpty(dateMessage) Then
									dateMessage = firstChildElement.GetAttribute("tm")
								End If
								html = StringHelper.GetSrcInImgTag(_activeElement.InnerHtml)
						End Select
					End If

				End If
				arg.DisplayName = userName
				arg.Content = html
				arg.MessageID = messageID
				' Replace removes every "c_" in the id, so "c_42" becomes "42". This value is the
				' key used to look up the log tables.
				arg.OrgMessageID = messageID.Replace("c_", "")
				arg.MessageDate = dateMessage
				arg.IsFile = isFile
				arg.IsValid = True
			End If
		Catch ex As Exception

		End Try
		Return arg
	End Function

	Private Sub mnustarredmessage_Click(sender As Object, e As EventArgs) Handles mnustarredmessage.Click
		Try
			Dim arg As SelectMessageArg = GetSelectMessageDetails()
			If Not arg.IsValid Then Exit Sub
			' The message date selects the log table. For a forwarded message, ParentID takes the
			' place of the message's own id.
			Dim tableName As String = OMLogDB.CTableName(arg.MessageDate.ToDateTime)
			Dim messageID As String = arg.OrgMessageID
			If Not String.IsNullOrEmpty(arg.ParentID) Then
				messageID = arg.ParentID
			End If
			ToggleStarredMessage(messageID, tableName, arg.DisplayName)
		Catch ex As Exception
			Func.LogData(ex)
		End Try

	End Sub
	''' <summary>
	''' Removes the star when the message is already starred and resets the menu to "Star this
	''' Message". Otherwise, unless deleteOnly is set, it reads the user and group-chat key from the
	''' log table, adds the star, and switches the menu to "Unstar this Message". With deleteOnly
	''' set, an unstarred message is left unchanged.
	''' </summary>
	Private Sub ToggleStarredMessage(messageID As String, Optional tableName As String = "", Optional displayName As String = "", Optional deleteOnly As Boolean = False)
		Try
			Dim targetWebBrowser = webViewLog
			' This record is fetched before the existence check, but only the delete branch uses
			' its UserID and GroupchatKey.
			Dim starredMessages = StarredMessagesHelper.GetStarredMessage(messageID)
			If StarredMessagesHelper.CheckMessageExists(messageID) Then
				StarredMessagesHelper.DeleteMessage(starredMessages.UserID, starredMessages.GroupchatKey, messageID, True, targetWebBrowser)
				mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
				mnustarredmessage.Image = My.Resources.Resources.stary
			ElseIf Not deleteOnly Then
				Dim messageinfo As StarredMsgUserLog = OMLOGDB.GetStarredMessageKey(messageID, tableName)
				StarredMessagesHelper.AddMessage(tableName, messageinfo.UserID, messageinfo.GroupchatKey, messageID, displayName, True, targetWebBrowser)
				mnustarredmessage.Text = ChangeLanguageForText("Unstar this Message")
				mnustarredmessage.Image = My.Resources.Resources.grey_cross
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Private Sub lblSearchIcon_Click(sender As Object, e As EventArgs) Handles lblSearchIcon.Click
		SearchFilter()
	End Sub

	''' <summary>
	''' Looks up the message element by id and then sets the HTML of the first div inside it whose
	''' id matches elementID. The search is limited to that message's divs. Nothing changes if
	''' either element is missing.
	''' </summary>
	Public Sub LoadContentToElement(messageId As String, elementID As String, content As String)
		Try
			Dim messageControl = webViewLog.Document.GetElementById(messageId)
			If messageControl IsNot Nothing Then
				Dim htmlElementList = messageControl.GetElementsByTagName("div")
				If htmlElementList IsNot Nothing Then
					For Each cElement As HtmlElement In htmlElementList
						If cElement.Id = elementID Then
							cElement.InnerHtml = content
							Exit For
						End If
					Next
				End If
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Replaces the HTML of the element with the given id. A missing element is ignored.
	''' </summary>
	Public Sub LoadContentToElement(elementID As String, content As String)
		Try
			Dim cElement As HtmlElement = webViewLog.Document.GetElementById(elementID)
			If cElement IsNot Nothing Then
				cElement.InnerHtml = content
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' When the element's current HTML contains name markup, the profile HTML and then the name
	''' HTML are placed before the new content so the replacement keeps them. Returns True only when
	''' the element was found and written.
	''' </summary>
	Public Function LoadContentToElementWithNameHTML(elementID As String, content As String, Optional nameHtml As String = "", Optional profileHtml As String = "") As Boolean
		Try
			Dim cElement As HtmlElement = webViewLog.Document.GetElementById(elementID)
			If cElement IsNot Nothing Then
				If StringHelper.IsContainsNameHtml(cElement.InnerHtml) Then
					content = profileHtml + nameHtml + content
				End If
				cElement.InnerHtml = content
				Return True
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
		Return False
	End Function

	''' <summary>
	''' Reads the class of the first img inside the element with id "b_" plus messageID. For
	''' example, "read" maps to "delivered" and "edit" maps to "edit-delivered", and any other class
	''' is passed through. orgClassName receives the raw lowercased class. If the element is not
	''' found or an exception is logged, the result is an empty string.
	''' </summary>
	Public Function GetMessageStatusClass(messageID As String, Optional ByRef orgClassName As String = "") As String
		Dim ret As String = String.Empty
		Try
			Dim mElement As HtmlElement = webViewLog.Document.GetElementById(String.Format("b_" & messageID))
			If mElement IsNot Nothing Then
				Dim className As String = mElement.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
				orgClassName = className
				Select Case className
					Case "read"
						ret = "delivered"
					Case "edit"
						ret = "edit-delivered"
					Case Else
						ret = className
				End Select
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try
		Return ret
	End Function

	Private Sub mnuForward_Click(sender As Object, e As EventArgs) Handles mnuForward.Click
		Try
			If _activeElement Is Nothing Then Exit Sub
			Dim html As String = String.Empty
			Dim messageID As String = String.Empty
			Dim userName As String = String.Empty
			Dim dateMessage As String = String.Empty
			Dim selectedArg = GetSelectMessageDetails()
			If Not selectedArg.IsValid Then Exit Sub
			html = selectedArg.Content
			userName = selectedArg.DisplayName
			messageID = selectedArg.MessageID
			dateMessage = selectedArg.MessageDate
			Dim isFile As Boolean = selectedArg.IsFile
			' The content is cleaned before it is handed to the forward dialog.
			html = ReplaceMessage(html)

			If isFile Then
				Dim fileFullPath As String
				Try
					fileFullPath = New Uri(html).LocalPath
				Catch ex As Exception

				End Try

				If Not File.Exists(fileFullPath) Then
					Exit Sub
				Else
					html = fileFullPath
				End If
			End If
			Dim orgMessageID As String = selectedArg.OrgMessageID
			If Not String.IsNullOrEmpty(selectedArg.ParentID) Then
				orgMessageID = selectedArg.ParentID
			End If
			' Looks up the stored message in the table for the message date, using ParentID for
			' forwarded messages. The handler stops if no record is found.
			Dim messageLog As UserLog = OMLogDB.GetLogMessage(OMLogDB.CTableName(dateMessage.ToDateTime), 0, orgMessageID, "", False, False, False, 0)
			If messageLog Is Nothing Then Exit Sub
			Dim ListUsers = frmMain.GetFilterUsersList
			If String.IsNullOrEmpty(ListUsers) Then
				ListUsers = messageLog.UserID
			Else
				ListUsers = String.Format("{0};{1}", ListUsers, messageLog.UserID)
			End If
			If Me.IsDisposed Then Exit Sub
			' The message stays highlighted in the page while the modal dialog is open, and is
			' unselected after the dialog closes.
			If Not String.IsNullOrEmpty(selectedArg.OrgMessageID) Then
				webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
			End If
			Dim userID As Long
			' userID stays 0 for chat rooms and group chats and holds the peer's id only in
			' one-to-one chats.
			If messageLog.IsChatRoom = False AndAlso messageLog.IsGroupChat = False Then userID = messageLog.UserID
			Dim ForwardMessage As New ForwardMessage
			userName = StringHelper.DecodeEscapeSingleQuotes(userName)
			Dim parentkey As String
			' ParentKey is the group-chat key for rooms and groups. Otherwise it is the id of the
			' user matched by display name, and it stays Nothing when no user matches.
			If messageLog.IsChatRoom = True OrElse messageLog.IsGroupChat Then
				parentkey = messageLog.GroupChatKey
			ElseIf Not String.IsNullOrEmpty(userName) Then
				Dim userdisplay = UserCollection.GetUserByName(userName)
				If userdisplay IsNot Nothing Then
					parentkey = userdisplay.UserId
				End If
			End If
			ForwardMessage.ParentKey = parentkey
			ForwardMessage.Init(userName, html, dateMessage, isFile, userID, selectedArg.OrgMessageID, False, "")
			ForwardMessage.ShowDialog()
			ForwardMessage.Dispose()

			webViewLog.Document.InvokeScript("unselectelement", New [String]() {messageID})
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Follows the same path as forwarding, but opens the reply form addressed to the chat the
	''' message came from.
	''' </summary>
	Private Sub mnuReplyMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyMessage.Click
		Try
			Try
				If _activeElement Is Nothing Then Exit Sub

				Dim html As String = String.Empty
				Dim messageID As String = String.Empty
				Dim userName As String = String.Empty
				Dim dateMessage As String = String.Empty

				Dim selectedArg = GetSelectMessageDetails()
				If Not selectedArg.IsValid Then Exit Sub
				html = selectedArg.Content
				userName = selectedArg.DisplayName
				messageID = selectedArg.MessageID
				dateMessage = selectedArg.MessageDate
				Dim isFile As Boolean = selectedArg.IsFile
				html = ReplaceMessage(html)

				If isFile Then
					Dim fileFullPath As String
					Try
						fileFullPath = New Uri(html).LocalPath
					Catch ex As Exception

					End Try

					If Not File.Exists(fileFullPath) Then
						Exit Sub
					Else
						html = fileFullPath
					End If
				End If
				Dim orgMessageID As String = selectedArg.OrgMessageID
				If Not String.IsNullOrEmpty(selectedArg.ParentID) Then
					orgMessageID = selectedArg.ParentID
				End If
				Dim messageLog As UserLog = OMLogDB.GetLogMessage(OMLogDB.CTableName(dateMessage.ToDateTime), 0, orgMessageID, "", False, False, False, 0)
				If messageLog Is Nothing Then Exit Sub

				' When the selected element had no id of its own, the log-table id found above is
				' passed to the reply form.
				If String.IsNullOrEmpty(selectedArg.OrgMessageID) Then
					selectedArg.OrgMessageID = orgMessageID
				End If

				Dim ListUsers = frmMain.GetFilterUsersList
				If String.IsNullOrEmpty(ListUsers) Then
					ListUsers = messageLog.UserID
				Else
					ListUsers = String.Format("{0};{1}", ListUsers, messageLog.UserID)
				End If
				If Me.IsDisposed Then Exit Sub
				If Not String.IsNullOrEmpty(selectedArg.OrgMessageID) Then
					webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
				End If
				Dim targetJid As Jid
				Dim userID As Long
				If messageLog.IsChatRoom = False AndAlso messageLog.IsGroupChat = False Then userID = messageLog.UserID

				userName = StringHelper.DecodeEscapeSingleQuotes(userName)
				' The reply target is a JID built from the group-chat key and the client's display
				' name for rooms and groups, or the JKey of the user stored in the log entry. The
				' handler exits when no target can be found.
				If messageLog.IsChatRoom = True OrElse messageLog.IsGroupChat Then
					targetJid = Modcommon.CreateJID(messageLog.GroupChatKey, ExClient.Client.DisplayName)
				Else
					Dim user = UserCollection.GetUser(CInt(messageLog.UserID))
					If user IsNot Nothing Then
						targetJid = user.JKey
					End If
				End If
				If targetJid Is Nothing Then Exit Sub
				Dim frmReply As New frmReplyMessage
				frmReply.Init(targetJid, selectedArg.OrgMessageID, userName, html, dateMessage, isFile, CBool(messageLog.IsChatRoom), CBool(messageLog.IsGroupChat), False, Nothing)

				frmReply.ShowDialog()
				frmReply.Dispose()


				' The web view may have been disposed while the modal form was open, so it is
				' checked before the message is unselected.
				If Not webViewLog.IsDisposed Then
					webViewLog.Document.InvokeScript("unselectelement", New [String]() {messageID})
				End If
			Catch ex As Exception
				Func.LogData(ex)
			End Try
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Works like a normal reply, but also resolves the sender by display name and passes that
	''' user's JKey with the private flag set to True. jPM stays Nothing when the name matches no
	''' user.
	''' </summary>
	Private Sub mnuReplyPrivateMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyPrivateMessage.Click
		Try
			Try
				If _activeElement Is Nothing Then Exit Sub

				Dim html As String = String.Empty
				Dim messageID As String = String.Empty
				Dim userName As String = String.Empty
				Dim dateMessage As String = String.Empty
				Dim selectedArg = GetSelectMessageDetails()
				If Not selectedArg.IsValid Then Exit Sub
				html = selectedArg.Content
				userName = selectedArg.DisplayName
				messageID = selectedArg.MessageID
				dateMessage = selectedArg.MessageDate
				Dim isFile As Boolean = selectedArg.IsFile
				html = ReplaceMessage(html)

				If isFile Then
					Dim fileFullPath As String
					Try
						fileFullPath = New Uri(html).LocalPath
					Catch ex As Exception

					End Try

					If Not File.Exists(fileFullPath) Then
						Exit Sub
					Else
						html = fileFullPath
					End If
				End If
				Dim orgMessageID As String = selectedArg.OrgMessageID
				If Not String.IsNullOrEmpty(selectedArg.ParentID) Then
					orgMessageID = selectedArg.ParentID
				End If
				Dim messageLog As UserLog = OMLogDB.GetLogMessage(OMLogDB.CTableName(dateMessage.ToDateTime), 0, orgMessageID, "", False, False, False, 0)
				If messageLog Is Nothing Then Exit Sub
				If String.IsNullOrEmpty(selectedArg.OrgMessageID) Then
					selectedArg.OrgMessageID = orgMessageID
				End If
				Dim ListUsers = frmMain.GetFilterUsersList
				If String.IsNullOrEmpty(ListUsers) Then
					ListUsers = messageLog.UserID
				Else
					ListUsers = String.Format("{0};{1}", ListUsers, messageLog.UserID)
				End If
				If Me.IsDisposed Then Exit Sub
				If Not String.IsNullOrEmpty(selectedArg.OrgMessageID) Then
					webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
				End If
				Dim targetJid As Jid
				Dim userID As Long
				If messageLog.IsChatRoom = False AndAlso messageLog.IsGroupChat = False Then userID = messageLog.UserID
				userName = StringHelper.DecodeEscapeSingleQuotes(userName)

				Dim userJabberPM = UserCollection.GetUserByName(userName)
				Dim jPM As Jid
				If userJabberPM IsNot Nothing Then jPM = userJabberPM.JKey
				If messageLog.IsChatRoom = True OrElse messageLog.IsGroupChat Then
					targetJid = Modcommon.CreateJID(messageLog.GroupChatKey, ExClient.Client.DisplayName)
				Else
					Dim user = UserCollection.GetUser(CInt(messageLog.UserID))
					If user IsNot Nothing Then
						targetJid = user.JKey
					End If
				End If
				If targetJid Is Nothing Then
					Exit Sub
				End If
				Dim frmReply As New frmReplyMessage
				frmReply.Init(targetJid, selectedArg.OrgMessageID, userName, html, dateMessage, isFile, CBool(messageLog.IsChatRoom), CBool(messageLog.IsGroupChat), True, jPM)

				frmReply.ShowDialog()
				frmReply.Dispose()

				If Not webViewLog.IsDisposed Then
					webViewLog.Document.InvokeScript("unselectelement", New [String]() {messageID})
				End If
			Catch ex As Exception
				Func.LogData(ex)
			End Try
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Acts only on valid file messages, whose Content holds the img src found by
	''' GetSelectMessageDetails.
	''' </summary>
	Private Sub mnuOpenFileFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFileFolder.Click
		Try
			Dim arg As SelectMessageArg = GetSelectMessageDetails()
			If arg Is Nothing OrElse Not arg.IsValid OrElse Not arg.IsFile Then Exit Sub
			HtmlHelper.OpenFile(arg.Content, True)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Also requires a valid file message, and passes its img src to HtmlHelper.MoveFile.
	''' </summary>
	Private Sub mnuMoveFile_Click(sender As Object, e As EventArgs) Handles mnuMoveFile.Click
		Try
			Dim arg As SelectMessageArg = GetSelectMessageDetails()
			If arg Is Nothing OrElse Not arg.IsValid OrElse Not arg.IsFile Then Exit Sub
			HtmlHelper.MoveFile(arg.Content)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Converts message HTML into the form used by the forward and reply dialogs. Highlight spans
	''' are removed first, and line endings are normalised to CRLF before any step that matches on
	''' CRLF. The remaining steps strip pre tags and reply blocks, turn emoji images into symbols,
	''' and remove anchors. If any step throws, the content is logged and returned as far as it was
	''' processed, and a Nothing input comes back as Nothing.
	''' </summary>
	Private Function ReplaceMessage(content As String) As String
		Try
			If content.ToLower.Contains("id=""highlight_span") Then
				content = StringHelper.RemoveHighlightSpanTag(content)
			End If
			content = StringHelper.ReplaceVblfToVbcrlf(content)
			content = content.Replace(vbCrLf & "<DIV class=emotion>", "<DsIV class=emotion>")
			content = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(content))
			content = StringHelper.ReplacePREToEmpty(content)
			content = StringHelper.ReplaceReplyMessageToEmpty(content)
			content = StringHelper.ReplaceBRamp(content)
			content = StringHelper.ReplaceGTamp(content)
			content = StringHelper.ReplaceLTamp(content)
			content = Pathing.RemoveAnchorTag(content)
		Catch ex As Exception
			Func.LogData(ex)
		End Try
		Return content
	End Function

	''' <summary>
	''' Clears every gallery filter menu check along with its matching Is...Only flag. The search
	''' box text is kept only when clearSearchValue is False.
	''' </summary>
	Private Sub UnCheckGalleryMenu(Optional clearSearchValue As Boolean = True)
		Try
			mnuAll.Checked = False
			mnuMedia.Checked = False
			mnuVideo.Checked = False
			mnuFiles.Checked = False
			mnuLinks.Checked = False
			mnuStarred.Checked = False
			IsMediaOnly = False
			IsVideoOnly = False
			IsFileOnly = False
			IsLinkOnly = False
			IsStarOnly = False
			If clearSearchValue Then
				txtFilterSearch.TBox.Text = String.Empty
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

End Class
