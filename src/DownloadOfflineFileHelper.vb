Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.File
Imports System.Drawing
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Common

''' <summary>
''' Installs files from a downloaded offline-file archive: it unpacks the zip, copies each file into
''' a receive folder, registers the chat or group, logs the transfer, records the new path, and
''' finally posts a view-files-log request.
''' </summary>
Public Class DownloadOfflineFileHelper
    ''' <summary>
    ''' The zip is unpacked into a sibling folder named after it, so C:\x\abc.zip becomes C:\x\abc.
    ''' The folder and the zip are deleted only when no file threw. RequestViewLog runs in Finally,
    ''' so it also runs after an early Return.
    ''' </summary>
    Public Shared Sub ProcessDownloadOfflineFile(ByVal downloadFile As String)
        Try
            If Not File.Exists(downloadFile) Then
                Return
            End If

            'Giải nén thư mục tải file
            Dim fz As New FastZip()
            Dim outfolder As String = Path.Combine(Path.GetDirectoryName(downloadFile), Path.GetFileNameWithoutExtension(downloadFile))
            ' The empty filters extract every entry, and files left by an earlier extraction of
            ' the same zip are overwritten.
            fz.ExtractZip(downloadFile, outfolder, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If Not Directory.Exists(outfolder) Then
                Return
            End If

            'tim danh sach tat ca cac file
            Dim obj As New DirectoryInfo(outfolder)
            ' Only top-level files are listed, so the metadata text files in the Info subfolder
            ' are read by GetOfflineFileInfo but never copied as received files.
            Dim allFiles As FileInfo() = obj.GetFiles("*.*")

            If allFiles.Length = 0 Then
                Return
            End If

            Dim hasFailed As Boolean = False
            For Each ff As FileInfo In allFiles
                ' A failure here only sets hasFailed and moves on, so the remaining files are
                ' still installed while the zip and folder are kept.
                Try
                    If Not File.Exists(ff.FullName) Then
                        Continue For
                    End If

                    Using fs As FileStream = ff.OpenRead
                        'xu ly tung file
                        'copy noi dung file Info vao Received Files
                        Dim parts As String() = Split(ff.Name, "@D@")
                        ' The metadata comes from Info\<name without extension>.txt beside the
                        ' extracted file. The result is Nothing when that file is absent or
                        ' malformed.
                        Dim info As OfflineFileInfo = GetOfflineFileInfo(ff.FullName)

                        If parts.Length > 1 Then
                            ' When the metadata or its custom folder is missing, or the folder
                            ' falls outside FILE_PATH, GetPath falls back to "Received Files"
                            ' under FILE_PATH.
                            Dim customFolder As String = GetPath(If(info Is Nothing, String.Empty, info.CustomFolder))
                            Dim recvFilename As String = Func.CheckFilename(Path.Combine(customFolder, parts(1)))
                            Dim saveFile As String = Path.Combine(customFolder, recvFilename)

                            ' A target name that leads outside the folder, for example one
                            ' containing "..\", is skipped without setting hasFailed.
                            If Not IsInsideFolder(customFolder, saveFile) Then
                                Continue For
                            End If

                            ' Copy does not overwrite, so an existing target throws. The Catch
                            ' then sets hasFailed, which keeps the zip and the folder.
                            File.Copy(ff.FullName, saveFile)
                            ' Without its info file the sender is unknown: the file is kept, with no log.
                            If info Is Nothing Then Continue For

                            ' The sender is rebuilt as "FromKey/FromResource", and Bare drops the
                            ' resource for the chat and group registries.
                            Dim fromJid As New Jid(String.Format("{0}/{1}", info.FromKey, info.FromResource))
                            Dim fromKey As String = fromJid.Bare

                            'Note: encKey will not be used
                            Dim d As Date = StringHelper.UTCFormatDate(info.CreatedTime).ToLocalTime
                            ' The original hash is recorded in the shared OFFLINE_FILE_LIST for
                            ' every file that has metadata.
                            Modcommon.OFFLINE_FILE_LIST.Add(info.OrginalHash)

                            ' The chat-room flag is checked before the "conference." test. A group
                            ' file gets the extra user-log entry only while CHATLOG_SAVE is off.
                            If info.IsChatRoom Then
                                NewMessageChatroomHelper.AddChatroom(fromKey)
                            ElseIf fromKey.ToString.Contains("conference.") Then
                                NewGroupChatHelper.AddGroup(fromKey)
                                If Not Modcommon.CHATLOG_SAVE Then
                                    'luu log vao svc
                                    ChatLogHelper.AddUserLog(ParseFileMessageIQ(fromJid, info.OrginalHash, recvFilename, d))
                                End If
                            End If

                            'luu đường dẫn file vào dictionary - Begin
                            If Not String.IsNullOrEmpty(info.MessageID) Then
                                ' The path mapping is stored only when the metadata carries a
                                ' message id. It keeps both the name from the archive and the name
                                ' actually saved.
                                Dim messageFileInfo As MessageFileInfo = New MessageFileInfo()
                                messageFileInfo.FilePath = customFolder
                                messageFileInfo.OldFilename = parts(1)
                                messageFileInfo.NewFilename = recvFilename
                                MessageFileCollection.Add(info.MessageID, messageFileInfo)
                            End If
                            'luu đường dẫn file vào dictionary - End

                            SaveLog(saveFile, fromJid, ExClient.Client().MyJid, fs.Length, info.IsSilentMode, info.IsChatRoom, info.OrginalHash, d, info.FileDescription, True)
                        End If
                    End Using
                Catch ex As Exception
                    hasFailed = True
                    Func.LogData(ex)
                End Try
            Next

            ' Cleanup happens only after a fully clean pass, so a partly failed download can be
            ' processed again later.
            If Not hasFailed Then
                'Xoá thư mục sau khi di chuyển file
                Directory.Delete(outfolder, True)

                'Xoá file download
                File.Delete(downloadFile)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            RequestViewLog()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a file-received entry to the group or the one-to-one file log. The default
    ''' createdTime of 1/1/1900 marks a missing time; any year up to 1900 is replaced with Now.
    ''' Errors are logged and never rethrown.
    ''' </summary>
    Private Shared Sub SaveLog(fullPath As String, fromJid As Jid, toJid As Jid, Optional fileLength As Long = 0, Optional isSilentMode As Boolean = False, Optional isChatRoom As Boolean = False, Optional saveHash As String = "", Optional createdTime As Date = #1/1/1900#, Optional fileDescription As String = "", Optional isUnread As Boolean = False)
        Try
            If isSilentMode Then
                Return
            End If

            Dim groupChatKey As String = String.Empty
            Dim groupChatName As String = String.Empty
            Dim msgType As String = 1 'file
            Dim message As String = "file received"
            Dim msgState As Boolean = True
            Dim isGroupChat As Boolean
            Dim refID As String
            Dim angleFriendServerUserId As Long
            Dim imageWidth As Long
            Dim imageHeight As Long
            ' The entry counts as a group log when either the sender or the recipient jid contains
            ' "conference.".
            If fromJid.ToString.Contains("conference.") OrElse toJid.ToString.Contains("conference.") Then
                '====== group chat
                isGroupChat = True

                ' When the conference is the sender, its bare jid is the key and the resource is
                ' the sender's name. In chat rooms that resource is mapped through
                ' Modcommon.UserID to a user, and the raw resource is used when no user is found.
                If fromJid.ToString.Contains("conference.") Then
                    groupChatKey = fromJid.BareJid.ToString
                    Dim lastName As String = fromJid.Resource
                    If isChatRoom Then
                        Dim user As UserInfo = Nothing
                        If lastName Is Nothing Then lastName = String.Empty
                        If Not String.IsNullOrEmpty(lastName) Then
                            user = UserServices.GetUser(Modcommon.UserID(lastName))
                        End If
                        groupChatName = If(user Is Nothing, lastName, user.Name)
                    Else
                        groupChatName = lastName
                    End If
                Else
                    ' When the conference is the recipient, the key comes from toJid and the
                    ' displayed name is the sender user's name.
                    groupChatKey = toJid.BareJid.ToString
                    groupChatName = UserServices.GetUser(fromJid.User).Name
                End If

            End If

            If Not isGroupChat Then
                ' The sender's user part is converted to Long. A non-numeric value throws, the
                ' Catch logs it, and nothing is saved.
                angleFriendServerUserId = fromJid.User
            End If
            'Neu la anh thi tim kich thuoc
            imageWidth = 0
            imageHeight = 0
            ' Width and height are read only for jpg, jpeg, gif, png and bmp files, and stay 0
            ' when the image cannot be opened.
            If IsValidImageExtension(fullPath) Then
                GetImageFileSize(fullPath, imageWidth, imageHeight)
            End If

            If createdTime.Year <= 1900 Then createdTime = Now

            If isGroupChat Then
                DBHelper.SaveGroupFileLog(createdTime, groupChatKey, msgType, groupChatName, _
                                          Path.GetFileName(fullPath), fullPath, fileLength, _
                                          message, saveHash, 1, isChatRoom, msgState, _
                                          imageWidth, imageHeight, refID, isUnread, fileDescription)
            Else
                ' Names fall back to empty strings when UserServices finds no user.
                Dim toUser As UserInfo = UserServices.GetUser(toJid.User)
                Dim toName As String = String.Empty
                If toUser IsNot Nothing Then
                    toName = toUser.Name
                End If
                Dim fromUser As UserInfo = UserServices.GetUser(fromJid.User)
                Dim fromName As String = String.Empty
                If fromUser IsNot Nothing Then
                    fromName = fromUser.Name
                End If
                DBHelper.SaveFileLog(createdTime, angleFriendServerUserId, msgType, toName, _
                                     fromName, _
                                     Path.GetFileName(fullPath), fullPath, fileLength, _
                                     message, saveHash, msgState, _
                                     imageWidth, imageHeight, isUnread, refID, fileDescription)
            End If
        Catch ex As Exception
            LogData("File Transfer-SaveLog", ex)
        End Try
    End Sub


    Private Shared Function GetOfflineFileInfo(ByVal fileName As String) As OfflineFileInfo
        Try
            Dim infoFile As String = Path.Combine(Path.GetDirectoryName(fileName), "Info", _
                                                  String.Format("{0}.txt", Path.GetFileNameWithoutExtension(fileName)))
            If Not File.Exists(infoFile) Then
                Return Nothing
            End If

            Dim fileContent As String = File.ReadAllText(infoFile)
            Dim infos As String() = Split(fileContent, "@D@")
            ' Text without any separator yields Nothing, just as a missing file does.
            If infos.Length = 1 Then
                Return Nothing
            End If

            Dim tmp As New OfflineFileInfo
            ' The metadata file's creation time, in ISO 8601 form, is the fallback timestamp when
            ' field 10 is absent.
            Dim createdDate As Date = File.GetCreationTime(infoFile)

            tmp.FromKey = infos(0)
            tmp.FromResource = infos(1)
            tmp.FromDisplayname = infos(2)
            tmp.IsSilentMode = CBool(infos(3))
            tmp.CustomFolder = infos(4)
            tmp.MessageID = infos(5)
            tmp.IsChatRoom = CBool(infos(6))
            tmp.EncKey = infos(7)
            tmp.CreatedTime = OM.Packet.util.Time.ISO_8601Date(createdDate)

            ' The optional fields are read by count: 9 fields add the hash, 10 add the retry flag,
            ' 11 replace the time and 12 add the description.
            If infos.Length > 8 Then
                tmp.OrginalHash = infos(8)
                If infos.Length > 9 Then
                    tmp.IsRetryFile = CBool(infos(9))
                End If
                If infos.Length > 10 Then
                    tmp.CreatedTime = infos(10)
                    If infos.Length > 11 Then
                        tmp.FileDescription = infos(11)
                    End If
                End If
            End If
            Return tmp
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The custom folder is resolved under FILE_PATH, so "Proj" gives FILE_PATH\Proj. A value that
    ''' escapes FILE_PATH, such as "..\x" or a rooted path outside it, falls back to
    ''' FILE_PATH\Received Files.
    ''' </summary>
    Private Shared Function GetPath(ByVal customFolder As String) As String
        Dim recvFolder As String = Path.Combine(Modcommon.FILE_PATH, "Received Files")
        If Not String.IsNullOrEmpty(customFolder) Then
            Dim candidate As String = Path.Combine(Modcommon.FILE_PATH, customFolder)
            If IsInsideFolder(Modcommon.FILE_PATH, candidate) Then
                recvFolder = candidate
            End If
        End If
        Return recvFolder
    End Function

    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        ' A separator is appended to the base so that "D:\Data2" does not match "D:\Data". This
        ' also means the base folder itself does not count as inside. An empty argument resolves
        ' to the current directory.
        Dim fullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder)) _
                                     .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullCandidate As String = Path.GetFullPath(If(String.IsNullOrEmpty(candidate), ".", candidate))
        ' Both paths are normalized by GetFullPath first, so ".." segments are resolved before
        ' this case-insensitive prefix test.
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Errors are swallowed, leaving width and height at the caller's values, which are 0 in
    ''' SaveLog.
    ''' </summary>
    Private Shared Sub GetImageFileSize(fullPath As String, ByRef width As Long, ByRef height As Long)
        Try
            Using img As Bitmap = New Bitmap(fullPath)
                width = img.Width
                height = img.Height
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function IsValidImageExtension(filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse Not Path.HasExtension(filePath) Then
                Return False
            End If

            ' The leading dot is stripped and the extension lowercased before comparison, so
            ' ".PNG" matches "png".
            Dim extension As String = Path.GetExtension(filePath).Substring(1).ToLower()
            Dim validExtensions As String() = New String() {"jpg", "jpeg", "gif", "png", "bmp"}
            Return validExtensions.Contains(extension)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds the receive-type user-log entry for a file in a group. The key is the bare conference
    ''' jid, the sender is its resource, the message id is the file hash and the text is the saved
    ''' file name.
    ''' </summary>
    Private Shared Function ParseFileMessageIQ(fJid As Jid, hash As String, fName As String, createdTime As Date) As UserLog
        Try
            Dim iq As New UserLog

            iq.Type = CsvLogMessageType.Receive
            iq.CreatedTime = createdTime
            iq.GroupChatKey = fJid.Bare
            iq.MessageID = hash
            iq.FromName = fJid.Resource
            iq.Message = fName
            iq.IsGroupChat = True
            iq.IsChatRoom = False
            iq.IsFile = True

            Return iq
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Shared Sub RequestViewLog()
        Try
            ' The message is addressed to the client's own jid with mt 5 and the ViewFilesLog
            ' command, and is passed to RaiseFinishedDownloadFile instead of being sent.
            Dim msg As New client.Message()
            msg.Type = OM.Packet.protocol.client.MessageType.Chat
            msg.To = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", CommandType.ViewFilesLog)

            RaiseFinishedDownloadFile(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class

''' <summary>
''' Holds one parsed metadata file. CreatedTime stays a string until ProcessDownloadOfflineFile
''' parses it with StringHelper.UTCFormatDate.
''' </summary>
Class OfflineFileInfo
    Public FromKey As String
    Public FromResource As String
    Public FromDisplayname As String
    Public IsSilentMode As Boolean
    Public CustomFolder As String
    Public MessageID As String
    Public SIID As String
    Public IsChatRoom As Boolean
    Public EncKey As String

    Public Filename As String
    Public CreatedTime As String

    Public OrginalHash As String
    Public IsRetryFile As Boolean
    Public FileDescription As String
End Class
