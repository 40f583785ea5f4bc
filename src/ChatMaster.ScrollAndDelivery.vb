' Keeps a chat's embedded browser view in step with conversation state: it scrolls the message
' pane, stores the scroll offset on each chat's ExtendsChatArgs, repaints each message's status
' bullet as delivery, server-delivery, seen and acknowledgement events arrive, and injects CSS and
' script into browser documents. Status calls flow from the Set...Message methods into
' ChangeBulletStatus, which reads the bullet's current img class, picks the class to show and
' rewrites the element through GetBulletImage. Actions and frmUsers are then told so stored and
' recent-tab state follow. Scroll state is shared through the args (ScrollTop, IsReplyMsgArrow,
' IsBlinkingArrow) and the _isScrollTimerEnd flag. Bullets are looked up by "b_" plus the message
' id, acknowledgement markers by "a_" plus the message id.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Timers
Imports TortaTro.HtmlHelper
Imports OM.Common

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' True only when the args' Key equals _sendKey.Bare; Nothing gives False, and a thrown
    ''' exception is logged and the function falls out with the Boolean default, False.
    ''' </summary>
    Private Function IsActiveChatKey(xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg IsNot Nothing Then
                Return (xArg.Key = _sendKey.Bare)
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Brings the pane to its end, except when an incoming message arrives while the reader is
    ''' scrolled to the middle: then the blinking arrow is started, or only flagged on the args for
    ''' a chat that is not the send key's, instead of scrolling.
    ''' </summary>
    Public Sub ScrollToBottom(ByVal xArg As ExtendsChatArgs, Optional isIncoming As Boolean = False)
        Try
            If IsWebBrowserDisposed(True) OrElse xArg Is Nothing Then Return

            ' A pending reply arrow is cleared on every call, so it never outlives a scroll to
            ' bottom.
            If xArg.IsReplyMsgArrow Then
                xArg.IsReplyMsgArrow = False
                picReplyMsgArrow.Visible = False
            End If


            ' With no scroll timer and the window active, the saved position is restored once;
            ' setting _isScrollTimerEnd makes later calls skip this branch while the flag stays
            ' True.
            If _isScrollTimerEnd = False AndAlso _tmrScroll Is Nothing Then
                If IsActiveWindow(Me.Handle) Then
                    SetScrollPosition(xArg)
                    _isScrollTimerEnd = True
                End If
            End If

            If ICHAT_TABS.IsActiveChatKey(xArg) OrElse IS_CUSTOM_CLIENT Then
                If isIncoming = True AndAlso _isScrollTimerEnd = True Then
                    If IsActiveWindow(Me.Handle) OrElse IS_CUSTOM_CLIENT Then
                        If webChat.Document IsNot Nothing AndAlso IsScrollInMiddle(xArg) Then
                            ' For a chat other than the send key's, the arrow is only remembered
                            ' on the args and the method returns without scrolling, leaving the
                            ' shown view alone.
                            If IsActiveChatKey(xArg) Then
                                StartBlinkingArrow(xArg)
                            Else
                                xArg.IsBlinkingArrow = True
                                Return
                            End If
                        Else
                            ' The reader is already at the end, or there is no document yet, so
                            ' both arrows are hidden and the reply flag cleared, letting the
                            ' scroll below run.
                            picArrowBlink.Visible = False
                            picReplyMsgArrow.Visible = False
                            xArg.IsReplyMsgArrow = False
                        End If
                    End If
                End If
            End If

            Try
                ' Outgoing calls always scroll; incoming ones scroll only while no blinking arrow
                ' shows. The Body.All.Count test skips a document with no elements yet.
                If picArrowBlink.Visible = False OrElse isIncoming = False Then
                    If webChat.Document IsNot Nothing AndAlso webChat.Document.Body IsNot Nothing AndAlso webChat.Document.Body.All.Count > 0 Then
                        ICHAT_TABS.ScrollToBottom(Me, xArg)
                        SetScrollTopToXrg(xArg, 0)
                    End If
                End If

            Catch ex As Exception
                Func.LogData("ScrollToBottom1", ex)
            End Try

            ' picArrowBlink is read again because the branches above may have changed its
            ' visibility.
            If picArrowBlink.Visible = False Then
                SetScrollPosition(xArg)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the body's current scroll offset from ICHAT_TABS into xArg.ScrollTop, then lets a
    ''' showing reply arrow hide. Returns early while the browser control is not created or has no
    ''' document.
    ''' </summary>
    Public Sub SetScrollTopToXrg(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse webChat.Document Is Nothing OrElse webChat.Created = False Then Return
            Dim scrollTop = ICHAT_TABS.GetBodyScrollTop(Me, xArg)
            ' The two-argument overload only stores the value on the args; it does not move the
            ' view.
            SetScrollTopToXrg(xArg, CInt(scrollTop))

            CheckReplyMessageArrow(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing xArg raises inside the Try and is logged rather than thrown to the caller.
    ''' </summary>
    Public Sub CheckReplyMessageArrow(xArg As ExtendsChatArgs)
        Try
            If xArg.IsReplyMsgArrow Then
                HideReplyArrowOnScroll(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetScrollTopToXrg(ByVal xArg As ExtendsChatArgs, scrollTop As Long)
        Try
            xArg.ScrollTop = scrollTop
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToTop(ByVal xArg As ExtendsChatArgs)
        Try
            ICHAT_TABS.ScrollToTop(Me, xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToElement(ByVal xArg As ExtendsChatArgs, elem As HtmlElement, Optional increaseHeight As Short = 0)
        ICHAT_TABS.ScrollToElement(Me, xArg, elem, increaseHeight)
    End Sub

    ''' <summary>
    ''' Sums OffsetRectangle.Left up the offset-parent chain to get the element's horizontal page
    ''' position. The loop stops when reading OffsetRectangle on a Nothing parent throws and the
    ''' inner Catch sets isEnd. Example: element Left 10 inside a parent at Left 40 whose
    ''' OffsetParent is Nothing gives 10 + 40 = 50. A Nothing elem is logged and 0 returned.
    ''' </summary>
    Public Function GetXOffSet(ByVal elem As HtmlElement) As Integer
        Try
            Dim total As Integer = elem.OffsetRectangle.Left
            Dim curParent As HtmlElement = elem.OffsetParent
            Dim isEnd As Boolean = False
            While Not isEnd
                Try
                    total += curParent.OffsetRectangle.Left
                    curParent = curParent.OffsetParent
                Catch ex As Exception
                    isEnd = True
                End Try
            End While
            Return total
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same walk as GetXOffSet using Top; here a failure on elem itself is swallowed without
    ''' logging and 0 is returned.
    ''' </summary>
    Public Function GetYOffSet(ByVal elem As HtmlElement) As Integer
        Try
            Dim total As Integer = elem.OffsetRectangle.Top
            Dim curParent As HtmlElement = elem.OffsetParent
            Dim isEnd As Boolean = False
            While Not isEnd
                Try
                    total += curParent.OffsetRectangle.Top
                    curParent = curParent.OffsetParent
                Catch ex As Exception
                    isEnd = True
                End Try
            End While
            Return total
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Repoints each image's src at a file of the same name in the Emotions folder beside the
    ''' executable. Example: src "a/b/smile.gif" has its last "/" at 4, Mid from 5 keeps
    ''' "smile.gif", giving that folder plus "smile.gif". A src with no "/" has InStrRev 0, so Mid
    ''' from 1 keeps it whole. On error Nothing is returned.
    ''' </summary>
    Private Function ReplaceImgTag(document As HtmlDocument) As HtmlDocument
        Try
            Dim strSource As String
            Dim strEmetioconPath As String = Path.GetDirectoryName(Application.ExecutablePath) & "\Emotions\"
            For Each htmlElel As HtmlElement In document.Images
                strSource = Mid(htmlElel.GetAttribute("src"), InStrRev(htmlElel.GetAttribute("src"), "/") + 1)
                htmlElel.SetAttribute("src", strEmetioconPath & strSource)
            Next

            Return document
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Marks each message still queued in OrangeMessageCollection for this chat as read, or lock
    ''' when sealed, then drops the chat from that queue. Bullet repainting needs a document body;
    ''' the title-bar count and OrangeChatHelper cleanup run either way.
    ''' </summary>
    Public Sub ChangeMsgtimeColor(ByVal xArg As ExtendsChatArgs)
        Try
            If IsWebBrowserDisposed(True) Then Return
            If ICHAT_TABS.GetDocumentBody(Me, xArg) IsNot Nothing Then
                Dim messagesArr As List(Of String) = OrangeMessageCollection.GetOrangeMessages(xArg.Key)
                If messagesArr IsNot Nothing Then
                    Dim cls As String = IIf(xArg.IsSeal, "lock", "read")
                    For Each messageID As String In messagesArr
                        ChangeBulletStatus(xArg, messageID, cls)
                    Next
                    OrangeMessageCollection.RemoveUser(xArg.Key)
                End If
            End If

            If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                TitlebarChatCount.ReplaceUser(xArg.Key)
                frmMain.ChangeTitleInTaskBar(False)
            End If

            OrangeChatHelper.RemoveChat(xArg.Key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message id is the second "_" piece of the parent's Id, e.g. parent "b_42" gives "42". No
    ''' parent, or an Id without "_", ends with the Boolean default False, the index error being
    ''' swallowed.
    ''' </summary>
    Private Function CheckAckMessageExists(xArg As ExtendsChatArgs, el As HtmlElement) As Boolean
        Try
            If el.Parent IsNot Nothing Then
                Dim messageID As String = el.Parent.Id.Split("_")(1)
                Return AckUnreadMessageCollection.CheckMessageExists(xArg.Key, messageID)
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Forces the lock class and image with no check of the bullet's current state; a missing
    ''' element is ignored silently.
    ''' </summary>
    Private Sub SetsealedMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            webChat.Document.Body.Document.GetElementById("b_" & id).SetAttribute("className", "bullet lock_bullet")
            webChat.Document.Body.Document.GetElementById("b_" & id).InnerHtml = GetBulletImage("", "lock")
        Catch
        End Try
    End Sub

    Private Sub SetNondeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            webChat.Document.Body.Document.GetElementById("b_" & id).InnerHtml = GetBulletImage(Constants.NOT_DELIVERED_YET, "non-delivered")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the class of the first img inside bullet "b_"+id and maps the requested className
    ''' against it before rewriting the bullet. Deleted bullets are never touched, and read, lock
    ''' and exact edit are final; in group chats and rooms a bullet already at the design's default
    ''' group status is final too.
    ''' </summary>
    Private Sub ChangeBulletStatus(ByVal xArg As ExtendsChatArgs, ByVal id As String, ByVal className As String)
        Try
            If IsWebBrowserDisposed(True) Then Return
            Dim sourceEl As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & id))
            If sourceEl Is Nothing Then Return
            Dim classNameValue As String = sourceEl.GetElementsByTagName("img")(0).GetAttribute("className").ToLower()
            If classNameValue.Contains("delete") = False Then
                If classNameValue = "read" OrElse classNameValue = "lock" OrElse classNameValue = "edit" Then Return 'prevent this status to be change
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If classNameValue = ICHAT_DESIGN.GetGroupChatDefaultMessageStatus() Then Return
                End If

                ' Exact "edit" has already returned, so this matches longer classes such as
                ' edit-delivered, keeping the edit marker while updating the delivery stage.
                If classNameValue.Contains("edit") Then
                    ' set edit message classname with the current css
                    Select Case className
                        Case "delivered"
                            className = "edit-delivered"
                        Case "server-delivered"
                            className = "edit-server-delivered"
                        Case Else
                            className = "edit"
                    End Select
                End If

                ' Sealed chat whose bullet is still in a plain delivery class: lock-* requests are
                ' mapped back to their plain form and anything else becomes read. Example: current
                ' "delivered", requested "lock-server-delivered" gives "server-delivered".
                If xArg.IsSeal Then
                    Dim isSealDeliverColor As Boolean
                    Select Case classNameValue
                        Case "non-delivered", "server-delivered", "delivered"
                            isSealDeliverColor = True
                    End Select

                    If isSealDeliverColor Then
                        Select Case className
                            Case "lock-delivered"
                                className = "delivered"
                            Case "lock-server-delivered"
                                className = "server-delivered"
                            Case Else
                                className = "read"
                        End Select
                    End If
                Else
                    ' Unsealed chat whose bullet is in a lock-* delivery class: plain requests
                    ' gain the lock- prefix and anything else becomes lock. Example: current
                    ' "lock-delivered", requested "server-delivered" gives
                    ' "lock-server-delivered".
                    Dim isNonSealDeliverColor As Boolean
                    Select Case classNameValue
                        Case "lock-non-delivered", "lock-server-delivered", "lock-delivered"
                            isNonSealDeliverColor = True
                    End Select

                    If isNonSealDeliverColor Then
                        Select Case className
                            Case "delivered"
                                className = "lock-delivered"
                            Case "server-delivered"
                                className = "lock-server-delivered"
                            Case Else
                                className = "lock"
                        End Select
                    End If

                End If
                ' The whole inner HTML is replaced, dropping the old img; where neither mapping
                ' applied the requested class is used unchanged.
                sourceEl.InnerHtml = GetBulletImage("", className)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sealed chats only repaint as lock-delivered and refresh the recent tab, without
    ''' Actions.UpdateDeliveredMessage. Otherwise the delivered state is stored for ToUser's UserId
    ''' even when isSameUser, but the bullet and recent tab are then left alone.
    ''' </summary>
    Public Sub SetDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String, Optional tableName As String = "", Optional isSameUser As Boolean = False)
        Try
            If xArg.IsSeal Then
                If Not isSameUser Then
                    ChangeBulletStatus(xArg, id, "lock-delivered")
                End If
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
                End If
                Return
            End If

            If Not isSameUser Then
                ChangeBulletStatus(xArg, id, "delivered")
            End If

            Actions.UpdateDeliveredMessage(xArg.ToUser.UserId, id, tableName)

            If isSameUser Then Return

            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, True, False, False)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each id goes through the single-id overload, which catches its own errors, so one failing id
    ''' does not stop the rest.
    ''' </summary>
    Public Sub SetDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal ids As String(), Optional tableName As String = "", Optional isSameUser As Boolean = False)
        Try
            For Each id As String In ids
                SetDeliveredMessage(xArg, id, tableName, isSameUser)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sealed chats repaint as lock-server-delivered without storing. Otherwise the bullet goes
    ''' through the two-argument overload and Actions receives an empty string in place of a Nothing
    ''' tableName.
    ''' </summary>
    Public Sub SetServerDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String, tableName As String)
        Try
            If xArg.IsSeal Then
                ChangeBulletStatus(xArg, id, "lock-server-delivered")
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
                End If

                Return
            End If

            If tableName Is Nothing Then tableName = String.Empty

            SetServerDeliveredMessage(xArg, id)
            Actions.UpdateServerDeliveredMessage(xArg.ToUser.UserId, id, tableName)

            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, True, False, True, False)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetServerDeliveredMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            ChangeBulletStatus(xArg, id, "server-delivered")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When an "a_" marker for the message exists, only the page script updateacknowledgement is
    ''' invoked with the two class names and nothing is stored. Otherwise the status is inserted,
    ''' then optionally stored and tracked as unread.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional displayName As String = "", Optional isDisplayOnly As Boolean = False)
        Try
            If webChat.Document.GetElementById($"a_{messageID}") IsNot Nothing Then
                webChat.Document.InvokeScript("updateacknowledgement", {messageID, "r-active", "r-inactive"})
            Else
                Dim ackButton As String = ICHAT_DESIGN.GetAckButton(xArg, messageID, tableName)
                Dim cls As String = "r-inactive"
                Dim spClass As String = String.Empty

                ' The signed-in client's own acknowledgement gets the s- classes and no ack
                ' button.
                If displayName = ExClient.Client().Displayname Then
                    cls = "s-inactive"
                    spClass = "ack-s-status"
                    ackButton = String.Empty
                End If
                InsertAckStatus(xArg, cls, messageID, tableName, spClass, ackButton, displayName)
                ' isDisplayOnly stops after drawing, so nothing is stored and unread and tab state
                ' stay unchanged.
                If isDisplayOnly Then Return
                ' OTR messages are drawn and tracked as unread but not written through Actions.
                If Not isOTR Then
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, messageID, tableName, True, False, True, True, False)
                    Else
                        Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, messageID, tableName, True, False, True, True)
                    End If
                End If

                ' Skipped only when the window is active and the chat is a room, so one-to-one and
                ' group chats are always tracked as unread here.
                If frmMain.CheckWindowActive(CInt(Me.Handle)) = False OrElse xArg.IsChatRoom = False Then
                    AckUnreadMessageCollection.Add(xArg.Key, messageID, tableName, isOTR)
                    SetTabColor(xArg)
                    frmUsers.SetRecentTabToOrangecolor(xArg.Key)
                    If xArg.IsChatRoom Then
                        xArg.NewMessageExists = True
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A message still awaiting acknowledgement in AckUnreadMessageCollection keeps its bullet;
    ''' otherwise read or lock is painted. Errors are swallowed without logging.
    ''' </summary>
    Public Sub SetSeenMessage(ByVal xArg As ExtendsChatArgs, ByVal id As String)
        Try
            If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, id) = False Then
                ChangeBulletStatus(xArg, id, IIf(xArg.IsSeal, "lock", "read"))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each id is painted seen and removed from unread tracking, then the batch leaves
    ''' OrangeMessageCollection. Sealed chats stop after refreshing the recent tab; group and room
    ''' reads are stored only for an acknowledged message from the signed-in client, one-to-one
    ''' reads only when ToUser is set.
    ''' </summary>
    Public Sub SetSeenMessage(ByVal xArg As ExtendsChatArgs, ByVal ids As String(), Optional tableName As String = "", Optional isAcknowledged As Boolean = False, Optional displayName As String = "")
        Try
            For Each id As String In ids
                SetSeenMessage(xArg, id)
                RemoveUnReadMessageID(xArg, id)
            Next
            OrangeMessageCollection.Remove(xArg.Key, ids)

            If xArg.IsSeal Then
                If RECENT_TAB_SELECTED Then
                    frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
                End If
                Return
            End If

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                If isAcknowledged AndAlso displayName = ExClient.Client().Displayname Then
                    Actions.UpdateGroupUnreadMessage(xArg.Key, ids, tableName)
                End If
            ElseIf xArg.ToUser IsNot Nothing Then
                Actions.UpdateUnreadMessage(xArg.ToUser.UserId, ids, tableName, False, False)
            End If

            If RECENT_TAB_SELECTED Then
                frmUsers.UpdateMessageDeliveryStatus(xArg.Key, False, False, False, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises SetStyleSheet for the given browser, then clears PrevName and PrevDate on the current
    ''' chat's args.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            RaiseEvent SetStyleSheet(wBrowser)
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ClearPrevData(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AppendStyleSheet()
        Try
            Dim document As mshtml.IHTMLDocument2 = CType(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            ' Creating the sheet at index styleSheets.length puts it after all existing sheets, so
            ' its rules win ties over earlier ones.
            CType(document.createStyleSheet("", document.styleSheets.length), mshtml.IHTMLStyleSheet2).cssText = BrowserHelper.GetThemeCSS() & vbCrLf & ICHAT_DESIGN.GetThemeCSS() & ICHAT_TABS.GetOverlayCSS()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a stylesheet at index 0, ahead of any others, and appends a script element to the
    ''' document's head. A document without a head element throws at the lookup below and the error
    ''' is logged.
    ''' </summary>
    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim strBrowserName As String = wBrowser.Name

            Dim styleSheeet As mshtml.IHTMLStyleSheet2 = CType(CType(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)

            ' Only the browser named webchat, in any letter case, gets the emoji, tab and theme
            ' CSS and the tab, split-panel, scroll and top-loading scripts.
            If strBrowserName.ToLower.Equals("webchat") Then
                styleSheeet.cssText = HtmlHelper.GetStyles() & vbCrLf & Emojicss.GetEmojiMenuCSS() & vbCrLf & ICHAT_TABS.GetChatTabsCSS & vbCrLf & ICHAT_DESIGN.GetWebTabCSS & BrowserHelper.GetThemeCSS() & vbCrLf & ICHAT_DESIGN.GetThemeCSS()
            Else
                styleSheeet.cssText = HtmlHelper.GetStyles()
            End If


            Dim style_Node As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)

            Dim script_Node As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim ihtml_Object As mshtml.IHTMLScriptElement = CType(script_Node.DomElement, mshtml.IHTMLScriptElement)
            If strBrowserName.ToLower.Equals("webchat") Then
                ihtml_Object.text = HtmlHelper.GetJavascript() & vbCrLf & ICHAT_TABS.GetChatTabsJS & vbCrLf & ICHAT_TABS.GetSplitPanelJS & vbCrLf & ICHAT_TABS.GetScrollJs & vbCrLf & ICHAT_TABS.GetTopLoadImageJS
            Else
                ihtml_Object.text = HtmlHelper.GetJavascript()
            End If

            style_Node.AppendChild(script_Node)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears previous data before raising SetStyleSheet for webChat; the overload it calls clears
    ''' it again afterwards.
    ''' </summary>
    Public Sub LoadStyleSheet()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ClearPrevData(xArg)

            LoadStyleSheet(Me.webChat)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets PrevName to empty and PrevDate to a fixed early DateTime; Nothing args are ignored.
    ''' </summary>
    Public Sub ClearPrevData(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            xArg.PrevName = String.Empty
            xArg.PrevDate = New DateTime(1900, 1, 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same reset for the gallery's own previous name and date fields.
    ''' </summary>
    Public Sub ClearGalleryPrevData(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            xArg.GalleryPrevName = String.Empty
            xArg.GalleryPrevDate = New DateTime(1900, 1, 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In DEFAULTVIEW a hidden main form is first shown minimized without focus; the chat then
    ''' becomes the active key when it is a notification or the message contains the client's
    ''' display name, matched ignoring case.
    ''' </summary>
    Private Sub ChatwindowStateForMinimizedState(ByVal xArg As ExtendsChatArgs, ByVal Message As String)
        Try
            If DEFAULTVIEW Then
                If frmMain.Visible = False Then
                    ExShowWindow(frmMain.Handle, AppWinStyle.MinimizedNoFocus)
                    frmMain.Visible = True
                End If

                If xArg.IsNotification OrElse Modcommon.Contains(Message, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then ActiveChatHelper.SetActiveKey(xArg.Key, True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
