Imports System.Text
Imports System.IO
Imports OM.Common
Imports System.ComponentModel
Imports System.Threading
Imports System.Net

''' <summary>
''' Binds one file transfer to the chat window that shows it, and keeps the transfer's bubble in the
''' embedded web page up to date. The constructor registers the worker in Util.FileWorkers under the
''' transfer's Hash and subscribes to the transfer's events. It then builds sender or receiver HTML,
''' inserts or merges it into the page, and writes the log entry. Finally it either completes at
''' once for offline use or accepts the incoming file, or starts its timer. The progress, status and
''' size handlers marshal onto the UI thread and call page scripts keyed by Hash. OnFileCompleted
''' renders the outcome, sends read or delivery receipts, shows image or audio previews, and runs
''' any pending open-file task, then RemoveFileHandler detaches every handler and drops the registry
''' entry.
''' </summary>
Friend NotInheritable Class FileWorker

#Region "Accessor"
    ''' <summary>
    ''' Chat window hosting the web view; all page updates go through its webChat document, and the
    ''' constructor guards several of its steps with IsNot Nothing checks.
    ''' </summary>
    Private _fchat As ChatMaster
    ''' <summary>
    ''' Replaced by the flchat argument in the constructor, so the initial instance only covers the
    ''' time before assignment.
    ''' </summary>
    Private _filechat As OM.File.FileTransfer = New OM.File.FileTransfer()
    Private _fileReceived As Boolean = False
    ''' <summary>
    ''' Sender display name; comparing it to the client's Displayname decides the own-file layout
    ''' (showOpen) and the own-file flag passed to showsmallimage.
    ''' </summary>
    Private _fromDisplayname As String
    ''' <summary>
    ''' Set once in the constructor from the file name; the audio test runs only when this is False,
    ''' so at most one of the two flags is set there.
    ''' </summary>
    Private _isImageFile As Boolean
    Private _isAudioFile As Boolean
    ''' <summary>
    ''' Creation time after the 1900 placeholder has been replaced; it also picks the log table
    ''' through OMLOGDB.CTableName and is stored with unread entries.
    ''' </summary>
    Private _createdTime As DateTime
    ''' <summary>
    ''' Tab key from ExtendsChatArgs.Key; used to look up tab arguments again, as the Jid for
    ''' receipts, and inside generated onclick calls.
    ''' </summary>
    Public ChatKey As String
#End Region

    ''' <summary>
    ''' Shared across all instances, so only one worker at a time can build-and-insert HTML into any
    ''' chat page.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Order matters: registration, event hookup, HTML generation, page insertion, the optional
    ''' ThreadSendSiIq, logging, then either the offline shortcut or accept/timer. Pending files
    ''' (isPendingFile True) skip HTML generation and logging, but still get event hookup and, on
    ''' receipt, no auto-accept.
    ''' </summary>
    Public Sub New(chatform As ChatMaster, xArg As ExtendsChatArgs, flchat As OM.File.FileTransfer, Optional fromDisplayname As String = "", Optional isPendingFile As Boolean = False, Optional createdTime As Date = #1900-1-1#)
        Try
            ' Any exception from marking the message unread or from adding to the worker registry
            ' is swallowed here, so construction goes on even if registration fails.
            Try
                chatform.AddUnReadMessageID(xArg, flchat.Hash, True)
                Util.FileWorkers.Add(flchat.Hash, Me)
            Catch ex As Exception

            End Try

            _fchat = chatform
            _filechat = flchat
            _fromDisplayname = fromDisplayname
            ' The default #1900-1-1# acts as "no time given"; any date in year 1900 is swapped for
            ' Now before being stored and used for headers and logs.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If
            _createdTime = createdTime
            ChatKey = xArg.Key
            ' Handlers are attached before any HTML exists; RemoveFileHandler must detach exactly
            ' these four, or the transfer keeps a reference to this worker.
            AddHandler flchat.FileCompleted, AddressOf OnFileCompleted
            AddHandler flchat.FileProgress, AddressOf OnFileProgress
            AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
            AddHandler flchat.FileSize, AddressOf OnFileSize
            ' uid is never changed in this constructor, so SaveLog receives 0.
            Dim uid As Short = 0
            Dim isspam = False
            Dim isNewMessage = False
            Dim ct As String = String.Empty
            Dim name As String
            Dim ms As String = String.Empty
            Dim st As String
            Dim SaveLog As Boolean
            _isImageFile = ImageHandler.IsValidImageExtension(_filechat.FileName)
            If Not _isImageFile Then
                _isAudioFile = ImageHandler.IsAudioFile(_filechat.FileName)
            End If
            ' Outgoing file: non-pending sends get upload HTML and set isspam, so ThreadSendSiIq
            ' runs only after the bubble is on the page; only one-to-one sends (not room or group)
            ' are flagged as new messages for the log.
            If _filechat.FType = OM.File.FileType.Send Then
                st = "S"
                UserID(_filechat._to)
                If Not isPendingFile Then
                    SaveLog = True
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        isNewMessage = True
                    End If
                    ' name and ms are filled ByRef by FileUploadHTMLCode with the display name
                    ' HTML and profile HTML, and are reused later by
                    ' LoadContentToElementWithNameHTML.
                    ct &= FileUploadHTMLCode(createdTime, name, ms)
                    isspam = True
                End If

            Else
                ' Incoming file: isNewMessage copies xArg.NewMessageExists after
                ' FileUploadReceiveHTMLCode has run, and that function sets the flag True when the
                ' window is inactive, so the two steps must stay in this order.
                UserID(_filechat._from)
                st = "R"
                If Not isPendingFile Then
                    SaveLog = True
                    ct &= FileUploadReceiveHTMLCode(createdTime, name, ms)
                End If
                If _fchat IsNot Nothing Then
                    isNewMessage = xArg.NewMessageExists
                End If

            End If
            ' ct is empty for pending files, and also when the HTML builder failed (it returns
            ' Nothing, and &= Nothing leaves ct unchanged), so nothing is inserted in either case.
            If Not String.IsNullOrEmpty(ct) Then
                SyncLock _lock
                    ' Download, retry, server-down and offline files already have a bubble on the
                    ' page; their fresh HTML is merged into that element instead of being
                    ' appended, and any description the page still holds for SaveHash is carried
                    ' over.
                    If _filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile OrElse _filechat.UserOfflineFile Then
                        If _fchat IsNot Nothing Then
                            Dim _filedes = String.Empty
                            _filedes = CType(_fchat.webChat.Document.InvokeScript("getfiledescription", New String() {_filechat.SaveHash}), String)
                            If Not String.IsNullOrEmpty(_filedes) Then
                                ct &= ICHAT_DESIGN.GetFileDescriptionHtml(_filedes)
                            End If
                            Dim loaded As Boolean
                            ' With a MessageID the content goes into c_<MessageID> and
                            ' c_<SaveHash> is also passed; otherwise it goes into c_<SaveHash>
                            ' together with the name and profile HTML.
                            If Not String.IsNullOrEmpty(_filechat.MessageID) Then
                                loaded = _fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID), String.Format("c_{0}", _filechat.SaveHash), ct)
                            Else
                                loaded = _fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash), ct, name, ms)
                            End If
                            ' Fallback for a received retry file whose element could not be found
                            ' and which has no FileID: the HTML is rebuilt with
                            ' includeNameHeaderHtml True, so it forms a complete bubble and can be
                            ' appended as a new message.
                            If st = "R" AndAlso Not loaded AndAlso _filechat.IsRetryFile AndAlso String.IsNullOrEmpty(_filechat.FileID) AndAlso _fchat IsNot Nothing Then
                                ct = FileUploadReceiveHTMLCode(createdTime, name, ms, True)
                                _fchat.DisplayDateHeader(xArg.Key, createdTime, False)
                                ' st is "R" by the condition above, so isNewChat is True on this
                                ' path.
                                Dim isNewChat = If(st = "R", True, False)
                                If Not String.IsNullOrEmpty(ChatKey) Then
                                    _fchat.Load_Content(xArg, ChatKey, ct, isNewChat)
                                Else
                                    _fchat.Load_Content(ct, isNewChat)
                                End If

                                ' Only this fallback path updates the recent tab, because the
                                ' message is newly shown rather than merged into an existing
                                ' bubble.
                                Actions.UpdateFileInRecentTab(xArg, _filechat._from, _filechat.FileName, fromDisplayname, _filechat.IsGroupFile)
                            End If
                        End If
                    Else
                        ' New transfer: a date header is added for createdTime if needed, then the
                        ' bubble is appended, with the tab-aware overload when ChatKey is set.
                        If _fchat IsNot Nothing Then
                            _fchat.DisplayDateHeader(xArg.Key, createdTime, False)
                            Dim isNewChat = If(st = "R", True, False)
                            If Not String.IsNullOrEmpty(ChatKey) Then
                                _fchat.Load_Content(xArg, ChatKey, ct, isNewChat)
                            Else
                                _fchat.Load_Content(ct, isNewChat)
                            End If
                        End If
                    End If

                End SyncLock
                ' Lets the UI process the insertion before the send thread starts, so progress and
                ' status scripts can find the element ids.
                Application.DoEvents()
                If isspam Then
                    flchat.ThreadSendSiIq()
                End If
            End If
            ' Log status is "offline" when the client is not authenticated, or when this is a chat
            ' room and the client is a peer client; otherwise "Pending".
            If SaveLog Then
                Dim sStatus As String = "Pending"
                If Not ExClient.Client.Authenticated OrElse (xArg.IsChatRoom AndAlso ExClient.Client.IsPeerClient) Then
                    sStatus = "offline"
                End If
                _filechat.SaveLog(sStatus, uid, createdTime, isNewMessage)
            End If
            ' Same offline condition as the log status: the transfer is finished at once through
            ' OnFileCompleted, stored as an offline message and closed, and the Return skips
            ' auto-accept. Chat rooms store the room id and key; one-to-one chats store the
            ' recipient's id and name.
            Try
                If Not ExClient.Client.Authenticated OrElse (xArg.IsChatRoom AndAlso ExClient.Client.IsPeerClient) Then
                    OnFileCompleted()
                    If xArg.IsChatRoom Then
                        frmMain.Saveofflinemsg(Now, ExClient.Client.UserId, chatform.chatRoomID1, xArg.Key, UserCollection.GetUser(CInt(UserID(_filechat._from))).Name, _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "", Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize(), CStr(_filechat.SilentMode), 0L, "", True, "", "", "", xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    Else
                        frmMain.Saveofflinemsg(Now, ExClient.Client.UserId, UserID(_filechat._to), UserCollection.GetUser(CInt(UserID(_filechat._to))).Name, UserCollection.GetUser(CInt(UserID(_filechat._from))).Name, _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "", Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize(), CStr(_filechat.SilentMode), 0L, "", True, "", "", "", xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    End If
                    _filechat.CloseFile(True)
                    Return
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            ' Auto-accept applies only to received, non-pending, non-offline files; an active
            ' client or an open group or room window accepts now, otherwise StartTimer(False) is
            ' called instead.
            If st = "R" AndAlso Not isPendingFile AndAlso Not _filechat.UserOfflineFile Then
                If ExClient.Client.IsActive OrElse (_fchat IsNot Nothing AndAlso (xArg.IsChatRoom OrElse xArg.IsGroupChat)) Then
                    _filechat.Acceptfile()
                Else
                    _filechat.StartTimer(False)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The early return skips updates for offline files while the window is still loading. Calls
    ''' from other threads are re-posted to the web view's thread through Invoke with the same
    ''' argument.
    ''' </summary>
    Private Sub OnFileProgress(progress As Short)
        Try
            If _filechat.UserOfflineFile AndAlso Not _fchat.IsLoaded Then
                Return
            End If
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _fchat.webChat.Invoke(d, New Object() {progress})
            Else
                ' Pumps the message loop only when progress is a multiple of 5 (0, 5, 10 …), so
                ' the UI stays responsive without running DoEvents on every event.
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If
                ' Once the web view is disposed the worker detaches itself, so later transfer
                ' events stop reaching a dead page.
                If _fchat.webChat IsNot Nothing AndAlso _fchat.webChat.IsDisposed Then
                    RemoveFileHandler()
                    Return
                End If
                ' The page receives _filechat.PProgress, not the progress argument; the argument
                ' only drives the DoEvents cadence above.
                _fchat.webChat.Document.InvokeScript("fileprogress", New String() {_filechat.Hash, CType(_filechat.PProgress, String)})
            End If
        Catch ex As Exception
            ' Matches on the exception text to catch disposed-object errors from Invoke; other
            ' exceptions are dropped here without logging.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub
    Delegate Sub InvokeProgressCallback(ByVal progress As Integer)

    ''' <summary>
    ''' Returns quietly if the window is gone or disposed; otherwise marshals to the web view thread
    ''' and passes the status text straight to the page's filestatus function for this Hash.
    ''' </summary>
    Private Sub OnFileStatusChange(status As String)
        Try
            If _fchat Is Nothing OrElse _fchat.IsDisposed Then
                Return
            End If
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
                _fchat.webChat.Invoke(d, New Object() {status})
            Else
                _fchat.webChat.Document.InvokeScript("filestatus", New String() {_filechat.Hash, status})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Delegate Sub InvokeStatusChangeCallback(ByVal status As String)

    ''' <summary>
    ''' Marshals like the other handlers, then formats the byte count with HRSize before calling
    ''' updatefilesize, so the page only ever gets human-readable text.
    ''' </summary>
    Private Sub OnFileSize(size As Long)
        Try
            If _fchat.IsDisposed Then
                Return
            End If
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _fchat.webChat.Invoke(d, New Object() {size})
            Else
                Dim sizeText As String = HRSize(size)
                _fchat.webChat.Document.InvokeScript("updatefilesize", New String() {_filechat.Hash, sizeText})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Delegate Sub InvokeFizeSizeChangeCallback(ByVal size As Long)

    ''' <summary>
    ''' Detaches all four handlers attached in the constructor and removes the Hash from
    ''' Util.FileWorkers; after this the worker receives no more events. Errors are ignored so
    ''' cleanup can run from catch paths.
    ''' </summary>
    Private Sub RemoveFileHandler()
        Try
            RemoveHandler _filechat.FileProgress, AddressOf OnFileProgress
            RemoveHandler _filechat.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _filechat.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _filechat.FileSize, AddressOf OnFileSize
            Util.FileWorkers.Remove(_filechat.Hash)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Checks InvokeRequired on the form itself, not on webChat, and re-enters on the form's
    ''' thread. Outcomes are tested in a fixed priority, and the first flag set wins, so a transfer
    ''' both failed and cancelled is shown as failed. RemoveFileHandler runs after every outcome in
    ''' the UI-thread branch.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _fchat.Invoke(d)
            Else
                Dim s As New StringBuilder()
                Dim xArg = ICHAT_TABS.GetExtendsArg(ChatKey)
                If _filechat.FType = OM.File.FileType.Send Then
                    Dim rv = UserID(_filechat._to)
                    If _filechat.TimeOut Then
                        ' Send outcomes in order: TimeOut, NoDevicesFound, Failed, Cancelled, else
                        ' success. The third script argument is CBit(Not IsRetryFile) for timeout
                        ' and no-device, but a fixed "0" for Failed.
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Timeout", CType(CBit(Not _filechat.IsRetryFile), String)})
                    ElseIf _filechat.NoDevicesFound Then
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "No Device Found", CType(CBit(Not _filechat.IsRetryFile), String)})
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Failed", CType(0, String)})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelsendingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webChat.Document.InvokeScript("sentfile", New String() {_filechat.Hash, _filechat.SaveHash})
                        If _isAudioFile Then
                            Dim audioHTML = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath()).AbsoluteUri)
                            _fchat.webChat.Document.InvokeScript("showaudiofile", New String() {_filechat.Hash, audioHTML})
                            _fchat.ScrollToBottom(xArg, True)
                        End If
                        OpenFile(_filechat.GetFullPath())
                    End If
                Else
                    ' Receipts are skipped for silent transfers, for a re-download of a file this
                    ' user sent, and when no tab arguments exist. Active window plus active client
                    ' gives a displayed report; otherwise the file is queued as unread and, in
                    ' one-to-one chats only, a delivery report is sent.
                    If Not _filechat.SilentMode AndAlso Not IsSenderFileDownload() AndAlso xArg IsNot Nothing Then
                        If Actions.IsChatWindowActive(_fchat, xArg) AndAlso
                            ExClient.Client.IsActive Then
                            MessageAcknowledgement.SendDisplayedReport(New OM.Packet.Jid(Me.ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime), False)
                        Else
                            UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, _createdTime, False)
                            If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                                MessageAcknowledgement.SendDeliveryReport(New OM.Packet.Jid(Me.ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime))
                            End If
                        End If
                    End If
                    Dim rv = UserID(_filechat._from)
                    _fileReceived = True
                    ' Receive outcomes in order: TimeOut, Failed, Cancelled, else success; unlike
                    ' the send side there is no no-device branch.
                    If _filechat.TimeOut Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Timeout", CType(CBit(Not _filechat.IsDownloadFile), String)})
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Failed", CType(0, String)})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelreceivingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webChat.Document.InvokeScript("filereceived", New String() {_filechat.Hash, _filechat.SaveHash})
                        If _isImageFile Then
                            ' 200×200 is the starting size, passed by reference to GetAvgSize for
                            ' the actual file; showsmallimage also receives the popup position
                            ' from GetOpenFileLeftTop and a 1/0 flag for whether the sender is the
                            ' current user.
                            Dim w As Integer = 200, h As Integer = 200
                            Dim imgPath As String = _filechat.GetFullPath()
                            ImageHelper.GetAvgSize(imgPath, w, h)
                            Dim pL = BrowserHelper.GetOpenFileLeftTop(w, h)
                            _fchat.webChat.Document.InvokeScript("showsmallimage", New String() {_filechat.Hash, imgPath, CType(w, String), CType(h, String), CType(IIf(_fromDisplayname = ExClient.Client.Displayname, 1, 0), String), CType(pL.X, String), CType(pL.Y, String), _filechat.SaveHash})
                            ' A fresh transfer scrolls to the bottom; a re-download scrolls back
                            ' to its existing bubble, c_<SaveHash>, or c_<MessageID> with 300
                            ' extra height for forwarded images.
                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(xArg, True)
                            Else
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
                                End If
                            End If
                        ElseIf _isAudioFile Then
                            Dim audioHTML = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath()).AbsoluteUri)
                            _fchat.webChat.Document.InvokeScript("receivershowaudiofile", New String() {_filechat.Hash, audioHTML})
                            ' Same scroll rule as for images, but forwarded audio scrolls to
                            ' c_<MessageID> without the extra height.
                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(xArg, True)
                            Else
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID))
                                End If
                            End If
                        End If
                        OpenFile(_filechat.GetFullPath())
                    End If
                End If
                ' Runs after any outcome, so the completion handler is meant to run at most once
                ' per worker.
                RemoveFileHandler()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Delegate Sub InvokeCompletedCallback()

    ''' <summary>
    ''' Acts only if some other code registered a task named OpenDownloadFile_&lt;SaveHash&gt; (for
    ''' example SaveHash "ab12" gives "OpenDownloadFile_ab12"); the full path is passed to it in the
    ''' Body of a Message packet.
    ''' </summary>
    Private Sub OpenFile(ByVal fileFullPath As String)
        Try
            Dim taskName As String = String.Format("OpenDownloadFile_{0}", _filechat.SaveHash)
            Dim TaskExist = OM.Common.ToDoDelegateArgTask.CheckTaskExists(taskName)
            If Not TaskExist Then
                Return
            End If
            Dim p As New OM.Packet.protocol.client.Message
            p.Body = fileFullPath
            OM.Common.ToDoDelegateArgTask.DoTask(taskName, p)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True only when the file is being re-downloaded in a one-to-one chat and its log entry, found
    ''' in the table for _createdTime, is of type "S" with a UserID different from the current
    ''' user's. Any exception is logged and gives False.
    ''' </summary>
    Private Function IsSenderFileDownload() As Boolean
        Try
            Dim ARG = ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim senderFileDownload = False
            If _filechat.IsDownloadFile AndAlso
                Not ARG.IsGroupChat AndAlso
                Not ARG.IsChatRoom Then
                Dim msg = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(_createdTime), UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0L)
                If msg IsNot Nothing Then
                    If (msg.UserID <> ExClient.Client.UserId) Then
                        senderFileDownload = (msg.Type.Equals("S"))
                    End If
                End If
            End If
            Return senderFileDownload
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Scrolls the chat to the element with the given id, adding increaseHeight; a missing element
    ''' is silently ignored.
    ''' </summary>
    Private Sub ScrollElement(id As String, Optional increaseHeight As Short = 0)
        Try
            Dim xArg = ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim el = _fchat.webChat.Document.GetElementById(id)
            If el IsNot Nothing Then
                _fchat.ScrollToElement(xArg, el, increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the sender's bubble. The outer header and the matching closing div are emitted only
    ''' for fresh sends; retry, download, server-down and offline files produce only the inner file
    ''' block to merge into an existing element. usernameHtml and profileHtml are returned ByRef for
    ''' the caller's name-aware insertion.
    ''' </summary>
    Private Function FileUploadHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Try
            Dim s As New StringBuilder
            Dim imgCancel = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim imgPath As String = _filechat.GetFullPath()
            Dim imgc = New Uri(imgPath).AbsoluteUri
            Dim imgo = New Uri(imgPath, True).AbsoluteUri
            Dim imgs As String = String.Empty
            Dim imgn As String = Path.GetFileName(_filechat.FileName)
            Dim imgsize As String = HRSize(_filechat._fileLength)
            Dim imgt As String
            Dim imgext As String
            Dim fileCss As String
            Dim ExtraNameText As String = String.Empty
            Dim bulletImage As String
            Dim xArg = ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim extraSpace As Integer
            Dim addExtra As Short = 0
            ' Profile HTML is produced only for rooms and group chats; for one-to-one chats
            ' profileHtml keeps whatever value the caller passed.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim user = UserCollection.GetUser(ExClient.Client.UserId)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(user, ExClient.Client.Displayname)
            End If
            imgt = ImageHandler.GetExtensionImgString(imgPath)
            imgext = Path.GetFileName(imgt)
            Dim isValidImage As Boolean = ImageHandler.IsValidImageExtension(imgPath)
            ' A path with an apostrophe or a percent-encoded right single quote would break the
            ' single-quoted JavaScript strings in onclick, so imgc is escaped and imgo is
            ' converted to HTML character references.
            If imgc.Contains("'") OrElse imgc.Contains("%E2%80%99") Then
                imgo = OM.Common.Func.ConvertCharacterToHTML(imgo)
                imgc = imgc.Replace("'", "\'")
                imgc = imgc.Replace("’", "&#8217;")
                imgc = imgc.Replace("%E2%80%99", "&#8217;")
            End If
            ' Restores "&%2339;", where the # of an HTML entity was percent-encoded, back to
            ' "&#39;".
            If imgc.Contains("&%2339;") Then
                imgc = imgc.Replace("&%2339;", "&#39;")
            End If
            usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(ExClient.Client.Displayname, createdTime, "")
            With s
                ' Authenticated room or group chats (except rooms on a peer client) start with the
                ' group default status bullet; everything else starts as non-delivered, with a
                ' lock variant for secure chats.
                If ExClient.Client.Authenticated AndAlso (xArg.IsChatRoom OrElse xArg.IsGroupChat) AndAlso
                    Not (xArg.IsChatRoom AndAlso ExClient.Client.IsPeerClient) Then
                    bulletImage = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus())
                Else
                    bulletImage = HtmlHelper.GetBulletImage("", IIf(_fchat.IsSecureChat(xArg), "lock-non-delivered", "non-delivered"))

                End If

                ' Header for fresh sends: name block (before the bubble in compact view, inside it
                ' otherwise), separator, status bullet, and the opening c_<Hash> div with tm and
                ' un attributes. The condition must stay identical to the one that closes this div
                ' below.
                If Not _filechat.IsRetryFile AndAlso Not _filechat.IsDownloadFile AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    Dim displaynameHtml As String = _fchat.GetDisplaynameHtml()
                    If String.IsNullOrEmpty(displaynameHtml) Then
                        profileHtml = String.Empty
                    End If
                    If COMPACT_CHAT_VIEW Then
                        .Append("<div class='name-container'>")
                        .Append(profileHtml)
                        .Append(displaynameHtml)
                        .Append("</div>")
                    End If
                    .Append("<div class='bottom_8_sep'></div>")

                    .Append(ICHAT_DESIGN.GetBulletMessage(_filechat.Hash, bulletImage, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", "")))

                    .Append("<div id='c_" + _filechat.Hash + "' " & GetTmArg(createdTime) & GetUnArg(ExClient.Client.Displayname) & " class=""" & ICHAT_DESIGN.GetMessageCSS(ExClient.Client.Displayname) & IIf(String.IsNullOrEmpty(displaynameHtml), " hide_message_arrow", "") & """>")
                    If Not COMPACT_CHAT_VIEW Then
                        .Append(profileHtml)
                        .Append(displaynameHtml)
                    End If

                End If
                .AppendFormat("<div id='{0}' class='file {1}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", _filechat.Hash, fileCss).Append(vbCrLf)
                ' Image thumbnails load from imgo at the averaged size and fall back to errorimage
                ' with the extension icon; clicks call the host's OpenOrDownloadFile with the
                ' escaped URI, chat key, date, SaveHash and encoded names, with four empty
                ' trailing arguments.
                If _isImageFile Then
                    Dim w As Integer = 200, h As Integer = 200

                    ImageHelper.GetAvgSize(_filechat.GetFullPath(), w, h)
                    .Append("<div class='small_file' style='display:inline;'><img id='s_" & _filechat.Hash & "' src=""" & imgo & """ onerror=""javascript:errorimage(this, '" & imgext & "')""  alt=""" & WebUtility.HtmlEncode(imgn) & """ align=""absmiddle"" width='" & w & "' height='" & h & "' onclick=""window.external.OpenOrDownloadFile('" & imgc & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(ExClient.Client.Displayname)) & "','','','','')"" />").Append(vbCrLf).Append("</div>")
                Else
                    .Append("<div class='file_format'><img id='s_" & _filechat.Hash & "' src=""" & imgt & """ alt=""" & WebUtility.HtmlEncode(imgn) & """ align=""absmiddle"" onclick=""window.external.OpenOrDownloadFile('" & imgc & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(ExClient.Client.Displayname)) & "','','','','')"" /></div>")
                    If _isAudioFile Then
                        .Append("<div class='audio_file'></div>")
                    End If
                End If
                Dim origSize As SizeF
                ' Offsets the name block beside image or audio thumbnails. Example: text width 120
                ' on a forwarded file gives extraSpace 120+5+25 = 150, and in non-compact view
                ' ExtraNameText becomes w='120' style='left:-185px'.
                If _isImageFile OrElse _isAudioFile Then
                    Dim imgW As Integer = 200, imgH As Integer = 200
                    If _isImageFile Then
                        Dim fileW As Long, fileH As Long
                        _filechat.GetImageFileSize(fileW, fileH)
                        ImageHelper.GetAvgSize(CInt(fileW), CInt(fileH), imgW, imgH)
                    End If

                    origSize = GetTextSize(imgn)
                    If _isAudioFile Then
                        imgW = imgW + 60
                    End If
                    If _filechat.IsForwardMessage Then
                        addExtra += 25
                    End If
                    extraSpace = CInt(origSize.Width + 5 + addExtra)
                    If Not COMPACT_CHAT_VIEW Then
                        ExtraNameText = String.Format(" w='{0}' style='left:-{1}px'", origSize.Width, extraSpace + 35)
                    End If
                End If
                ' The block-size class depends on isValidImage computed from the full path, while
                ' the thumbnail above uses _isImageFile from the file name.
                .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isValidImage OrElse _isAudioFile, "s_file_block_size", ""), ExtraNameText)
                .Append("<div class='filename'>").Append(WebUtility.HtmlEncode(imgn)).Append("<span class='filesize' style='display:none;'>").Append(imgsize).Append("</span></div>")
                ' The status text starts as the localized "Preparing", and the meter at 0% carries
                ' the id meter-ex_<Hash>, so each transfer's elements are addressed by its Hash.
                .Append("<div class='status'>" & ChangeLanguageForText("Preparing") & "</div>").Append(vbCrLf)
                .Append("<div class='sending'>")
                .Append("<div class='meter-container'>").Append(vbCrLf)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(vbCrLf)
                .Append("<div class='meter-value'>").Append(vbCrLf)
                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='cancel_file' >").Append(vbCrLf)
                ' Cancel updates the page first through cancelsendingfile, then tells the host
                ' through window.external.CancelSendingFile with the same Hash.
                .Append("<img src=""" & imgCancel & """  alt=""Cancel"" onclick=""javascript:cancelsendingfile('" + _filechat.Hash + "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>")
                ' Retry link starts hidden; it passes the chat key, date, SaveHash and the URI
                ' with apostrophes turned into &#39; so the single-quoted onclick stays valid.
                .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" & ChatKey & """,""" & ToStandardDateString(createdTime) & """, """ & _filechat.SaveHash & """, """ & imgc.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>") 'single_inline_block
                .Append("</div>") 'file

                ' For a retry, the status bullet is copied from the existing b_<SaveHash> element:
                ' its class and its first img's class, both lowercased, are reused so the old
                ' delivery state is kept.
                If _filechat.IsRetryFile Then
                    Dim hel = _fchat.webChat.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))
                    If hel IsNot Nothing Then
                        Dim classN = hel.GetAttribute("classname")
                        If Not String.IsNullOrEmpty(classN) Then
                            classN = classN.ToLower()
                            If hel.GetElementsByTagName("img").Count > 0 Then
                                Dim cn = hel.GetElementsByTagName("img")(0).GetAttribute("classname")
                                If Not String.IsNullOrEmpty(cn) Then
                                    cn = cn.ToLower()
                                    bulletImage = HtmlHelper.GetBulletImage("", cn)
                                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, classN, "", bulletImage, ""))
                                End If
                            End If
                        End If
                    End If
                End If
                .Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False))

                ' Closes the c_<Hash> div opened by the matching condition above and appends the
                ' bullet and any file description.
                If Not _filechat.IsRetryFile AndAlso Not _filechat.IsDownloadFile AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.Hash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", ""), bulletImage, ""))

                    If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                        Dim filedes = _filechat.FileDescription
                        .Append(ICHAT_DESIGN.GetFileDescriptionHtml(filedes)).Append(vbCrLf)
                    End If
                    .Append("</div>").Append(vbCrLf)
                    .Append("<div class='sep'></div>").Append(vbCrLf)
                End If
            End With
            Return s.ToString()
        Catch ex As Exception
            ' On failure the function returns Nothing, which leaves the caller's ct unchanged, so
            ' no bubble is inserted.
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the receiver's bubble, mirroring the sender version. includeNameHeaderHtml forces the
    ''' full header and closing div even for download, retry or offline files, for the constructor's
    ''' append fallback. It also has side effects: it marks the tab as having new messages and
    ''' queues the file as unread when the window is inactive.
    ''' </summary>
    Private Function FileUploadReceiveHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String, Optional includeNameHeaderHtml As Boolean = False) As String
        Try
            Dim s As New StringBuilder
            Dim imgAccept = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")
            Dim imgCancel = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

            Dim imgOpenFile = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim imgPath As String = _filechat.GetFullPath()
            Dim imgc = New Uri(imgPath).AbsoluteUri
            Dim isactive = WinMod.IsActiveWindow(_fchat.Handle)
            Dim isNewMsg As Boolean


            ' Bullet class worked through: secure chats turn "read" into "lock", and inactive
            ' windows then turn it into "o_lock"; non-secure inactive windows turn "read" into
            ' "unread". The replacements act on the whole generated string.
            Dim bulletImage = HtmlHelper.GetBulletImage("", "read")
            Dim imgn As String = Path.GetFileName(_filechat.FileName)
            Dim imgsize As String = HRSize(_filechat._fileLength)
            Dim imgt As String
            Dim imgext As String
            Dim ExtraNameText As String = String.Empty
            Dim classEx As String = String.Empty
            Dim origSize As SizeF
            Dim displaynameHtml As String
            Dim xArg = ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim user = UserCollection.GetUserByName(_fromDisplayname)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(user, _fromDisplayname)
            End If

            If Not Actions.IsChatWindowActive(_fchat, xArg) Then
                isNewMsg = True
                xArg.NewMessageExists = True
                UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, createdTime, False)
            End If
            If _fchat.IsSecureChat(xArg) Then
                bulletImage = bulletImage.Replace("read", "lock")
            End If
            If isNewMsg Then
                If _fchat.IsSecureChat(xArg) Then
                    bulletImage = bulletImage.Replace("lock", "o_lock")
                Else
                    bulletImage = bulletImage.Replace("read", "unread")
                End If
            End If
            imgt = ImageHandler.GetExtensionImgString(imgPath)
            imgext = Path.GetFileName(imgt)

            ' Same apostrophe escaping as on the sender side, also catching a raw right single
            ' quote; the receiver's imgc is not converted to HTML references.
            If imgc.Contains("'") OrElse imgc.Contains("%E2%80%99") OrElse imgc.Contains("’") Then
                imgc = imgc.Replace("'", "\'")
                imgc = imgc.Replace("’", "&#8217;")
                imgc = imgc.Replace("%E2%80%99", "&#8217;")
            End If

            ' Own messages use the plain display-name format; others use the to-user format with
            ' the sender's color taken from xArg.Gcolor.
            If Not String.IsNullOrEmpty(_fromDisplayname) Then

                If ExClient.Client.Displayname.Equals(_fromDisplayname) Then
                    usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
                Else
                    usernameHtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(_fromDisplayname, createdTime, CType(xArg.Gcolor.Item(_fromDisplayname), String))
                End If

            End If


            With s
                ' AndAlso binds tighter than OrElse, so this reads (not download, not retry, not
                ' offline) OrElse includeNameHeaderHtml.
                If Not _filechat.IsDownloadFile AndAlso Not _filechat.IsRetryFile AndAlso Not _filechat.UserOfflineFile OrElse includeNameHeaderHtml Then
                    usernameHtml = displaynameHtml
                    If ExClient.Client.Displayname.Equals(_fromDisplayname) Then
                        displaynameHtml = _fchat.GetDisplaynameHtml(xArg, _fromDisplayname)
                    Else
                        displaynameHtml = _fchat.GetToUserDisplaynameHtml(xArg, _fromDisplayname, createdTime)
                    End If
                    If String.IsNullOrEmpty(displaynameHtml) Then
                        profileHtml = String.Empty
                    End If
                    If COMPACT_CHAT_VIEW Then
                        .Append("<div class='name-container'>")
                        .Append(profileHtml)
                        .Append(displaynameHtml)
                        .Append("</div>")
                    End If

                    .Append("<div class='bottom_8_sep'></div>").Append(vbCrLf)
                    .Append(ICHAT_DESIGN.GetBulletMessage(_filechat.SaveHash, bulletImage, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", "")))

                    .Append("<div id='c_" + _filechat.SaveHash + "' " & GetTmArg(createdTime) & GetUnArg(_fromDisplayname) & "class=""" & ICHAT_DESIGN.GetMessageCSS(_fromDisplayname) & IIf(String.IsNullOrEmpty(displaynameHtml), " hide_message_arrow", "") & """>")
                    If Not COMPACT_CHAT_VIEW Then
                        .Append(profileHtml)
                        .Append(displaynameHtml)
                    End If

                Else
                    ' Without a header these attributes go onto the single_inline div; orghash is
                    ' added only when SaveHash is non-empty and differs from Hash.
                    classEx = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)
                    If _filechat.Hash <> _filechat.SaveHash AndAlso Not String.IsNullOrEmpty(_filechat.SaveHash) Then
                        classEx &= GetOrgHashArg(_filechat.SaveHash)
                    End If
                End If
                .Append("<div id='" & _filechat.Hash & "' class='single_inline' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' " & classEx & ">").Append(vbCrLf)
                ' The receiver's icon passes SessionID, MessageID, FileID and ParentKey to
                ' OpenOrDownloadFile, which the sender version leaves empty.
                .Append("<div class='file_format'><img src=""" & imgt & """ onclick=""window.external.OpenOrDownloadFile('" & imgc & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_filechat.SessionID)) & "','" & _filechat.MessageID & "','" & _filechat.FileID & "','" & _filechat.ParentKey & "')"" alt=""" & WebUtility.HtmlEncode(imgn) & """ align=""absmiddle"" /></div>")
                If _isImageFile Then

                    ' No src is written for the thumbnail; the completion handler's showsmallimage
                    ' call supplies the path for this Hash.
                    .Append("<div class='small_file'>" & "<img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & imgext & "')"" alt=""" & WebUtility.HtmlEncode(imgn) & """ onclick=""openordownloadfile('" & _filechat.Hash & "','" & imgc & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_filechat.SessionID)) & "','" & _filechat.MessageID & "','" & _filechat.FileID & "','" & _filechat.ParentKey & "')"" align=""absmiddle"" />").Append("</div>")

                ElseIf _isAudioFile Then
                    'Music File Format
                    .Append("<div class='audio_file'></div>")
                End If

                ' True when the sender's display name equals the current user's; this hides the
                ' Open/Open Folder/Move links and switches to the r= offset layout.
                Dim showOpen As Boolean = _fromDisplayname = ExClient.Client.Displayname
                ' Padding for the name block. Non-compact: width over 270 gives 0; otherwise 110
                ' plus width below 270 gives 180, else 140. Width 100 gives w=280; width 200 gives
                ' w=340. Compact pads to 170, so width 120 gives w=170.
                If _isImageFile OrElse _isAudioFile Then
                    origSize = GetTextSize(imgn & imgsize)
                    Dim addExtra As Short = 110
                    If _isImageFile OrElse _isAudioFile Then
                        If Not COMPACT_CHAT_VIEW Then
                            If origSize.Width > 270 Then
                                addExtra = 0
                            Else
                                If addExtra + origSize.Width < 270 Then
                                    addExtra += 70
                                Else
                                    addExtra += 30
                                End If
                            End If
                        Else
                            If origSize.Width > 170 Then
                                addExtra = 0
                            Else
                                addExtra = 170 - origSize.Width
                            End If
                        End If

                    End If

                    ExtraNameText = String.Format(" w='{0}' ", origSize.Width + addExtra)
                    ExtraNameText = ICHAT_DESIGN.GetChatStyles(ExtraNameText)
                    ' For own files in non-compact view, the w= value is replaced by r=<width>,
                    ' plus 10 for forwarded messages.
                    If (showOpen AndAlso Not COMPACT_CHAT_VIEW) Then
                        addExtra = 0
                        If _filechat.IsForwardMessage Then
                            addExtra = 10
                        End If
                        Dim imgR As Integer = origSize.Width
                        ExtraNameText = String.Format(" r='{0}' ", imgR + addExtra)
                    End If


                End If
                Dim style = String.Empty
                ' origSize is zero when the file is neither image nor audio, so own non-media
                ' files get left:-10px.
                If showOpen AndAlso Not COMPACT_CHAT_VIEW Then
                    style = String.Format("left:-{0}px", origSize.Width + 10)
                End If
                .AppendFormat("<div class='single_inline_block {0}' {1} style='{2}'>", IIf(_isImageFile OrElse _isAudioFile, "r_file_block_size", ""), ExtraNameText, style)

                .Append("<div class='filename'>").Append(WebUtility.HtmlEncode(imgn) & "<span class='filesize'>" & imgsize & "</span>" & vbCrLf & "</div>")
                .Append("<div class='status'></div><br />").Append(vbCrLf)
                .Append("<div class='receiving'>")
                .Append("<div class='meter-container'>").Append(vbCrLf)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(vbCrLf)
                .Append("<div class='meter-value'>").Append(vbCrLf)
                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                ' The accept button starts hidden and calls the page's acceptfile and the host's
                ' Acceptfile for this Hash.
                .Append("<div class='accept' style='display:none'>").Append(vbCrLf)
                .Append("<img src=""" & imgAccept & """ alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='cancel_file'>").Append(vbCrLf)
                .Append("<img src=""" & imgCancel & """ alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>") 'receiving

                ' The received, open-file, cancelled and download sections all start hidden; only
                ' one set of controls is built per bubble.
                .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                .Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
                If Not showOpen Then
                    .AppendFormat("<div class='openfile {0}' style='display:none;white-space: nowrap;overflow: visible;'>", IIf(_isAudioFile, "audio-open", "")).Append(vbCrLf)
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & imgc & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_filechat.SessionID)) & "','" & _filechat.MessageID & "','" & _filechat.FileID & "','" & _filechat.ParentKey & "')"">" & ChangeLanguageForText("Open") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & imgc & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & imgc & "')"">" & ChangeLanguageForText("Move") & "</span>")
                    .Append("</div>")
                End If

                .Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(imgn)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_filechat.SessionID)) & "','" & _filechat.MessageID & "','" & _filechat.FileID & "','" & _filechat.ParentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                .Append("</div>") 'downloadfile
                .Append("</div>") 'single_inline_block
                .Append("</div>").Append(vbCrLf) 'file

                ' For a re-download of the user's own sent file, the bullet reflects the existing
                ' message status class read back from the window.
                If IsSenderFileDownload() Then ' Possible sender file.
                    Dim className As String
                    _fchat.GetMessageStatusClass(_filechat.SaveHash, className)
                    If Not String.IsNullOrEmpty(className) Then
                        bulletImage = HtmlHelper.GetBulletImage("", className)
                        .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", "filebullet"), "", bulletImage, ""))
                    End If
                End If
                .Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False))
                ' Same precedence as the header condition: this closes the c_<SaveHash> div only
                ' when that header was opened.
                If Not _filechat.IsDownloadFile AndAlso Not _filechat.IsRetryFile AndAlso Not _filechat.UserOfflineFile OrElse includeNameHeaderHtml Then
                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", "filebullet"), "", bulletImage, ""))
                    If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                        Dim filedes = _filechat.FileDescription
                        .Append(ICHAT_DESIGN.GetFileDescriptionHtml(filedes)).Append(vbCrLf)
                    End If
                    .Append("</div>").Append(vbCrLf)
                    .Append("<div class='sep'></div>").Append(vbCrLf)
                End If
            End With

            Return s.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Scales by powers of 1024 to one decimal. Example: 1536 gives floor(log1024 1536) = 1, then
    ''' 1536/1024 = 1.5, so "1.5KB"; 0 gives "0B". Negative counts use the absolute value and put
    ''' the sign back.
    ''' </summary>
    Private Shared Function BytesToString(ByVal byteCount As Long) As String
        Dim suf As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        If byteCount = 0 Then Return "0" & suf(0)
        Dim bytes As Long = Math.Abs(byteCount)
        Dim place As Integer = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)))
        Dim num As Double = Math.Round(bytes / Math.Pow(1024, place), 1)
        Return (Math.Sign(byteCount) * num).ToString() & suf(place)
    End Function

    ''' <summary>
    ''' Adds the tm attribute with surrounding spaces, so it can be concatenated directly into a
    ''' tag.
    ''' </summary>
    Private Function GetTmArg(ByVal dt As DateTime) As String
        Return String.Format(" tm='{0}' ", Func.ToStandardDateString(dt))
    End Function
    ''' <summary>
    ''' Escapes single quotes, then HTML-encodes the name, so it fits inside a double-quoted un
    ''' attribute.
    ''' </summary>
    Private Function GetUnArg(ByVal name As String) As String
        Return String.Format(" un=""{0}"" ", System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(name)))
    End Function
    ''' <summary>
    ''' Only single quotes are escaped here; the hash is not HTML-encoded.
    ''' </summary>
    Private Function GetOrgHashArg(orgHash As String) As String
        Return String.Format(" orghash=""{0}"" ", StringHelper.EscapeSingleQuotes(orgHash))
    End Function
End Class
