Imports System.IO
Imports System.Text
Imports OM
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.ChatCommands

''' <summary>
''' Draws one file transfer's entry in a log-viewing form's web page and keeps that entry updated as
''' the transfer runs. The constructor registers the worker in Util.FileWorkers under the transfer
''' hash and subscribes to the transfer's progress, completion, status and size events. It then
''' builds the send-side or receive-side HTML and inserts it into the page, saves a log record and,
''' for receives, either accepts the file or starts a timer. Each event handler moves the call onto
''' the form's UI thread and calls a named page script, passing the transfer hash so the script can
''' find the entry. On completion, or once the form is disposed, RemoveFileHandler detaches all four
''' handlers and removes the worker from the shared registries.
''' </summary>
Friend NotInheritable Class ViewLogFileWorker
    ''' <summary>
    ''' Form that hosts the web view; the handlers check its InvokeRequired and IsDisposed before
    ''' touching the page.
    ''' </summary>
    Private _fchat As frmViewLog
    ''' <summary>
    ''' The initializer's instance is overwritten in the constructor by the transfer passed in, and
    ''' every later call goes to that passed transfer.
    ''' </summary>
    Private _filechat As New FileTransfer
    ''' <summary>
    ''' Set to True only when OnFileCompleted handles a received transfer.
    ''' </summary>
    Private _fileReceived As Boolean = False
    ''' <summary>
    ''' Display name of the sender. Comparing it with the form's LogUserName tells whether the
    ''' viewing user sent the file, which changes the layout, the links shown and the image-owner
    ''' flag.
    ''' </summary>
    Private _fromDisplayname As String
    ''' <summary>
    ''' Computed once in the constructor from the file name. The audio check runs only when this is
    ''' False, so the two flags are never both True.
    ''' </summary>
    Private _isImageFile As Boolean
    Private _isAudioFile As Boolean
    ''' <summary>
    ''' Creation time with the year-1900 default already replaced by Now. IsSenderFileDownload uses
    ''' it to pick the log table.
    ''' </summary>
    Private _createdTime As DateTime
    ''' <summary>
    ''' Chat key. If it contains "conference", profile HTML is built; it is also passed into the
    ''' page's retry and download callbacks.
    ''' </summary>
    Public ChatKey As String
    ''' <summary>
    ''' Shared by all workers, so only one worker at a time inserts its content into a page.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

