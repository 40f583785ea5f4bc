' OM.File.FileTransfer: one file sent or received in a chat; its values, local file actions and progress events.
Imports System.Diagnostics
Imports System.IO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced

Namespace Global.OM.File

    ''' <summary>
    ''' Carries one file between this client and a peer through the server, in either direction. The
    ''' first Init prepares an outgoing transfer and the IQ-based Init an incoming one. Both
    ''' register the object in Util.FileForms under Hash, so a late-accept message can find it
    ''' later. The sender's offer goes out from ThreadSendSiIq, and a result answer starts Upload on
    ''' a background thread. On the receiving side, Acceptfile answers the offer and starts
    ''' Download. Both directions stream bytes over a plain TCP connection opened with a one-line
    ''' FILE PUT or FILE GET command, raising FileSize and FileProgress as they go. Answer errors,
    ''' timeouts, cancels, failures and finished copies all end in CloseFile, which acts only once
    ''' and raises FileCompleted.
    ''' </summary>
    Public Class FileTransfer
        ''' <summary>
        ''' 120000 ms is two minutes; the timer built in StartTimer fires once after this delay and
        ''' never repeats.
        ''' </summary>
        Private Const ACCEPT_TIMEOUT_MS As Integer = 120000
        ''' <summary>
        ''' Holds at most one pending accept timer; StartTimer replaces it and StopTimer disposes it
        ''' and sets it back to Nothing.
        ''' </summary>
        Private _timer As Threading.Timer
        ''' <summary>
        ''' Set only in CloseFile, under SyncLock Me. Copy checks it between chunks, and Upload,
        ''' Download, OnOfferAnswer and Acceptfile check it so that work stops or results are
        ''' ignored once the transfer has ended.
        ''' </summary>
        Private _closed As Boolean
        ' Offer details kept from Init for the transfer exchange.
        Private _format As String
        Private _mode As Short
        Private _groupMembers As String
        Private _groupKey As String
        Private _chatRoomKey As String
        Private _mail As String
        Private _resumeFrom As String
        Private _messageDate As Date
        Private _isSecure As Boolean
        Private _isRequestedFile As Boolean
        Private _isFromFileTransfer As Boolean
        Private _isProfilePhoto As Boolean
        Private _isRoomProfilePhoto As Boolean
        Private _isRemoteServer As Boolean
        Private _sendMessage As Boolean
        ''' <summary>
        ''' Id of the incoming offer IQ. Acceptfile's result and Decline's error both reuse it, so
        ''' the sender's IqGrabber callback can match the answer to its offer.
        ''' </summary>
        Private _offerId As String
        ''' <summary>
        ''' Test-and-set under SyncLock Me in Acceptfile, so a silent auto-accept and a late-accept
        ''' message cannot both start a download. CancelReceivingFile also reads it to choose
        ''' between Decline and NotifyPeerCancel.
        ''' </summary>
        Private _accepted As Boolean
        ''' <summary>
        ''' Chosen from the offer's kind attributes. When it stays Nothing, the file is saved under
        ''' "Received Files" and no handler runs after the download.
        ''' </summary>
        Private _onReceived As Action(Of String)

        ''' <summary>
        ''' These events are raised on whatever thread is running at the time: the caller's, the
        ''' Upload or Download thread, or the timer's thread-pool thread.
        ''' </summary>
        Public Event FileCompleted()
        ''' <summary>
        ''' Carries a whole percent from 0 to 100, raised by Copy only when the value changes.
        ''' </summary>
        Public Event FileProgress(progress As Short)
        Public Event FileStatus(status As String)
        ''' <summary>
        ''' The sender raises this with the length it read from disk. The receiver raises it with
        ''' the length the relay reports, which replaces the one from the offer.
        ''' </summary>
        Public Event FileSize(size As Long)

        ' Peer addresses and file length, named as the callers use them.
        Public _from As Jid
        Public _to As Jid
        ''' <summary>
        ''' The sender takes this from disk in Init. The receiver first parses it from the offer's
        ''' size attribute, then Download overwrites it with the relay's length line.
        ''' </summary>
        Public _fileLength As Long

        ''' <summary>
        ''' Set by whichever Init ran. It picks the peer in SaveLog and NotifyPeerCancel, and the
        ''' path rule in GetFullPath.
        ''' </summary>
        Public Property FType As FileType
        ''' <summary>
        ''' The key in Util.FileForms and FailedFileActions.FailedFiles. It is sent as both the
        ''' "hash" and "filekey" attributes of the offer.
        ''' </summary>
        Public Property Hash As String = String.Empty
        ''' <summary>
        ''' Becomes the log row's MessageID. It is sent as "orghash" only when it differs from Hash,
        ''' and the receiver falls back to Hash, so both ends store the same value.
        ''' </summary>
        Public Property SaveHash As String = String.Empty
        ''' <summary>
        ''' Names the transfer to the relay (FILE PUT / FILE GET) and in the cancel bytestream sent
        ''' by NotifyPeerCancel.
        ''' </summary>
        Public Property SID As String = String.Empty
        Public Property FileName As String = String.Empty
        Public Property MessageID As String = String.Empty
        Public Property FileID As String = String.Empty
        Public Property SessionID As String = String.Empty
        Public Property ParentKey As String = String.Empty
        Public Property FileDescription As String = String.Empty
        Public Property SilentMode As Boolean
        Public Property IsChatRoom As Boolean
        Public Property IsGroupFile As Boolean
        Public Property IsRetryFile As Boolean
        Public Property UserOfflineFile As Boolean
        Public Property IsDownloadFile As Boolean
        Public Property IsServerDownFile As Boolean
        Public Property IsDownloadLogs As Boolean
        Public Property IsForwardMessage As Boolean
        ''' <summary>
        ''' The last percent raised; Copy compares against it so that each percent is announced at
        ''' most once.
        ''' </summary>
        Public Property PProgress As Short
        ''' <summary>
        ''' TimeOut, Failed, Cancelled and NoDevicesFound are set before CloseFile runs, so
        ''' FileCompleted handlers can read why the transfer ended. Failed also makes CloseFile
        ''' record the file in FailedFiles.
        ''' </summary>
        Public Property TimeOut As Boolean
        Public Property Failed As Boolean
        Public Property Cancelled As Boolean
        Public Property NoDevicesFound As Boolean

        ''' <summary>Prepares sending a file (toJid: the user, room or own jid) and registers it in FileForms; with sendMessage the offer goes out at once.</summary>
        Public Sub Init(toJid As Jid, filePath As String, format As String, silentMode As Boolean, messageId As String, isChatRoom As Boolean,
                        groupMembers As String, groupKey As String, mode As Short, hash As String, sendMessage As Boolean, sid As String,
                        isRequestedFile As Boolean, chatRoomKey As String, fileId As String, mail As String, sessionId As String,
                        isRetryFile As Boolean, isSecure As Boolean, userOfflineFile As Boolean, isDownloadLogs As Boolean, isServerDownFile As Boolean,
                        isFromFileTransfer As Boolean, isGroupFile As Boolean, isForwardMessage As Boolean, messageDate As Date, fileKey As String,
                        parentKey As String, fileDescription As String, isProfilePhoto As Boolean, resumeFrom As String, isRoomProfilePhoto As Boolean,
                        isRemoteServer As Boolean)
            FType = FileType.Send
            _to = toJid
            ' Without a client, _from stays Nothing, and DisplayName then yields an empty name in
            ' the log.
            If Settings.Client IsNot Nothing Then _from = Settings.Client.MyJid
            FileName = filePath
            ' A missing or empty path leaves the length at 0 instead of failing here; a missing
            ' file surfaces later, when Upload opens its FileStream.
            If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then _fileLength = New FileInfo(filePath).Length
            _format = format
            _mode = mode
            Me.SilentMode = silentMode
            Me.IsChatRoom = isChatRoom
            _groupMembers = groupMembers
            _groupKey = groupKey
            ' An empty hash gets a fresh id, so the FileForms registration below always has a key.
            Me.Hash = If(String.IsNullOrEmpty(hash), Id.GetNextId(), hash)
            Me.MessageID = messageId
            ' Precedence is fileKey, then messageId, then Hash. For example, with fileKey empty
            ' and messageId "m1" the result is "m1"; with both empty it is the Hash just assigned.
            Me.SaveHash = If(String.IsNullOrEmpty(fileKey), If(String.IsNullOrEmpty(messageId), Me.Hash, messageId), fileKey)
            _sendMessage = sendMessage
            Me.SID = If(String.IsNullOrEmpty(sid), Id.GetNextId(), sid)
            _isRequestedFile = isRequestedFile
            _chatRoomKey = chatRoomKey
            Me.FileID = fileId
            _mail = mail
            Me.SessionID = sessionId
            Me.IsRetryFile = isRetryFile
            _isSecure = isSecure
            Me.UserOfflineFile = userOfflineFile
            Me.IsDownloadLogs = isDownloadLogs
            Me.IsServerDownFile = isServerDownFile
            _isFromFileTransfer = isFromFileTransfer
            Me.IsGroupFile = isGroupFile
            Me.IsForwardMessage = isForwardMessage
            _messageDate = messageDate
            Me.ParentKey = parentKey
            Me.FileDescription = fileDescription
            _isProfilePhoto = isProfilePhoto
            _resumeFrom = resumeFrom
            _isRoomProfilePhoto = isRoomProfilePhoto
            _isRemoteServer = isRemoteServer
            ' Registration happens before any offer is sent, so later lookups by Hash can find the
            ' transfer. An existing entry with the same Hash is replaced.
            Util.FileForms(Me.Hash) = Me
            ' When sendMessage is False, nothing is sent yet, and a caller has to call
            ' ThreadSendSiIq later.
            If sendMessage Then ThreadSendSiIq()
        End Sub

        ''' <summary>Takes an incoming file offer (an SI IQ); the finished file goes to the handler that fits its kind. Silent offers are accepted at once.</summary>
        Public Sub Init(iq As IQ, onUpdate As Action(Of String), onElement As Action(Of Element), onDownloadLogs As Action(Of String),
                        onOfflineFile As Action(Of String), onProfile As Action(Of String), onRoomProfile As Action(Of String))
            Dim si As SI = iq.SelectSingleElement(Of SI)()
            FType = FileType.Receive
            _from = iq.From
            _to = iq.To
            _offerId = iq.Id
            SID = si.GetAttribute("id")
            ' The two-argument If falls back only when the attribute is Nothing, so an empty
            ' attribute string stays empty instead of being replaced.
            Hash = If(iq.GetAttribute("hash"), Id.GetNextId())
            SaveHash = If(iq.GetAttribute("orghash"), Hash)
            MessageID = If(iq.GetAttribute("messageid"), String.Empty)
            FileDescription = If(iq.GetAttribute("fdescription"), String.Empty)
            ' Each flag below is set by the attribute's presence, not its value; SendSiIq writes
            ' "1" for each flag it sets.
            SilentMode = iq.HasAttribute("silent")
            IsChatRoom = iq.HasAttribute("chatroom")
            IsRetryFile = iq.HasAttribute("retryfile")
            IsDownloadFile = iq.HasAttribute("downloadfile")
            UserOfflineFile = iq.HasAttribute("userofflinefile")
            IsDownloadLogs = iq.HasAttribute("downloadlogs")
            ' If the size is missing or not a number, TryParse leaves 0; Download later replaces
            ' the value with the relay's length.
            Long.TryParse(si.File.GetAttribute("size"), _fileLength)
            Dim kinds = {"update", "downloadlogs", "offlinefile", "profile", "roomprofile"}
            Dim handlers = {onUpdate, onDownloadLogs, onOfflineFile, onProfile, onRoomProfile}
            ' kinds and handlers pair up by index. If several attributes are present, the later
            ' one wins: an offer with both "profile" and "roomprofile" goes to onRoomProfile.
            For i = 0 To kinds.Length - 1
                If iq.HasAttribute(kinds(i)) Then _onReceived = handlers(i)
            Next
            ' Files bound for a handler go to the temp folder, and plain chat files go under
            ' Settings.FilePath. CreateDirectory does nothing when the folder already exists.
            Dim folder = If(_onReceived Is Nothing, Path.Combine(Settings.FilePath, "Received Files"), Settings.TempPath)
            Directory.CreateDirectory(folder)
            ' Path.Combine returns its second argument alone when that argument is rooted, so a
            ' full path returned by CheckFilename passes through the outer Combine unchanged.
            FileName = Path.Combine(folder, OM.Common.Func.CheckFilename(Path.Combine(folder, SafeFileName(si.File.Name))))
            Util.FileForms(Hash) = Me
            ' Offers that are not silent wait here for Acceptfile or CancelReceivingFile.
            If SilentMode Then Acceptfile()
        End Sub

        ''' <summary>The offered name as a plain file name: no folders, no characters a file name can't have.</summary>
        Public Shared Function SafeFileName(name As String) As String
            ' Backslashes become slashes, so one LastIndexOf call finds the last folder separator
            ' of either kind; Nothing is treated as empty.
            name = If(name, String.Empty).Replace("\"c, "/"c)
            ' With no separator, LastIndexOf returns -1 and Substring(0) keeps the whole name;
            ' "a\b/c.txt" becomes "c.txt".
            name = name.Substring(name.LastIndexOf("/"c) + 1)
            ' Control characters below space and any of <>:"|? * are replaced with "_", so
            ' "a?b.txt" becomes "a_b.txt".
            name = New String(name.Select(Function(c) If(c < " "c OrElse "<>:""|?*".IndexOf(c) >= 0, "_"c, c)).ToArray())
            ' Trimming comes before removing leading dots, so " ..x.txt " becomes "x.txt", while
            ' ".." becomes empty and falls to the default below.
            name = name.Trim().TrimStart("."c)
            Return If(name = String.Empty, "file", name)
        End Function

        ''' <summary>Accepts a file offered while this client was not ready (late accept): the message names the transfer by its hash.</summary>
        Public Sub Init(m As Message)
            ' The lookup uses the "hash" attribute, or the message body when that attribute is
            ' absent. TryCast gives Nothing for an entry of another type, and then no accept
            ' happens.
            Dim ft = TryCast(Util.FileForms(If(m.GetAttribute("hash"), m.Body)), FileTransfer)
            If ft IsNot Nothing Then ft.Acceptfile()
        End Sub

        ''' <summary>Sends the file offer to the receiver (on a thread of its own); the answer comes back by the offer's id.</summary>
        Public Sub ThreadSendSiIq()
            ' A background thread does not keep the process alive at exit, and the caller is not
            ' blocked while the offer is built and sent.
            Dim t As New Threading.Thread(AddressOf SendSiIq) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub SendSiIq()
            Try
                Dim iq As New IQ With {.Type = IqType.set, .To = _to}
                iq.SetAttribute("hash", Hash)
                iq.SetAttribute("filekey", Hash)
                ' The receiver's Init uses Hash when "orghash" is absent, so leaving it out here
                ' still yields the same SaveHash on both sides.
                If SaveHash <> Hash Then iq.SetAttribute("orghash", SaveHash)
                ' A year of 1900 or earlier, including the default Date of year 1, counts as unset
                ' and is replaced by the current time. The value is sent in UTC with a trailing Z.
                iq.SetAttribute("dt", If(_messageDate.Year <= 1900, Date.Now, _messageDate).ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"))
                ' Attribute names sit at even indexes and their values at the following odd ones;
                ' attributes with an empty value are left out.
                Dim texts = {"messageid", MessageID, "fileid", FileID, "fdescription", FileDescription, "members", _groupMembers, "chatroomkey", _chatRoomKey}
                For i = 0 To texts.Length - 1 Step 2
                    If Not String.IsNullOrEmpty(texts(i + 1)) Then iq.SetAttribute(texts(i), texts(i + 1))
                Next
                ' Only flags that are True are written, each with the value "1"; the receiver
                ' tests only whether the attribute is present.
                Dim flags = {"silent", SilentMode, "chatroom", IsChatRoom, "retryfile", IsRetryFile, "downloadfile", _isRequestedFile, "downloadlogs", IsDownloadLogs, "profile", _isProfilePhoto, "roomprofile", _isRoomProfilePhoto}
                For i = 0 To flags.Length - 1 Step 2
                    If CBool(flags(i + 1)) Then iq.SetAttribute(CStr(flags(i)), "1")
                Next
                Dim si As New SI
                si.SetAttribute("id", SID)
                si.SetAttribute("profile", XmlNs.SI_FILE_TRANSFER)
                ' Only the bare file name is offered, never the local folder path.
                Dim f As New OM.Packet.protocol.advanced.File With {.Name = Path.GetFileName(FileName)}
                f.SetAttribute("size", _fileLength)
                si.AddChild(f)
                iq.AddChild(si)
                RaiseEvent FileSize(_fileLength)
                ' The timer starts before the send, so if no answer arrives within two minutes the
                ' transfer closes as TimeOut; OnOfferAnswer stops the timer.
                StartTimer(True)
                Settings.Client.IqGrabber.SendIq(iq, AddressOf OnOfferAnswer, Nothing)
            Catch ex As Exception
                ' Any exception while building or sending the offer ends the transfer as Failed.
                Fail(ex)
            End Try
        End Sub

        ' The receiver's answer to the offer: a result accepts (with "offline" the server keeps the file for the receiver), an error declines.
        Private Sub OnOfferAnswer(sender As Object, iq As IQ, data As Object)
            StopTimer()
            ' An answer that arrives after a timeout or cancel is dropped, because the transfer is
            ' already closed.
            If _closed Then Return
            If iq.Type = IqType.error Then
                ' Error code 404 means no receiving device was found; every other error, including
                ' the 406 sent by Decline, counts as a cancel.
                If iq.Error IsNot Nothing AndAlso iq.Error.Code = 404 Then NoDevicesFound = True Else Cancelled = True
                CloseFile(True)
                Return
            End If
            ' Once UserOfflineFile is True, it stays True; the answer can only turn it on.
            UserOfflineFile = UserOfflineFile OrElse iq.HasAttribute("offline")
            ' Upload runs on its own thread, so the IQ callback returns without waiting for the
            ' copy.
            Dim t As New Threading.Thread(AddressOf Upload) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>Takes the offered file: answers the offer and fetches the bytes from the server's relay.</summary>
        Public Sub Acceptfile()
            ' The check and the set happen under one lock, so a second accept, or an accept after
            ' close, does nothing.
            SyncLock Me
                If _accepted OrElse _closed Then Return
                _accepted = True
            End SyncLock
            ' Stops any accept timer that a caller started, so a timeout cannot close the transfer
            ' during the download.
            StopTimer()
            Try
                ' A result IQ carrying the offer's id is what the sender's OnOfferAnswer treats as
                ' acceptance.
                Settings.Client.Send(New IQ With {.Type = IqType.result, .Id = _offerId, .To = _from})
                Dim t As New Threading.Thread(AddressOf Download) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                Fail(ex)
            End Try
        End Sub

        ' One connection to the relay on the chat port: a "FILE PUT sid length" or "FILE GET sid" line, then the bytes.
        Private Function OpenRelay(command As String) As Net.Sockets.TcpClient
            ' The 30-second receive timeout applies to every read on this socket (ReadLine and
            ' Copy). A stalled relay raises an IOException, which the callers turn into Fail.
            Dim tcp As New Net.Sockets.TcpClient(Settings.Client.ServerIP, Settings.Client.ServerPort) With {.ReceiveTimeout = 30000}
            ' The command is ASCII and ends with a bare LF, which matches the way ReadLine splits
            ' the replies.
            Dim line = Text.Encoding.ASCII.GetBytes(command & vbLf)
            tcp.GetStream().Write(line, 0, line.Length)
            Return tcp
        End Function

        Private Sub Upload()
            Try
                ' FileShare.ReadWrite lets the file stay open elsewhere while it is sent. The
                ' length announced is the one taken in Init, and Copy sends at most that many
                ' bytes.
                Using tcp = OpenRelay(String.Format("FILE PUT {0} {1}", SID, _fileLength)), src As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim ns = tcp.GetStream()
                    Copy(src, ns, _fileLength)
                    ' After the bytes, the relay answers with one line; anything other than "OK"
                    ' marks the transfer Failed. The check is skipped after a cancel.
                    If Not _closed AndAlso ReadLine(ns) <> "OK" Then Failed = True
                End Using
            Catch ex As Exception
                ' Errors raised after the transfer was closed are not counted as failures, so a
                ' cancel stays Cancelled.
                If Not _closed Then Fail(ex)
            End Try
            ' Runs on every path. If Fail already closed the transfer, CloseFile returns at once.
            CloseFile(True)
        End Sub

        Private Sub Download()
            Try
                ' FileMode.Create truncates any file already at FileName.
                Using tcp = OpenRelay("FILE GET " & SID), dst As New FileStream(FileName, FileMode.Create, FileAccess.Write)
                    Dim ns = tcp.GetStream()
                    Dim length As Long
                    ' The relay's first line is the byte count. A non-number or a negative value
                    ' such as "-1" is treated as a missing file and ends in Fail.
                    If Not Long.TryParse(ReadLine(ns), length) OrElse length < 0 Then Throw New IOException("The server has no such file.")
                    _fileLength = length
                    RaiseEvent FileSize(length)
                    ' If the stream ends before length bytes have arrived, the transfer is marked
                    ' Failed, unless it was cancelled.
                    If Copy(ns, dst, length) < length AndAlso Not _closed Then Failed = True
                End Using
                ' This runs after Using has closed the FileStream, so the partial or cancelled
                ' file is no longer held open when it is deleted.
                If _closed OrElse Failed Then IO.File.Delete(FileName)
            Catch ex As Exception
                If Not _closed Then Fail(ex)
            End Try
            ' The outcome is captured before CloseFile. The handler then runs after FileCompleted
            ' has been raised, and receives the final path.
            Dim ok = Not _closed AndAlso Not Failed
            CloseFile(True)
            If ok AndAlso _onReceived IsNot Nothing Then _onReceived(FileName)
        End Sub

        ' Copies up to length bytes and reports progress in whole percents; stops when the transfer is closed. Returns the bytes copied.
        Private Function Copy(src As Stream, dst As Stream, length As Long) As Long
            ' buf(65535) allocates 65536 bytes, because VB array bounds are inclusive.
            Dim buf(65535) As Byte, done As Long, n As Integer
            ' With a zero length, the loop never runs and the percent division is never reached,
            ' so 100 is announced once here.
            If length = 0 Then PProgress = 100 : RaiseEvent FileProgress(100S)
            ' The closed flag is checked once per chunk, so a cancel stops the copy within one
            ' buffer.
            Do While done < length AndAlso Not _closed
                ' Each read asks for no more than the bytes still due, so nothing past length is
                ' taken from src.
                n = src.Read(buf, 0, CInt(Math.Min(buf.Length, length - done)))
                If n <= 0 Then Exit Do
                dst.Write(buf, 0, n)
                done += n
                ' Integer division gives the percent: with a length of 1,000,000 and 65,536 bytes
                ' done, the value is 6. Only a change in the value raises an event.
                Dim pct = CShort(done * 100 \ length)
                If pct <> PProgress Then
                    PProgress = pct
                    RaiseEvent FileProgress(pct)
                End If
            Loop
            dst.Flush()
            Return done
        End Function

        ''' <summary>
        ''' Reads one byte at a time up to LF, so no bytes after the line are consumed before Copy
        ''' reads them. The LF is dropped, a CR before it would stay in the result, each byte maps
        ''' to one character, and the end of the stream also ends the line.
        ''' </summary>
        Private Shared Function ReadLine(s As Stream) As String
            Dim sb As New Text.StringBuilder
            Dim b = s.ReadByte()
            Do While b >= 0 AndAlso b <> 10
                sb.Append(ChrW(b))
                b = s.ReadByte()
            Loop
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Logs the error, marks the transfer Failed and closes it; CloseFile then records the file
        ''' in FailedFileActions.FailedFiles.
        ''' </summary>
        Private Sub Fail(ex As Exception)
            OM.Common.Func.LogData(ex)
            Failed = True
            CloseFile(True)
        End Sub

        ''' <summary>A cancel from the peer (a bytestream IQ with this sid and "cancel") ends the transfer as cancelled.</summary>
        Public Sub OnIq(sender As Object, iq As IQ)
            ' An IQ without a query, or with a query that has no "cancel" attribute, is ignored.
            If iq.Query IsNot Nothing AndAlso iq.Query.HasAttribute("cancel") Then
                Cancelled = True
                CloseFile(True)
            End If
        End Sub

        ''' <summary>Writes the file message to the chat log ("offline" when it could not go out now).</summary>
        Public Sub SaveLog(status As String, uid As Short, createdTime As Date, isNewMessage As Boolean)
            Try
                ' Silent transfers and an empty log path write nothing.
                If SilentMode OrElse String.IsNullOrEmpty(Settings.OMLogPath) Then Return
                ' The peer is the other side: the receiver for sent files and the sender for
                ' received ones.
                Dim peer = If(FType = FileType.Send, _to, _from)
                Dim log As New OM.OMDB.DTO.UserLog With {.CreatedTime = createdTime.ToString("yyyy-MM-dd HH:mm:ss"), .Type = If(FType = FileType.Send, "S", "R"),
                    .MessageID = SaveHash, .Message = Path.GetFileName(FileName), .FileMode = If(FType = FileType.Send, "file sent", "file received"), .IsFile = True, .IsUnread = isNewMessage,
                    .FileName = Path.GetFileName(FileName), .FilePath = GetFullPath(), .FileSize = GetFileSize(), .FileDescription = FileDescription,
                    .FromName = DisplayName(_from), .ToName = DisplayName(_to), .IsServerDelivered = status <> "offline",
                    .IsChatRoom = IsChatRoom, .IsGroupChat = IsChatRoom OrElse IsGroupFile}
                ' Group and room rows are keyed by the peer's bare jid. One-to-one rows use uid
                ' when it is positive, otherwise the numeric user part of the jid; Val gives 0 for
                ' a user part that is not a number.
                If log.IsGroupChat Then log.GroupChatKey = peer.Bare Else log.UserID = If(uid > 0, uid, CLng(Val(peer.User)))
                Dim repo As New OM.OMDB.OMLogRepository(Settings.OMLogPath)
                ' The target table is chosen from createdTime through CTableName.
                repo.InsertUserLogTable(repo.CTableName(createdTime), log)
            Catch ex As Exception
                ' Logging failures are recorded and swallowed, so a failed log write never reaches
                ' the caller.
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        ' A user's display name for the log; the address when the user is not in the list.
        Private Shared Function DisplayName(j As Jid) As String
            If j Is Nothing Then Return String.Empty
            ' Val turns a user part that is not a number into 0, and that value is the one looked
            ' up.
            Dim u = OM.User.UserCollection.GetUser(CLng(Val(j.User)))
            Return If(u Is Nothing OrElse String.IsNullOrEmpty(u.Name), j.Bare, u.Name)
        End Function

        ''' <summary>
        ''' Before acceptance, the sender receives an error answer (Decline), which its
        ''' OnOfferAnswer records as Cancelled. After acceptance, a cancel bytestream is sent once
        ''' the local side has closed.
        ''' </summary>
        Public Sub CancelReceivingFile()
            Cancelled = True
            If Not _accepted Then Decline()
            CloseFile(True)
            If _accepted Then NotifyPeerCancel()
        End Sub

        ''' <summary>
        ''' The cancel notice is sent even when the offer has not been answered yet.
        ''' </summary>
        Public Sub CancelSendingFile()
            Cancelled = True
            CloseFile(True)
            NotifyPeerCancel()
        End Sub

        ' A declined offer is answered with an error to its id.
        Private Sub Decline()
            Dim answer As New IQ With {.Type = IqType.error, .Id = _offerId, .To = _from}
            Dim er As New Element("error")
            ' Code 406 is not the 404 that OnOfferAnswer looks for, so the sender records this as
            ' Cancelled.
            er.SetAttribute("code", 406)
            er.SetAttribute("type", "cancel")
            answer.AddChild(er)
            Settings.Client.Send(answer)
        End Sub

        Private Sub NotifyPeerCancel()
            Try
                Dim q As New ByteStream
                q.SetAttribute("sid", SID)
                q.SetAttribute("cancel", "1")
                ' The target is chosen from FType, so the notice always goes to the other side;
                ' there, OnIq sees the "cancel" attribute.
                Settings.Client.Send(New IQ With {.Type = IqType.set, .To = If(FType = FileType.Send, _to, _from), .Query = q})
            Catch ex As Exception
                ' The local transfer is already closed, so a failed notice is only logged.
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>Waits for the receiver to accept; with no answer in time the transfer ends as timed out.</summary>
        Public Sub StartTimer(isSender As Boolean)
            ' Any earlier timer is disposed first, so at most one timeout can be pending.
            StopTimer()
            ' Because the period is Infinite, the callback fires once, on a thread-pool thread. It
            ' sets TimeOut before closing, so FileCompleted handlers can see the reason.
            _timer = New Threading.Timer(Sub(state)
                                             TimeOut = True
                                             CloseFile(True)
                                         End Sub, Nothing, ACCEPT_TIMEOUT_MS, Threading.Timeout.Infinite)
        End Sub

        Private Sub StopTimer()
            If _timer IsNot Nothing Then
                _timer.Dispose()
                _timer = Nothing
            End If
        End Sub

        ''' <summary>Ends the transfer locally: stops the timer, leaves FileForms and, with raiseCompleted, tells the listeners.</summary>
        Public Sub CloseFile(raiseCompleted As Boolean)
            ' Only the first call gets past this check; later calls, from any thread, return at
            ' once without raising events.
            SyncLock Me
                If _closed Then Return
                _closed = True
            End SyncLock
            StopTimer()
            ' The entry is removed before FileCompleted, so handlers no longer find this transfer
            ' by its Hash.
            Util.FileForms.Remove(Hash)
            If Failed Then
                ' The shared dictionary is locked because transfers close on several threads; an
                ' earlier entry with the same Hash is overwritten.
                SyncLock FailedFileActions.FailedFiles
                    FailedFileActions.FailedFiles(Hash) = FileName
                End SyncLock
            End If
            If raiseCompleted Then RaiseEvent FileCompleted()
        End Sub

        Public Function GetFullPath() As String
            ' Send paths are used exactly as given. A relative received name is taken as relative
            ' to Settings.FilePath, so "x.txt" resolves to Settings.FilePath\x.txt.
            If FType = FileType.Send OrElse Path.IsPathRooted(FileName) Then Return FileName
            Return Path.Combine(Settings.FilePath, FileName)
        End Function

        ''' <summary>The file length in bytes, as text.</summary>
        Public Function GetFileSize() As String
            Return _fileLength.ToString()
        End Function

        Public Sub GetImageFileSize(ByRef width As Long, ByRef height As Long)
            ' Image.FromFile keeps the file locked until the image is disposed, and Using releases
            ' it as soon as the size has been read.
            Using img As Image = Image.FromFile(GetFullPath())
                width = img.Width
                height = img.Height
            End Using
        End Sub

        Public Sub OpenReceivedFile()
            ' Opens the file with the program the shell associates with it.
            Process.Start(GetFullPath())
        End Sub

        Public Sub ShowInFolder()
            Process.Start(Path.GetDirectoryName(GetFullPath()))
        End Sub

        Public Sub MoveReceivedFile()
            Dim source = GetFullPath()
            Using dlg As New SaveFileDialog With {.FileName = Path.GetFileName(source), .InitialDirectory = Path.GetDirectoryName(source)}
                ' Nothing happens when the dialog is cancelled or when the chosen path equals the
                ' current one, ignoring case.
                If dlg.ShowDialog() <> DialogResult.OK OrElse String.Equals(dlg.FileName, source, StringComparison.OrdinalIgnoreCase) Then Return
                ' File.Move does not overwrite, so the file the user agreed to replace is deleted
                ' first.
                If IO.File.Exists(dlg.FileName) Then IO.File.Delete(dlg.FileName)
                IO.File.Move(source, dlg.FileName)
                ' FileName is updated so that GetFullPath and later opens follow the file to its
                ' new place.
                FileName = dlg.FileName
            End Using
        End Sub
    End Class

End Namespace
