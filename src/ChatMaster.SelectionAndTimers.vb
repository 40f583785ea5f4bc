' Selects and searches text in the chat's embedded browser, and runs the chat window's short-lived
' timers. Selection routines build MSHTML text ranges around a message element or a piece of text,
' while search hands the work to the page script "findit" and keeps the last match index in the
' search box's Tag. Each timer follows one pattern: a Start method creates a System.Timers.Timer
' only while its field is Nothing; the Elapsed handler runs on a thread-pool thread, checks
' disposal and passes the work to the UI thread with BeginInvoke; a Stop method unhooks the
' handler and clears the field so the timer can be started again. Chat-state notices and the
' voice, video and desktop start commands are sent through ExClient.Client.
Imports OM.Common
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced.chatstates
Imports OM.Packet.protocol.advanced.account
Imports OM.Packet.protocol.advanced.room
Imports OM.Packet.protocol.advanced.offline
Imports OM.Packet.protocol.server
Imports System.Threading

Imports System.Web
Imports Newtonsoft
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Runtime.InteropServices.ComTypes

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "选择消息"
    ''' <summary>
    ''' Walks every occurrence of stext in the body and selects a match whose parent element, or for
    ''' a link its grandparent, has outerHTML containing msgid. The loop keeps going after a hit, so
    ''' the last qualifying match is the one left selected.
    ''' </summary>
    Private Sub selectlastmessage(msgid As String, stext As String)
        Try
            If String.IsNullOrEmpty(msgid) OrElse String.IsNullOrEmpty(stext) Then Return
            Dim doc2 = TryCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).body, mshtml.IHTMLBodyElement)
            Dim range = doc2.createTextRange()
            Do While range.findText(stext)
                Debug.Print(range.parentElement().tagName)
                ' The container test is a plain substring match on the markup, so msgid only has
                ' to appear somewhere inside the parent's outerHTML.
                If range.parentElement().parentElement.outerHTML.ToString.Contains(msgid) Then
                    range.select()
                ElseIf range.parentElement().tagName.ToUpper = "A" AndAlso _
                    range.parentElement().parentElement.parentElement.outerHTML.ToString.Contains(msgid) Then
                    range.select()
                End If
                ' Collapsing to the end moves the range past the current match, so the next
                ' findText searches onward instead of finding the same text again.
                range.collapse(False)
            Loop

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the current selection, turns it into a range covering the "b_" element, then moves
    ''' its start and end with calls that pass the next sibling's inner text and its length before
    ''' selecting. If the element has no next sibling, the call throws and the catch logs it.
    ''' </summary>
    Private Sub SelectlastMessage1(msgid As String)
        Try
            If String.IsNullOrEmpty(msgid) Then Return
            Dim doc = DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            ' The call is late-bound through CObj, so GetElementById is resolved on the COM
            ' document at run time rather than on IHTMLDocument2.
            Dim dom = DirectCast(CObj(doc).GetElementById("b_" & msgid), mshtml.IHTMLElement)
            If dom IsNot Nothing Then
                ' Emptying the selection first makes createRange return a fresh range, which
                ' moveToElementText then repositions.
                Dim select1 = doc.selection
                select1.empty()
                Dim myrange = DirectCast(select1.createRange(), mshtml.IHTMLTxtRange)
                myrange.moveToElementText(dom)

                myrange.moveStart(webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText, 0)
                myrange.moveEnd(webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText, webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText.Length)
                myrange.select()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as SelectlastMessage1, but falls back to the "c_" element when there is no "b_"
    ''' element. The start and end are adjusted only when a "b_" element exists, so a "c_" element
    ''' is selected whole.
    ''' </summary>
    Private Sub SelectCopylastMessage(msgid As String)
        Try
            If String.IsNullOrEmpty(msgid) Then Return
            Dim doc = DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            Dim dom = DirectCast(CObj(doc).GetElementById("b_" & msgid), mshtml.IHTMLElement)
            If dom Is Nothing Then dom = DirectCast(CObj(doc).GetElementById("c_" & msgid), mshtml.IHTMLElement)
            If dom IsNot Nothing Then
                Dim select1 = doc.selection
                select1.empty()
                Dim myrange = DirectCast(select1.createRange(), mshtml.IHTMLTxtRange)
                myrange.moveToElementText(dom)

                If webChat.Document.GetElementById("b_" & msgid) IsNot Nothing Then
                    myrange.moveStart(webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText, 0)
                    myrange.moveEnd(webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText, webChat.Document.GetElementById("b_" & msgid).NextSibling.InnerText.Length)
                End If
                myrange.select()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
#End Region
#Region "定位到底部"
    ''' <summary>
    ''' Returns True only when text is found, and leaves the match selected and scrolled to the top
    ''' of the view. Empty text, no match or an exception all return False.
    ''' </summary>
    Private Function FindlastMessage(text As String) As Boolean
        Try
            If String.IsNullOrEmpty(text) Then Return False
            Dim doc2 As mshtml.IHTMLDocument2 = webChat.Document.DomDocument
            Dim select1 As mshtml.IHTMLSelectionObject = doc2.selection
            select1.empty()
            Dim selection As mshtml.IHTMLTxtRange = select1.createRange()
            selection.collapse(False)
            ' The large positive count lets the search run forward through the rest of the
            ' document from the collapsed range.
            If selection.findText(text, 1000000000) Then
                selection.select()
                selection.scrollIntoView(True)
                Return True
            End If
        Catch ex As Exception
            Func.LogData("FindlastMessage", ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Asks the page script for the next match and reports whether the index moved forward by
    ''' exactly one. The Tag holds the previous index. For example, a first result of 4 seeds Tag to
    ''' 3, and 3+1=4 gives True. A next result of 5 also gives True. If the script wraps to 0, then
    ''' 5+1≠0, so the Tag is cleared and the result is False, and the following call seeds the Tag
    ''' again.
    ''' </summary>
    Private Function FindNext(text As String) As Boolean
        Try
            ' Return Nothing from a Boolean function yields False. The same default is returned
            ' when the catch block runs.
            If Me.IsDisposed Then Return Nothing
            Dim index As Int16 = -1
            Dim gallery As Boolean = False
            If Not String.IsNullOrEmpty(text) Then

                Dim extendsarg = GetExtendsArg()
                If extendsarg.GalleryView <> GalleryType.None Then
                    gallery = True
                End If
                ' The arguments are converted to strings: 1 is the forward direction, and gallery
                ' is True whenever the view's GalleryView is not None.
                Dim str As String = webChat.Document.InvokeScript("findit", New String() _
                                                        {text, 1, extendsarg.Key, gallery})
                ' A Nothing result is mapped to -1, meaning no match. A non-numeric result makes
                ' TryParse leave index at 0.
                If str Is Nothing Then str = "-1"
                Int16.TryParse(str, index)
            Else
                ' Empty search text removes the page highlighting instead of searching.
                webChat.Document.InvokeScript("unhighlight")
                Return False
            End If
            If index = -1 Then
                ' The search box text turns orange-red when there is no match and grey when there
                ' is a match.
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If
            ' Seeding the Tag one below the first index makes the first comparison succeed.
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index - 1
            End If
            Dim tagindex As Int16
            Int16.TryParse(txtSearchLog.Tag, tagindex)
            txtSearchLog.Tag = index
            If tagindex + 1 = index Then
                Return True
            Else
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of FindNext. It passes direction 0 to findit, seeds the Tag one above the index, and
    ''' returns True only when the new index equals the previous index minus one.
    ''' </summary>
    Private Function FindPrevious(text As String) As Boolean

        Try
            If Me.IsDisposed Then Return Nothing
            Dim index As Int16 = -1
            Dim gallery As Boolean = False
            If Not String.IsNullOrEmpty(text) Then
                Dim extendsarg = GetExtendsArg()
                If extendsarg.GalleryView <> GalleryType.None Then
                    gallery = True
                End If
                Dim str As String = webChat.Document.InvokeScript("findit", New String() _
                                                        {text, 0, extendsarg.Key, gallery})
                If str Is Nothing Then str = "-1"
                Int16.TryParse(str, index)


            Else
                webChat.Document.InvokeScript("unhighlight")
                Return False
            End If
            If index = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index + 1
            End If
            Dim tagindex As Int16
            Int16.TryParse(txtSearchLog.Tag, tagindex)
            txtSearchLog.Tag = index
            If tagindex - 1 = index Then Return True
            ' A result that is not consecutive clears the Tag and falls out of the Try, so the
            ' function returns the default False.
            txtSearchLog.Tag = Nothing

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region

