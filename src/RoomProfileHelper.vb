Imports OM
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.File
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Public Class RoomProfileHelper

    ''' <summary>
    ''' The list of rooms
    ''' </summary>
    Private Shared _rooms As New List(Of String)
    ''' <summary>
    ''' Snapshot of _rooms taken when the download request is sent. ClearProcessingRooms removes
    ''' only these keys, so rooms added after the request stay queued for the next request.
    ''' </summary>
    Private Shared _processingRooms() As String = {}


    ''' <summary>
    ''' Check if a room exists
    ''' </summary>
    Public Shared Function CheckRoomExists(ByVal roomKey As String) As Boolean
        ' If the lookup throws, the error is logged and the function falls through, returning the
        ' default False.
        Try
            Return _rooms.Contains(roomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveRoom(ByVal roomKey As String)
        Try
            _rooms.Remove(roomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearRooms()
        Try
            _rooms.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearProcessingRooms()
        Try
            ' Removes only the requested keys. For example, if _rooms is {A,B,C} and the snapshot
            ' is {A,B}, C is left. The snapshot is then reset to empty.
            _rooms.RemoveAll(Function(r) _processingRooms.Contains(r))
            _processingRooms = {}
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Add a room
    ''' </summary>
    Public Shared Sub AddRoom(ByVal roomKey As String)
        Try
            If Not (CheckRoomExists(roomKey)) Then
                _rooms.Add(roomKey)
            End If

            ' The download task is scheduled on every call, whether or not the key was new.
            ToDoIntervalTask.Add("DOWNLOADROOMPROFILE", AddressOf RequestDownloadRoomProfile, 5)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get all current rooms
    ''' </summary>
    Public Shared Function GetRooms() As String()
        ' ToArray returns a new array, so callers can loop over it while the list changes.
        Return _rooms.ToArray
    End Function

    Public Shared Sub SendProfileAsFile(ByVal roomKey As String, ByVal profilePath As String)
        Try
            ' Sends the file at profilePath to the JID built from roomKey.
            Call New FileTransfer().Init(CreateJID(roomKey), profilePath, "", True, "", False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", True, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessRoomProfile(ByVal m As Packet.protocol.client.Message)
        Try
            ' The message body is a photo file name relative to CHATROOM_PHOTO_PATH. The sender's
            ' bare JID is the room key.
            Dim roomKey As String = m.From.Bare
            Dim requestedData As String = m.Body
            Dim requestFileName As String = Path.Combine(CHATROOM_PHOTO_PATH, requestedData)
            ' Names that resolve outside the photo folder, such as "..\x", are ignored. If the
            ' photo is not already on disk, the room is queued for a download.
            If Not IsPathInFolder(CHATROOM_PHOTO_PATH, requestFileName) Then : Exit Sub : End If
            If Not IO.File.Exists(requestFileName) Then : Call AddRoom(roomKey) : End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and trims trailing separators from the base. It then
    ''' compares case-insensitively, requiring a separator after the base so "C:\p2\a" is not
    ''' treated as inside "C:\p". An empty folder means the current directory.
    ''' </summary>
    Private Shared Function IsPathInFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim full As String = Path.GetFullPath(filePath)
        Return full.Equals(baseFull, StringComparison.OrdinalIgnoreCase) OrElse full.StartsWith(baseFull & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Sub RequestDownloadRoomProfile()
        Try
            ' Builds a headline message whose body lists the requested rooms joined by commas, for
            ' example "r1,r2". The snapshot is stored before sending so ClearProcessingRooms later
            ' knows which rooms were asked for.
            Dim m As New Packet.protocol.client.Message
            m.Type = Packet.protocol.client.MessageType.Headline
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", MessageContentType.MODIFIED_FILE)
            m.SetAttribute("cmd", ContentModifiedOwnerCommand.UpdatePhotoKey)
            _processingRooms = GetRooms()
            m.Body = String.Join(",", _processingRooms)
            Call ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessDownloadProfile(ByVal downloadFile As String)
        Try
            ' Returning early here, or at the directory check below, leaves _processingRooms
            ' untouched.
            If Not IO.File.Exists(downloadFile) Then : Exit Sub : End If
            Dim fz As New FastZip

            ' Extracts into a sibling folder named after the archive, so C:\dl\p.zip goes to
            ' C:\dl\p. Existing files there are always overwritten.
            Dim dir As String = IO.Path.Combine(IO.Path.GetDirectoryName(downloadFile), Path.GetFileNameWithoutExtension(downloadFile))
            fz.ExtractZip(downloadFile, dir, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)
            If Not Directory.Exists(dir) Then : Exit Sub : End If
            Dim files() As IO.FileInfo = GetLogFiles(dir)
            If Not IsNothing(files) AndAlso files.Count > 0 Then
                Call ProcessFiles(files)
            End If
            ' Processes pending window messages before the archive and the extracted folder are
            ' deleted.
            Application.DoEvents()
            DeleteFile(downloadFile)
            Directory.Delete(dir, True)

            Call ClearProcessingRooms()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessFiles(ByVal allFiles() As FileInfo)
        Try

            ' Loads the database rows for every currently queued room key.
            Dim rooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms(GetRooms.ToArray)
            Dim tmp() As String
            Dim room As OM.OMDB.DTO.ChatRoom
            Dim photoKey As String
            Dim updatedRooms As New List(Of OM.OMDB.DTO.ChatRoom)
            For Each f As FileInfo In allFiles
                ' File names are expected as "<roomKey>@D@<photoKey>". The room is matched on
                ' either its current or its new key.
                tmp = Split(IO.Path.GetFileName(f.Name), "@D@")
                room = rooms.Where(Function(p) p.ChatRoomKey = tmp(0) OrElse p.NewChatRoomKey = tmp(0)).FirstOrDefault
                photoKey = tmp(1)

                ' When the stored photo key differs, the old photo files are removed.
                If room IsNot Nothing AndAlso Not photoKey.Equals(room.PhotoKey) Then : Call DeleteRoomPhoto(room.PhotoKey) : End If 'delete old photo logs
                DeleteRoomPhoto(photoKey)
                Dim profilePath As String = IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey)
                Dim smallphotopath As String = IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)

                ' File.Copy is called without overwrite, so it throws if profilePath exists. A
                ' failed copy or resize is logged and that file is skipped, leaving it out of
                ' updatedRooms.
                Try
                    IO.File.Copy(f.FullName, profilePath)
                    Call CheckProfileImageAndResize(profilePath)
                Catch ex As Exception
                    LogData(ex)
                    Continue For
                End Try

                ' Uses the key taken from the file name, which may be the NewChatRoomKey that
                ' matched.
                updatedRooms.Add(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = tmp(0), .PhotoKey = photoKey})

                Dim smallphoto As Image = SaveRoomSmallPhoto(photoKey)
                Call RaiseSetRoomPhoto(tmp(0), smallphoto, smallphotopath)
            Next

            ' All successful rooms are written to the database in one batch after the loop.
            If updatedRooms IsNot Nothing AndAlso updatedRooms.Count > 0 Then
                OMDB.UpdateChatRoomPhotoKeys(updatedRooms)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetLogFiles(ByVal logPath As String) As IO.FileInfo()
        Dim allFiles() As String = Directory.GetFiles(logPath, "*", SearchOption.TopDirectoryOnly)
        ' Files are ordered by name, descending.
        Return allFiles.Select(Function(f) New IO.FileInfo(f)).OrderByDescending(Function(f) f.Name).ToArray
    End Function

    Public Shared Function SaveRoomSmallPhoto(ByVal photoKey As String) As Image
        Try

            ' A null key becomes empty, so Path.Combine does not throw.
            If photoKey Is Nothing Then : photoKey = String.Empty : End If

            ' The built-in resource is returned when no full photo exists for the key.
            Dim img As Image = My.Resources.c_hash

            Dim profilePath As String = IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey)
            Dim smallphotopath As String = IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)

            If IO.File.Exists(profilePath) Then
                ' A 38x38 thumbnail is created only if missing, so later calls reuse it. On any
                ' exception the function returns Nothing.
                If Not IO.File.Exists(smallphotopath) Then : ImageHelper.Resize(profilePath, 38, 38, smallphotopath) : End If
                img = ImageFromFile(smallphotopath)
            End If

            Return img
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function ProfileExists(ByVal photoKey As String) As Boolean
        Try
            ' Checks the thumbnail folder, not the full-size photo. If the check throws, the error
            ' is logged and the function returns False.
            If Not String.IsNullOrEmpty(photoKey) AndAlso IO.File.Exists(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


End Class
