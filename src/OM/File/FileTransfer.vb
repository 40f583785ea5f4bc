' OM.File.FileTransfer: one file sent or received in a chat; its values, local file actions and progress events.
Imports System.Diagnostics
Imports System.IO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Namespace Global.OM.File

    Public Class FileTransfer
        Private Const ACCEPT_TIMEOUT_MS As Integer = 120000
        Private _timer As Threading.Timer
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

        Public Event FileCompleted()
        Public Event FileProgress(progress As Short)
        Public Event FileStatus(status As String)
        Public Event FileSize(size As Long)

        ' Peer addresses and file length, named as the callers use them.
        Public _from As Jid
        Public _to As Jid
        Public _fileLength As Long

        Public Property FType As FileType
        Public Property Hash As String = String.Empty
        Public Property SaveHash As String = String.Empty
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
        Public Property PProgress As Short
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
            If Settings.Client IsNot Nothing Then _from = Settings.Client.MyJid
            FileName = filePath
            If Not String.IsNullOrEmpty(filePath) AndAlso IO.File.Exists(filePath) Then _fileLength = New FileInfo(filePath).Length
            _format = format
            _mode = mode
            Me.SilentMode = silentMode
            Me.IsChatRoom = isChatRoom
            _groupMembers = groupMembers
            _groupKey = groupKey
            Me.Hash = If(String.IsNullOrEmpty(hash), Id.GetNextId(), hash)
            Me.MessageID = messageId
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
            Util.FileForms(Me.Hash) = Me
            If sendMessage Then ThreadSendSiIq()
        End Sub

        ''' <summary>Takes an incoming file offer; the finished file goes to the handler that fits its kind.</summary>
        Public Sub Init(iq As IQ, onUpdate As Action(Of String), onElement As Action(Of Element), onDownloadLogs As Action(Of String),
                        onOfflineFile As Action(Of String), onProfile As Action(Of String), onRoomProfile As Action(Of String))
            ' Reading the offer and the receive exchange belong to the file transfer protocol work.
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Accepts a file offered while this client was not ready (late accept).</summary>
        Public Sub Init(m As Message)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Sends the file offer to the receiver.</summary>
        Public Sub ThreadSendSiIq()
            Throw New NotImplementedException()
        End Sub

        Public Sub Acceptfile()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Handles an answer of the peer about this transfer (bytestream details).</summary>
        Public Sub OnIq(sender As Object, iq As IQ)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Writes the file message to the chat log.</summary>
        Public Sub SaveLog(status As String, uid As Short, createdTime As Date, isNewMessage As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub CancelReceivingFile()
            Cancelled = True
            CloseFile(True)
            NotifyPeerCancel()
        End Sub

        Public Sub CancelSendingFile()
            Cancelled = True
            CloseFile(True)
            NotifyPeerCancel()
        End Sub

        Private Sub NotifyPeerCancel()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Waits for the receiver to accept; with no answer in time the transfer ends as timed out.</summary>
        Public Sub StartTimer(isSender As Boolean)
            StopTimer()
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
            SyncLock Me
                If _closed Then Return
                _closed = True
            End SyncLock
            StopTimer()
            Util.FileForms.Remove(Hash)
            If Failed Then
                SyncLock FailedFileActions.FailedFiles
                    FailedFileActions.FailedFiles(Hash) = FileName
                End SyncLock
            End If
            If raiseCompleted Then RaiseEvent FileCompleted()
        End Sub

        Public Function GetFullPath() As String
            If FType = FileType.Send OrElse Path.IsPathRooted(FileName) Then Return FileName
            Return Path.Combine(Settings.FilePath, FileName)
        End Function

        ''' <summary>The file length in bytes, as text.</summary>
        Public Function GetFileSize() As String
            Return _fileLength.ToString()
        End Function

        Public Sub GetImageFileSize(ByRef width As Long, ByRef height As Long)
            Using img As Image = Image.FromFile(GetFullPath())
                width = img.Width
                height = img.Height
            End Using
        End Sub

        Public Sub OpenReceivedFile()
            Process.Start(GetFullPath())
        End Sub

        Public Sub ShowInFolder()
            Process.Start(Path.GetDirectoryName(GetFullPath()))
        End Sub

        Public Sub MoveReceivedFile()
            Dim source = GetFullPath()
            Using dlg As New SaveFileDialog With {.FileName = Path.GetFileName(source), .InitialDirectory = Path.GetDirectoryName(source)}
                If dlg.ShowDialog() <> DialogResult.OK OrElse String.Equals(dlg.FileName, source, StringComparison.OrdinalIgnoreCase) Then Return
                If IO.File.Exists(dlg.FileName) Then IO.File.Delete(dlg.FileName)
                IO.File.Move(source, dlg.FileName)
                FileName = dlg.FileName
            End Using
        End Sub
    End Class

End Namespace