#Region "取消编辑"

    ''' <summary>
    ''' Leaves edit mode. It restores the edited message element's background to ea._ccolor, removes
    ''' the border and the "select-message" class, then clears the edit id, the send box and the
    ''' edit background. The clearing runs even when the element is no longer in the page.
    ''' </summary>
    Sub CancelEditMessage()
        Try
            Dim ea = GetExtendsArg()
            Dim en = webChat.Document.GetElementById(ea._editmsgid)
            If en IsNot Nothing Then
                en.Style &= ";background-color:" & ea._ccolor & ";border-style:none"
                en.SetAttribute("classname", en.GetAttribute("classname").Replace("select-message", ""))
            End If
            ea._editmsgid = String.Empty
            txtSend.Text = String.Empty
            ChangeSendBoxBGForEdit(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Case-insensitive equality. Two Nothing values compare as equal, and Nothing against any
    ''' string compares as unequal.
    ''' </summary>
    Private Function IsStringEqual(tagText As String, tagType As String) As Boolean
        If String.Compare(tagText, tagType, True) <> 0 Then Return False
        Return True
    End Function

#Region "开启计数器"
    ''' <summary>
    ''' One-second, one-shot delay before CloseChat runs. While a close is pending, later calls do
    ''' nothing.
    ''' </summary>
    Private Sub StartCloseTimer()
        Try

            If _closeTimer IsNot Nothing Then Return
            _closeTimer = New System.Timers.Timer
            _closeTimer.Enabled = True
            _closeTimer.Interval = 1000
            AddHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores the user for ReqcmdTimerElapsed and sends the start command two seconds later. A call
    ''' made while a request is pending is ignored, and the first user is kept.
    ''' </summary>
    Public Sub StartreqCmdTimer(u As OM.User.UserInfo)
        Try
            If _reqcmdTimer IsNot Nothing Then Return
            _requser = u
            _reqcmdTimer = New System.Timers.Timer
            _reqcmdTimer.Enabled = True
            _reqcmdTimer.Interval = 2000
            AddHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed

        Catch ex As Exception

        End Try
    End Sub
  
    ''' <summary>
    ''' Brings the chat to the front when a buzz arrives, unless the client is offline. In
    ''' DEFAULTVIEW the chat lives in frmMain, so that form is made visible and restored; otherwise
    ''' this form is restored.
    ''' </summary>
    Private Sub ChangeWindowStateForBuzz()
        Try
            If ExClient.Client.UserStatus = OM.Packet.protocol.client.ShowType.Offline Then Return
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then frmMain.Visible = True
                If frmMain.WindowState = FormWindowState.Minimized Then
                    ' A Tag of "M" makes a minimized frmMain come back maximized instead of
                    ' normal.
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                End If
                frmMain.Activate()
                frmMain.BringToFront()
                WinMod.MakeWindowTop(frmMain.Handle)
                SetSendFocus(False)
            Else
                ChangeMinimizedWindowState()
                Me.Activate()
                Me.BringToFront()
                WinMod.MakeWindowTop(Me.Handle)
                SetSendFocus(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets _SendBuzz to False for six seconds, until SendBuzzTimerElapsed sets it True again and
    ''' stops the timer.
    ''' </summary>
    Private Sub StartSendBuzzTimer()
        Try


            If _sendbuzzTimer IsNot Nothing Then Return
            Dim ea = GetExtendsArg()
            ea._SendBuzz = False
            _sendbuzzTimer = New System.Timers.Timer
            _sendbuzzTimer.Enabled = True
            _sendbuzzTimer.Interval = 6000
            AddHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the shake animation. changestate first brings the window forward.
    ''' </summary>
    Private Sub StartBuzzTimer(ByVal changestate As Boolean)
        Try


            If _buzzTimer IsNot Nothing Then Return
            If changestate Then
                ChangeWindowStateForBuzz()
            End If
            _buzzTimer = New System.Timers.Timer
            _buzzTimer.Enabled = True
            _buzzTimer.Interval = 10
            If DEFAULTVIEW Then
                ' The start position is saved so each shake offset is measured from it and the
                ' window can be put back exactly.
                _buzztop = frmMain.Top
                _buzzleft = frmMain.Left
            Else
                _buzztop = Me.Top
                _buzzleft = Me.Left
            End If

            AddHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed

        Catch ex As Exception

        End Try
    End Sub

    Private Sub StartChatStateTimer()
        Try
            If _chatstateTimer IsNot Nothing Then Return
            _chatstateTimer = New System.Timers.Timer
            _chatstateTimer.Enabled = True
            _chatstateTimer.Interval = 1000
            AddHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "定时器执行事件"

    ''' <summary>
    ''' Runs on a thread-pool thread. UI access is therefore passed to the form's thread with
    ''' BeginInvoke.
    ''' </summary>
    Private Sub ThreadSendBuzzTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            BeginInvoke(New MethodInvoker(AddressOf SendBuzzTimerElapsed))

        Catch ex As Exception

        End Try
    End Sub

    Private Sub SendBuzzTimerElapsed()
        Try

            Dim ea = GetExtendsArg()
            ea._SendBuzz = True
            StopSendBuzzTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadBuzzTimerElapsed()
        Try


            ' A tick can arrive after StopBuzzTimer has cleared the field, so the null check drops
            ' it.
            If Me.IsDisposed OrElse _buzzTimer Is Nothing Then Return
            BeginInvoke(New MethodInvoker(AddressOf BuzzTimerElapsed))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each tick moves the window by one random value from 0 to 29 on both axes and adds 10 ms to
    ''' the interval. The interval goes 10, 20 … 100, which gives ten moves in all. On the eleventh
    ''' tick the interval is 110, which is over 100, so the timer stops and the window returns to
    ''' the saved position. The whole shake lasts about 660 ms.
    ''' </summary>
    Private Sub BuzzTimerElapsed()
        Try
            ' Going offline stops the timer without moving the window back.
            If ExClient.Client.UserStatus = OM.Packet.protocol.client.ShowType.Offline Then
                StopBuzzTimer()
                Return
            End If
            ' A call queued by BeginInvoke can still run after the timer was stopped.
            If _buzzTimer Is Nothing Then Return
            If _buzzTimer.Interval > 100 Then
                StopBuzzTimer()
                If DEFAULTVIEW Then
                    frmMain.Location = New Point(_buzzleft, _buzztop)
                Else
                    Me.Location = New Point(_buzzleft, _buzztop)
                End If
                Return
            End If
            Dim ra As New Random()
            Dim value As Int16 = ra.Next(30)
            _buzzTimer.Interval += 10
            If DEFAULTVIEW Then
                frmMain.Location = New Point(_buzzleft + value, _buzztop + value)
            Else
                Me.Location = New Point(_buzzleft + value, _buzztop + value)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadCloseTimerElapsed()
        Try


            If Me.IsDisposed Then Return
            BeginInvoke(New MethodInvoker(AddressOf CloseTimerElapsed))

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped before CloseChat so the chat is closed only once.
    ''' </summary>
    Private Sub CloseTimerElapsed()
        Try
            StopCloseTimer()
            CloseChat(GetExtendsArg(), False)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ThreadReqcmdTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            BeginInvoke(New MethodInvoker(AddressOf ReqcmdTimerElapsed))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One-shot. It stops its timer, then sends at most one start command, checked in order: voice,
    ''' video, desktop. Nothing is sent unless the stored user is online and one of these cases
    ''' applies.
    ''' </summary>
    Private Sub ReqcmdTimerElapsed()
        Try


            Dim ea = GetExtendsArg()
            StopreqcmdTimer()
            Dim msg As New Message
            If _requser.UserStatus = OM.User.UserStatus.Online AndAlso VOICECALL Then
                msg.Type = MessageType.NonChatContent
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", IQType.chatview.voiceencodestart)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                ' Voice and video send ea.Vchannel with "R". The desktop case sends ea.RD.Jchannel
                ' with "D".
                msg.SetAttribute("K", ea.Vchannel)
                If ea.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                ExClient.Client.Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Online AndAlso VIDEOCALL Then
                msg.Type = MessageType.NonChatContent
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", IQType.chatview.videoencodestart)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", ea.Vchannel)
                If ea.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                ExClient.Client.Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Online AndAlso ea.RD IsNot Nothing Then
                msg.Type = MessageType.NonChatContent
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", IQType.chatview.desktopencodestart)
                msg.SetAttribute("D", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", ea.RD.Jchannel)
                If ea.IsChatRoom Then msg.SetAttribute("chatroom", "1")
                ExClient.Client.Send(msg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadChatStateTimerElapsed()
        Try


            If Me.IsDisposed Then Return
            BeginInvoke(New MethodInvoker(AddressOf ChatStateTimerElapsed))

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Two counters advance once a second, and -1 turns a counter off. Tick k sees
    ''' _chatStatusShowingInterval at k-1 when it starts from 0. The status is hidden on the second
    ''' tick and from the fifth tick onward. After the 31st tick the value exceeds 30 and the timer
    ''' stops. _chatInterval stops the timer the same way once it exceeds 30.
    ''' </summary>
    Private Sub ChatStateTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            If _chatInterval > -1 Then
                _chatInterval += 1
                If _chatInterval > 30 Then
                    StopChatStateTimer()
                End If
            End If
            If _chatStatusShowingInterval > -1 Then
                If _chatStatusShowingInterval = 1 OrElse _
                    _chatStatusShowingInterval > 3 Then
                    HideChatStatus(False)
                End If
                _chatStatusShowingInterval += 1
                If _chatStatusShowingInterval > 30 Then
                    StopChatStateTimer()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Stop methods all do the same thing: stop the timer, unhook the handler and set the field
    ''' to Nothing. Setting the field to Nothing lets the matching Start method create a new timer.
    ''' </summary>
    Private Sub StopreqcmdTimer()
        Try


            If _reqcmdTimer Is Nothing Then Return
            _reqcmdTimer.Stop()
            _reqcmdTimer.Enabled = False
            RemoveHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed
            _reqcmdTimer = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopBuzzTimer()
        Try


            If _buzzTimer Is Nothing Then Return
            _buzzTimer.Stop()
            _buzzTimer.Enabled = False
            RemoveHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed
            _buzzTimer = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopSendBuzzTimer()
        Try

            If _sendbuzzTimer Is Nothing Then Return
            _sendbuzzTimer.Stop()
            _sendbuzzTimer.Enabled = False
            RemoveHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed
            _sendbuzzTimer = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopCloseTimer()
        Try
            If _closeTimer Is Nothing Then Return
            _closeTimer.Stop()
            _closeTimer.Enabled = False
            RemoveHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed
            _closeTimer = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' hideStatus defaults to True and hides the status before the null check, so the status is
    ''' hidden even when no timer is running.
    ''' </summary>
    Private Sub StopChatStateTimer(Optional hideStatus As Boolean = True)
        Try


            If hideStatus Then
                HideChatStatus(False)
            End If
            If _chatstateTimer Is Nothing Then Return
            _chatstateTimer.Stop()
            _chatstateTimer.Enabled = False
            RemoveHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
            _chatstateTimer = Nothing
            ' Both counters are reset to 0, not -1, so both count again once the timer is
            ' restarted.
            _chatInterval = 0
            _chatStatusShowingInterval = 0
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Send Chat Notifications & other things"
    ''' <summary>
    ''' Plugin chats send nothing. Group chats send only the composing state, so cState only decides
    ''' that filter here. The message goes to _sendKey with an empty namespace and, for rooms, the
    ''' chatroom attribute.
    ''' </summary>
    Private Sub SendChatNotification(xArg As ExtendsChatArgs, cState As Chatstate)
        Try
            If xArg.IsPlugin Then Return
            CheckNewMessageExists()
            If xArg.MessageType = MessageType.GroupChat AndAlso cState <> Chatstate.composing Then Return
            Dim msg As New Message
            msg.Type = xArg.MessageType
            msg.To = _sendKey
            msg.Namespace = String.Empty
            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            ExClient.Client.Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Chat Status"
    ''' <summary>
    ''' Compares against the localized "Calling" text. An exception returns the default False.
    ''' </summary>
    Private Function ContainsCallingMessage() As Boolean
        Try
            Dim calling As String = ChangeLanguageForText("Calling")
            Return lblChatStatus.Text.Contains(calling)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub SetChatStatus(status As String)
        Try
            ' While a calling message is shown, this method does not replace it with another
            ' status.
            If ContainsCallingMessage() Then Return
            lblChatStatus.Visible = True
            lblChatStatus.AutoSize = False
            lblChatStatus.TextAlign = ContentAlignment.MiddleLeft
            lblChatStatus.Dock = DockStyle.Fill
            lblChatStatus.Font = New Font("Segoe UI", 8.25!, FontStyle.Regular, GraphicsUnit.Point, _
                          CType(0, Byte))
            lblChatStatus.ForeColor = Color.FromArgb(161, 161, 161)
            lblChatStatus.Text = status
            Dim calling As String = ChangeLanguageForText("Calling")
            ' A calling status stops the chat-state timer without hiding the label, so the timer's
            ' ticks do not remove it.
            If status.Contains(calling) Then
                StopChatStateTimer(False)

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
End Class