#Region "Initial Events"
    ''' <summary>
    ''' The default createdTime of 1/1/1900 means "not supplied". Passing isPendingFile as True
    ''' skips HTML building, the log save and auto-accept; only registration and the event handlers
    ''' are set up.
    ''' </summary>
    Public Sub New(ByVal chatform As frmViewLog, ByVal flchat As FileTransfer, ByVal cKey As String, Optional fromDisplayname As String = "", Optional ByVal isPendingFile As Boolean = False, Optional ByVal createdTime As DateTime = #1/1/1900#)
        Try
            '---Add to shared object---
            Try
                ' Any registration failure is swallowed so the rest of construction still runs.
                Util.FileWorkers.Add(flchat.Hash, Me)
            Catch ex As Exception

            End Try

            _fchat = chatform
            _filechat = flchat
            Me._fromDisplayname = fromDisplayname
            ' Any date in year 1900 is treated as missing. For example, a caller that omits
            ' createdTime gets Now, and that value feeds the HTML timestamps, the saved log and
            ' _createdTime.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If
            Me._createdTime = createdTime

            Me.ChatKey = cKey
            ' Handlers are attached before any HTML exists; they stay attached until
            ' RemoveFileHandler runs.
            AddHandler flchat.FileProgress, AddressOf OnFileProgress
            AddHandler flchat.FileCompleted, AddressOf OnFileCompleted
            AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
            AddHandler flchat.FileSize, AddressOf OnFileSize

            Dim _status As Short = 0
            Dim rsend As String
            Dim bNewMessage As Boolean = False
            Dim bSendSiIQ As Boolean = False
            Dim needCollapse As Boolean = False

            Dim messageContent As String = String.Empty
            Dim beforeHtml As String
            Dim afterHtml As String = String.Empty

            Me._isImageFile = ImageHandler.IsValidImageExtension(Me._filechat.FileName)
            If Not Me._isImageFile Then
                Me._isAudioFile = ImageHandler.IsAudioFile(Me._filechat.FileName)
            End If

            ' Send and receive build different markup and set rsend to "S" or "R"; rsend later
            ' decides whether the file is accepted.
            If (_filechat.FType = FileType.Send) Then
                rsend = "S"
                UserID(_filechat._to)
                If (Not isPendingFile) Then
                    bNewMessage = True
                    ' Collapse is requested only for one-to-one sends, never for chat-room or
                    ' group files.
                    If Not flchat.IsChatRoom AndAlso Not flchat.IsGroupFile Then
                        needCollapse = True
                    End If

                    ' beforeHtml and afterHtml are filled ByRef by the builder with the user name
                    ' and profile HTML used when inserting by name.
                    messageContent &= FileUploadHTMLCode(createdTime, beforeHtml, afterHtml)
                    ' The transfer is signalled only after its markup has been handled below.
                    bSendSiIQ = True
                End If
            Else
                UserID(_filechat._from)
                rsend = "R"
                If (Not isPendingFile) Then
                    bNewMessage = True
                    messageContent &= FileUploadReceiveHTMLCode(createdTime, beforeHtml, afterHtml)
                End If
            End If
            ' An empty result means the builder failed (it returns Nothing after logging) or the
            ' file is pending. Markup reaches the page only for download, retry or server-down
            ' transfers.
            If Not String.IsNullOrEmpty(messageContent) Then
                SyncLock _lock
                    If (_filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile) Then
                        If _fchat IsNot Nothing Then
                            If Not String.IsNullOrEmpty(_filechat.MessageID) Then
                                ' With a MessageID the content goes into the element
                                ' c_<MessageID>, with c_<SaveHash> as the second id. Without one,
                                ' it is placed by SaveHash together with the user-name and profile
                                ' HTML.
                                _fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID), String.Format("c_{0}", _filechat.SaveHash), messageContent)
                            Else
                                _fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash), messageContent, beforeHtml, afterHtml)
                            End If
                        End If
                    End If
                End SyncLock

                ' Pumps pending window messages so the page can handle the insertion before the
                ' send is signalled.
                Application.DoEvents()
                If bSendSiIQ Then
                    flchat.ThreadSendSiIq()
                End If
            End If

            If bNewMessage Then
                ' The log status is "Pending" unless the client is not authenticated, or the file
                ' is in a chat room on a peer client, in which case it is "offline"; the status
                ' code is always 0.
                Dim _UnackFileMsg As String = "Pending"
                If Not ExClient.Client.Authenticated OrElse (flchat.IsChatRoom AndAlso ExClient.Client.IsPeerClient) Then
                    _UnackFileMsg = "offline"
                End If

                _filechat.SaveLog(_UnackFileMsg, _status, createdTime, needCollapse)
            End If

            If rsend = "R" AndAlso Not isPendingFile Then
                ' AndAlso binds tighter than OrElse, so this reads: IsActive, or (a form exists
                ' and the file is a room or group file). Otherwise StartTimer(False) is called
                ' instead of accepting.
                If ExClient.Client.IsActive OrElse _fchat IsNot Nothing AndAlso (flchat.IsChatRoom OrElse flchat.IsGroupFile) Then
                    _filechat.Acceptfile()
                Else
                    _filechat.StartTimer(False)
                End If
            End If
        Catch ex As Exception
            ' If construction fails partway, the worker may already be registered with handlers
            ' attached.
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Marshals itself onto the UI thread through InvokeProgressCallback and re-enters on that
    ''' thread.
    ''' </summary>
    Private Sub OnFileProgress(ByVal progress As Short)
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf Me.OnFileProgress)
                _fchat.Invoke(d, New Object() {progress})
            Else
                ' Pumps messages only on multiples of 5 (0, 5, 10, ...) to keep the UI responsive
                ' without doing it on every tick.
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If

                If (_fchat.IsDisposed) Then
                    RemoveFileHandler()
                    Return
                End If

                ' The script receives the transfer's own PProgress value, not the progress
                ' argument.
                _fchat.webViewLog.Document.InvokeScript("fileprogress", New String() {_filechat.Hash, _filechat.PProgress})
            End If
        Catch ex As Exception
            ' A disposed form is detected by the exception text; any other exception here is
            ' silently ignored.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub

    Private Sub OnFileStatusChange(ByVal status As String)
        Try
            ' Returns before marshaling, so nothing is invoked on a missing or disposed form.
            If (_fchat Is Nothing OrElse _fchat.IsDisposed) Then Return

            If _fchat.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf Me.OnFileStatusChange)
                _fchat.Invoke(d, New Object() {status})
            Else
                _fchat.webViewLog.Document.InvokeScript("filestatus", New String() {_filechat.Hash, status})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFileSize(ByVal size As Long)
        Try
            If _fchat.IsDisposed Then Return
            If _fchat.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf Me.OnFileSize)
                _fchat.Invoke(d, New Object() {size})
            Else
                ' HRSize turns the byte count into human-readable text with units before it is
                ' shown.
                Dim hv As String = HRSize(size)
                _fchat.webViewLog.Document.InvokeScript("updatefilesize", New String() {_filechat.Hash, hv})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called on completion and whenever the form turns out to be disposed. It unsubscribes all
    ''' four handlers and removes the worker from Util.FileWorkers by Hash and from
    ''' ViewLogDownloadFileHelper by SaveHash. Errors are swallowed, so a partly finished cleanup is
    ''' not reported.
    ''' </summary>
    Private Sub RemoveFileHandler()
        Try
            RemoveHandler _filechat.FileProgress, AddressOf OnFileProgress
            RemoveHandler _filechat.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _filechat.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _filechat.FileSize, AddressOf OnFileSize

            Util.FileWorkers.Remove(_filechat.Hash)
            ViewLogDownloadFileHelper.RemoveFile(_filechat.SaveHash)
        Catch ex As Exception

        End Try
    End Sub

#Region "File Complete"
    Public Delegate Sub InvokeCompletedCallback()
    ''' <summary>
    ''' Runs on the UI thread and updates the entry for the final outcome, then detaches in every
    ''' case, success or failure.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf Me.OnFileCompleted)
                _fchat.Invoke(d)
            Else
                Dim sb As New StringBuilder()
                Dim arg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatKey)

                ' Send outcomes are checked in a fixed order: timeout, no device, failed,
                ' cancelled, then success. For timeout and no-device the third script argument
                ' comes from CBit(Not IsRetryFile), while for failure it is always "0".
                If _filechat.FType = FileType.Send Then ' send
                    UserID(_filechat._to)

                    If _filechat.TimeOut Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Timeout", "" & CBit(Not _filechat.IsRetryFile)})
                    ElseIf _filechat.NoDevicesFound Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "No Device Found", "" & CBit(Not _filechat.IsRetryFile)})
                    ElseIf _filechat.Failed Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Failed", "" & 0})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webViewLog.Document.InvokeScript("cancelsendingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webViewLog.Document.InvokeScript("sentfile", New String() {_filechat.Hash, _filechat.SaveHash})

                        ' A successfully sent audio file gets a player built from the file's
                        ' absolute URI.
                        If _isAudioFile Then
                            Dim audioHtml As String = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath()).AbsoluteUri)
                            _fchat.webViewLog.Document.InvokeScript("showaudiofile", New String() {_filechat.Hash, audioHtml})
                        End If
                    End If
                Else
                    UserID(_filechat._from)
                    ' Receive outcomes are checked in the order timeout, failed, cancelled, then
                    ' success; there is no no-device case here.
                    _fileReceived = True

                    If _filechat.TimeOut Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Timeout", "" & CBit(Not _filechat.IsDownloadFile)})

                    ElseIf _filechat.Failed Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Failed", "" & 0})

                    ElseIf _filechat.Cancelled Then
                        _fchat.webViewLog.Document.InvokeScript("cancelreceivingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webViewLog.Document.InvokeScript("filereceived", New String() {_filechat.Hash, _filechat.SaveHash})

                        If _isImageFile Then
                            ' 200x200 is the starting size, which GetAvgSize adjusts ByRef from
                            ' the image file. The open button's position is then computed from the
                            ' adjusted width and height.
                            Dim w As Integer = 200
                            Dim h As Integer = 200
                            Dim picHigh As String = _filechat.GetFullPath
                            ImageHelper.GetAvgSize(picHigh, w, h)
                            Dim openButtonTopLeft As Point = BrowserHelper.GetOpenFileLeftTop(w, h)
                            ' The fifth argument is 1 when the viewing user is the sender,
                            ' otherwise 0.
                            _fchat.webViewLog.Document.InvokeScript("showsmallimage", New String() {_filechat.Hash, picHigh, w, h, IIf(_fromDisplayname = _fchat.LogUserName, 1, 0), openButtonTopLeft.X, openButtonTopLeft.Y, _filechat.SaveHash})

                            ' Only downloaded files scroll. A forwarded image scrolls to its
                            ' MessageID element with 300 extra height; otherwise the scroll goes
                            ' to the SaveHash element.
                            If _filechat.IsDownloadFile Then
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
                                End If
                            End If
                        ElseIf _isAudioFile Then
                            Dim audioHtml As String = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath()).AbsoluteUri)
                            _fchat.webViewLog.Document.InvokeScript("receivershowaudiofile", New String() {_filechat.Hash, audioHtml})
                            If _filechat.IsDownloadFile Then
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID))
                                End If
                            End If
                        End If
                    End If
                End If

                ' Detaching here means no later event can reach this worker after its final state
                ' is drawn.
                RemoveFileHandler()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only to non-group downloads. It looks up the log message in the table for
    ''' _createdTime by the user from ChatKey and by SaveHash, and returns True when that message
    ''' belongs to another user and has type "S". On an exception it logs and falls off the end, so
    ''' it returns False.
    ''' </summary>
    Private Function IsSenderFileDownload() As Boolean
        Try
            Dim result As Boolean = False
            If (_filechat.IsDownloadFile AndAlso Not _filechat.IsGroupFile) Then
                Dim message As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(_createdTime), UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0L)
                If (message IsNot Nothing) AndAlso (message.UserID <> ExClient.Client.UserId) Then
                    result = message.Type.Equals("S")
                End If
            End If
            Return result

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Does nothing when no element has the given id. increaseHeight is passed to the form's
    ''' ScrollToElement.
    ''' </summary>
    Private Sub ScrollElement(id As String, Optional ByVal increaseHeight As Short = 0)
        Try
            Dim elm As HtmlElement = _fchat.webViewLog.Document.GetElementById(id)
            If elm IsNot Nothing Then
                _fchat.ScrollToElement(elm, increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region "Send File Display Format"
    ''' <summary>
    ''' Delegates used by the handlers to marshal themselves onto the form's UI thread.
    ''' </summary>
    Public Delegate Sub InvokeProgressCallback(ByVal progress As Integer)
    Public Delegate Sub InvokeStatusChangeCallback(ByVal status As String)
    Public Delegate Sub InvokeFizeSizeChangeCallback(ByVal size As Long)
    ''' <summary>
    ''' Builds the sender-side markup. usernameHtml is always set, but profileHtml is set only when
    ''' ChatKey contains "conference". On an exception it logs and returns Nothing, which the
    ''' constructor treats as "nothing to insert".
    ''' </summary>
    Private Function FileUploadHTMLCode(ByVal createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Dim rid As String
        Dim imageWidth As Long
        Dim imageHeight As Long
        Try
            Dim sb As New StringBuilder()
            Dim imageCancel1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim fullPath As String = _filechat.GetFullPath()
            Dim highURL As String = New Uri(fullPath).AbsoluteUri
            ' Built with the dontEscape flag; this form is used as the preview's img src, while
            ' highURL is used inside click handlers.
            Dim highURLView As String = New Uri(fullPath, True).AbsoluteUri
            Dim strVideoRef As String = String.Empty
            Dim fileBullet As String
            Dim filename As String = IO.Path.GetFileName(_filechat.FileName)
            Dim filenameHtml As String = System.Net.WebUtility.HtmlEncode(filename)
            Dim fileSizeText As String = HRSize(_filechat._fileLength) 'human readable file size with units
            Dim imgFile As String
            Dim fileName_ex As String
            Dim szFile As SizeF
            Dim strWidthStyle As String = String.Empty
            Dim MW As LUser
            Dim resizeWidth As Integer
            Dim resizeHeight As Integer

            If Me.ChatKey.Contains("conference") Then
                MW = UserCollection.GetUser(_fchat.LogUserID)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(MW, _fchat.LogUserName)
            End If

            imgFile = ImageHandler.GetExtensionImgString(fullPath)
            fileName_ex = IO.Path.GetFileName(imgFile)
            Dim isImageFile As Boolean = ImageHandler.IsValidImageExtension(fullPath)

            ' highURL ends up inside single-quoted script arguments, so a plain apostrophe becomes
            ' \' (for example x'y.png becomes x\'y.png). Right single quotes, whether raw or
            ' percent-encoded as %E2%80%99, become &#8217;. The preview URL is converted
            ' separately with ConvertCharacterToHTML.
            If highURL.Contains("'") OrElse highURL.Contains("%E2%80%99") Then
                highURLView = ConvertCharacterToHTML(highURLView)
                highURL = highURL.Replace("'", "\'") 'must use this code just for link
                highURL = highURL.Replace("’", "&#8217;")
                highURL = highURL.Replace("%E2%80%99", "&#8217;") 'will have problem with find file
            End If
            ' Restores an &#39; entity whose # was percent-encoded as %23.
            If highURL.Contains("&%2339;") Then
                highURL = highURL.Replace("&%2339;", "&#39;")
            End If

            usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fchat.LogUserName, createdTime, "")
            With sb

                ' An authenticated group file gets the group default status bullet unless it is a
                ' chat room on a peer client. Every other case shows "non-delivered".
                If ExClient.Client.Authenticated AndAlso _filechat.IsGroupFile Then
                    If Not _filechat.IsChatRoom OrElse Not ExClient.Client.IsPeerClient Then
                        fileBullet = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus())
                    Else
                        fileBullet = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                Else
                    fileBullet = HtmlHelper.GetBulletImage("", "non-delivered")
                End If
                ' The outer div's id is the transfer hash, which the page scripts called from the
                ' event handlers use to find this entry.
                sb.AppendFormat("<div id='{0}' class='file {1}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", _filechat.Hash, rid).Append(ControlChars.NewLine)
                'show small preview image if image file
                'show preview file if general extension
                If _isImageFile Then
                    ' Preview size starts at 200x200 and is adjusted ByRef by GetAvgSize from the
                    ' file on disk.
                    resizeWidth = 200
                    resizeHeight = 200
                    ImageHelper.GetAvgSize(_filechat.GetFullPath, resizeWidth, resizeHeight)
                    .Append("<div class='small_file' style='display:inline;'><img id='s_" & _filechat.Hash & "' src=""" & highURLView & """ onerror=""javascript:errorimage(this, '" & fileName_ex & "')""  alt=""" & filenameHtml & """ align=""absmiddle"" width='" & resizeWidth & "' height='" & resizeHeight & "' onclick=""window.external.OpenReceivedFile('" & highURL & "')"" />").Append(ControlChars.NewLine).Append("</div>")
                Else
                    .Append("<div class='file_format'><img src=""" & imgFile & """ alt=""" & filenameHtml & """ align=""absmiddle"" onclick=""window.external.OpenReceivedFile('" & highURL & "')"" /></div>")
                    If _isAudioFile Then
                        .Append("<div class='audio_file'></div>") 'will display an audio image
                    End If
                End If

                ' The w attribute carries the measured file-name width, and the right offset is
                ' the preview width plus 50. Example: an audio file keeps w at 200, adds 60 to get
                ' 260, and is styled right:310px. For an image, w and h come from GetImageFileSize
                ' scaled by GetAvgSize.
                If _isImageFile OrElse _isAudioFile Then
                    Dim w As Integer = 200
                    Dim h As Integer = 200
                    If _isImageFile Then 'get image size
                        _filechat.GetImageFileSize(imageWidth, imageHeight)
                        ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), w, h)
                    End If

                    szFile = GetTextSize(filename)
                    If (_isAudioFile) Then
                        w += 60 'mediabox width
                    End If
                    strWidthStyle = String.Format(" w='{0}' style='right:{1}px'", szFile.Width, IIf(w > 0, w + 50, ""))
                End If

                ' This class choice uses the image check on the full path, not the _isImageFile
                ' flag set from FileName.
                .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImageFile, "s_file_block_size", ""), strWidthStyle)
                .Append("<div class='filename'>").Append(filenameHtml).Append("<span class='filesize' style='display:none;'>").Append(fileSizeText).Append("</span></div>")
                ' The entry starts in the translated "Preparing" state; the status script replaces
                ' it later.
                .Append("<div class='status'>" & ChangeLanguageForText("Preparing") & "</div>").Append(ControlChars.NewLine)

                .Append("<div class='sending'>")
                .Append("<div class='meter-container'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(ControlChars.NewLine)
                .Append("<div class='meter-value'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-text'>0%</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)

                .Append("<div class='cancel_file' >").Append(ControlChars.NewLine)
                ' Cancel updates the page first, then calls the host's CancelSendingFile with the
                ' same hash.
                .Append("<img src=""" & imageCancel1 & """  alt=""Cancel"" onclick=""javascript:cancelsendingfile('" + _filechat.Hash + "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>")

                .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(ControlChars.NewLine)
                ' Hidden retry link. It passes ChatKey, the standard date string, SaveHash and
                ' highURL, with apostrophes turned into &#39; so they fit the double-quoted
                ' arguments.
                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(" & """" & ChatKey & """" & "," & """" & ToStandardDateString(createdTime) & """" & ", """ & _filechat.SaveHash & """, """ & highURL.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(ControlChars.NewLine)
                .Append("</div>")

                .Append("</div>")

                .Append("</div>")

                ' For a retry, the existing b_<SaveHash> bubble's class and its first image's
                ' class are copied, so the new bubble keeps the earlier delivery status. Nothing
                ' is appended unless both classes are non-empty.
                If _filechat.IsRetryFile Then
                    Dim eM As HtmlElement = _fchat.webViewLog.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))
                    If eM IsNot Nothing Then
                        Dim eMClass As String = eM.GetAttribute("classname")
                        If Not String.IsNullOrEmpty(eMClass) Then
                            eMClass = eMClass.ToLower
                            If eM.GetElementsByTagName("img").Count > 0 Then
                                Dim eMImgClass As String = eM.GetElementsByTagName("img")(0).GetAttribute("classname")
                                If Not String.IsNullOrEmpty(eMImgClass) Then
                                    eMImgClass = eMImgClass.ToLower
                                    fileBullet = HtmlHelper.GetBulletImage("", eMImgClass)
                                    .Append(Modcommon.ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, eMClass, "", fileBullet, ""))
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Receive File Display Format"
    ''' <summary>
    ''' Builds the receiver-side markup. Its ByRef outputs and its Nothing-on-error behaviour follow
    ''' the same pattern as the send builder.
    ''' </summary>
    Private Function FileUploadReceiveHTMLCode(ByVal createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Try
            Dim sb As New StringBuilder()
            Dim imageAccept As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")
            Dim imageCancel1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim imageOpenFile As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim fullPath As String = _filechat.GetFullPath()
            Dim highURL As String = New Uri(fullPath).AbsoluteUri
            Dim isActive As Boolean = IsActiveWindow(_fchat.Handle)
            Dim fileBullet As String = HtmlHelper.GetBulletImage("", "read")
            Dim filename As String = IO.Path.GetFileName(_filechat.FileName)
            Dim filenameHtml As String = System.Net.WebUtility.HtmlEncode(filename)
            Dim fileSizeText As String = HRSize(_filechat._fileLength)
            Dim strWidthStyle As String = String.Empty
            Dim MW As LUser
            Dim imgFile As String
            Dim fileName_ex As String
            Dim szFile As SizeF
            Dim strReArg As String = String.Empty
            Dim siWidth As Short
            ' True when the viewing user is the one who sent this file, which hides the open links
            ' and changes the offsets below.
            Dim isSenderDisplayName As Boolean = _fromDisplayname = _fchat.LogUserName

            If Me.ChatKey.Contains("conference") Then
                MW = UserCollection.GetUserByName(Me._fromDisplayname)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(MW, _fromDisplayname)
            End If

            imgFile = ImageHandler.GetExtensionImgString(fullPath)
            fileName_ex = IO.Path.GetFileName(imgFile)
            ' The raw right single quote is also matched here, and the whole URL goes through
            ' ConvertCharacterToHTML before any leftover %E2%80%99 is replaced.
            If highURL.Contains("'") OrElse highURL.Contains("%E2%80%99") OrElse highURL.Contains("’") Then
                highURL = ConvertCharacterToHTML(highURL) 'must use this code just for link
                highURL = highURL.Replace("%E2%80%99", "&#8217;")
            End If
            ' With an empty sender name, usernameHtml keeps whatever value the caller passed in.
            If (Not String.IsNullOrEmpty(_fromDisplayname)) Then
                If _fchat.LogUserName.Equals(_fromDisplayname) Then
                    usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
                Else
                    usernameHtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(_fchat.LogUserName, _fromDisplayname, createdTime, "")
                End If
            End If

            With sb
                ' tm and un attributes are always added. orghash is added only when SaveHash is
                ' non-empty and differs from Hash.
                strReArg = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)
                If _filechat.Hash <> _filechat.SaveHash AndAlso Not String.IsNullOrEmpty(_filechat.SaveHash) Then
                    strReArg &= GetOrgHashArg(_filechat.SaveHash)
                End If
                .Append("<div id='" & _filechat.Hash & "' class='single_inline' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' " & strReArg & ">").Append(ControlChars.NewLine)
                'show small preview image if image file
                'show preview file if general extension
                .Append("<div class='file_format'><img src=""" & imgFile & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & highURL & """)' alt=""" & filenameHtml & """ align=""absmiddle"" /></div>")
                If _isImageFile Then
                    .Append("<div class='small_file'><img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & fileName_ex & "')"" alt=""" & filenameHtml & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & highURL & """)' align=""absmiddle"" />").Append("</div>")
                ElseIf _isAudioFile Then
                    .Append("<div class='audio_file'></div>")
                End If

                ' Base width 110 adjusted by the measured width of name plus size text. Example: a
                ' width of 100 gives 210 < 270, so 180 is added and w='280'. A width of 200 gives
                ' 310, so 140 is added and w='340'. A width of 300 exceeds 270, so siWidth becomes
                ' 0 and w='300'.
                If _isImageFile OrElse _isAudioFile Then
                    szFile = GetTextSize(filename & fileSizeText)
                    siWidth = 110
                    If _isImageFile OrElse _isAudioFile Then
                        If szFile.Width > 270 Then
                            siWidth = 0
                        ElseIf (siWidth + szFile.Width) < 270 Then
                            siWidth += 70
                        Else
                            siWidth += 30
                        End If
                    End If

                    strWidthStyle = String.Format(" w='{0}' ", szFile.Width + siWidth)
                    strWidthStyle = ICHAT_DESIGN.GetChatStyles(strWidthStyle)
                    ' When the viewer is the sender, a plain r attribute (text width, plus 10 if
                    ' forwarded) replaces the styled w attribute.
                    If isSenderDisplayName Then
                        siWidth = 0
                        If _filechat.IsForwardMessage Then
                            siWidth = 10
                        End If
                        strWidthStyle = String.Format(" r='{0}' ", szFile.Width + siWidth)
                    End If
                End If

                Dim leftStyle As String = String.Empty
                If isSenderDisplayName Then
                    leftStyle = "right:70px;"
                    If _filechat.IsForwardMessage Then
                        leftStyle = "right:160px;"
                    End If
                End If

                'mean forward file to another chat, display the button
                If (_isImageFile OrElse _isAudioFile) AndAlso _filechat.IsForwardMessage AndAlso _filechat.IsDownloadFile Then
                    leftStyle &= String.Format(" margin-left:{0}px", szFile.Width + 90)
                End If

                .AppendFormat("<div class='single_inline_block {0}' {1} style='{2}'>", IIf(_isImageFile OrElse _isAudioFile, "r_file_block_size", ""), strWidthStyle, leftStyle)
                .Append("<div class='filename'>").Append(filenameHtml & "<span class='filesize'>" & fileSizeText & "</span>" & ControlChars.NewLine & "</div>")
                .Append("<div class='status'></div><br />").Append(ControlChars.NewLine)

                .Append("<div class='receiving'>")
                .Append("<div class='meter-container'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-value'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-text'>0%</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)

                ' Accept starts hidden; clicking it updates the page and calls the host's
                ' Acceptfile with the hash.
                .Append("<div class='accept' style='display:none'>").Append(ControlChars.NewLine)
                .Append("<img src=""" & imageAccept & """ alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)

                .Append("<div class='cancel_file'>").Append(ControlChars.NewLine)
                .Append("<img src=""" & imageCancel1 & """ alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                .Append("<div class='r_status'>File received.</div></div>").Append(ControlChars.NewLine)

                ' Open, Open Folder and Move links are offered only when the viewer is not the
                ' sender.
                If Not isSenderDisplayName Then
                    .Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(ControlChars.NewLine)
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & highURL & "')"">" & ChangeLanguageForText("Open") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & highURL & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & highURL & "')"">" & ChangeLanguageForText("Move") & "</span>")
                    .Append("</div>")
                End If

                .Append("<div class='cancelled' style='display:none'>").Append(ControlChars.NewLine)
                .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(ControlChars.NewLine)
                ' Each argument is single-quote-escaped for the script call, and the file name is
                ' also HTML-encoded because it sits inside a double-quoted attribute.
                .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename)) & "', '" & StringHelper.EscapeSingleQuotes(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','','','') "">" & ChangeLanguageForText("Download") & "</span>").Append(ControlChars.NewLine)
                .Append("</div>")

                .Append("</div>")
                .Append("</div>").Append(ControlChars.NewLine)

                ' For a downloaded file that another user sent, a status bullet is added using the
                ' message status class read from the form, but only if that class is non-empty.
                If IsSenderFileDownload() Then
                    Dim msgStatus As String
                    Me._fchat.GetMessageStatusClass(_filechat.SaveHash, msgStatus)
                    If Not String.IsNullOrEmpty(msgStatus) Then
                        fileBullet = HtmlHelper.GetBulletImage("", msgStatus)
                        .Append(Modcommon.ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, "filebullet", "", fileBullet, ""))
                    End If
                End If
            End With

            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region
    Private Function GetTmArg(ByVal dt As DateTime) As String
        ' Renders the standard date string as a tm attribute for the page.
        Return String.Format(" tm='{0}' ", OM.Common.Func.ToStandardDateString(dt))
    End Function
    Private Function GetUnArg(ByVal name As String) As String
        ' Single quotes are escaped first, then the result is HTML-encoded, so the name is safe
        ' inside the double-quoted un attribute.
        Return String.Format(" un=""{0}"" ", System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(name)))
    End Function

    Private Function GetOrgHashArg(ByVal orgHash As String) As String
        ' Only quote-escaping is applied; the hash is not HTML-encoded.
        Return String.Format(" orghash=""{0}"" ", StringHelper.EscapeSingleQuotes(orgHash))
    End Function
End Class
