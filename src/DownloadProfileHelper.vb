Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Windows.Forms
Imports OM.OMDB.DTO
Imports OM.Common

''' <summary>
''' Queues user ids whose profile photos are needed, asks the server for them, and installs the
''' photos from the downloaded zip into PROFILE_PATH and the photo table.
''' </summary>
Public Class DownloadProfileHelper

    ''' <summary>
    ''' Shared pending-id list; AddUser keeps each id in it once.
    ''' </summary>
    Private Shared _users As List(Of Long) = New List(Of Long)

    Public Shared Function CheckUserExists(ByVal uID As Long) As Boolean
        Try
            Return _users.Contains(uID)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Public Shared Sub RemoveUser(ByVal uID As Long)
        Try
            _users.Remove(uID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearUsers()
        Try
            _users.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every call registers the "DOWNLOADUSERPROFILE" task with RequestDownloadUserProfile, even
    ''' when the id is already queued.
    ''' </summary>
    Public Shared Sub AddUser(ByVal uID As Long)
        Try
            If Not CheckUserExists(uID) Then
                _users.Add(uID)
            End If

            ToDoIntervalTask.Add("DOWNLOADUSERPROFILE", AddressOf RequestDownloadUserProfile, 5)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetUsers() As Long()
        Return _users.ToArray
    End Function

    ''' <summary>
    ''' Sends mt 5, cmd 102 with the pending ids joined by commas, for example "12,45". An empty
    ''' list gives an empty body.
    ''' </summary>
    Public Shared Sub RequestDownloadUserProfile()
        Try
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.Chat
            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 102)
            msg.Body = String.Join(",", GetUsers())

            ExClient.Client().Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the zip into a sibling folder, installs every top-level file, and then deletes the
    ''' zip and the folder whatever happened to the individual files. DoEvents lets the UI handle
    ''' pending messages before that cleanup.
    ''' </summary>
    Public Shared Sub ProcessDownloadProfile(ByVal downloadFile As String)
        Try
            If Not File.Exists(downloadFile) Then
                Return
            End If

            Dim fz As New FastZip()
            Dim outfolder As String = Path.Combine(Path.GetDirectoryName(downloadFile), Path.GetFileNameWithoutExtension(downloadFile))
            fz.ExtractZip(downloadFile, outfolder, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If Not Directory.Exists(outfolder) Then
                Return
            End If

            Dim allFiles As FileInfo() = GetLogFiles(outfolder)
            If allFiles IsNot Nothing AndAlso allFiles.Count > 0 Then
                ProcessFiles(allFiles)
            End If

            Application.DoEvents()

            'remove file download
            Func.DeleteFile(downloadFile)

            'Xoá thư mục sau khi di chuyển file
            Directory.Delete(outfolder, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' File names are read as "&lt;uid&gt;_&lt;key&gt;.&lt;ext&gt;", so "1234_abc.jpg" gives uid
    ''' 1234 and fallback key abc. Stored photos for all pending ids are fetched once before the
    ''' loop.
    ''' </summary>
    Private Shared Sub ProcessFiles(ByVal allFiles As FileInfo())
        Try
            Dim uid As Long
            Dim currentPhoto As Photo
            Dim pk As String
            Dim fileParts As String()
            Dim u As LUser
            Dim savedPhotos As New List(Of Photo)

            Dim oldPhotos As Photo() = Modcommon.OMDB.GetPhotos(GetUsers())
            For Each tmpFile As FileInfo In allFiles
                fileParts = Split(Path.GetFileNameWithoutExtension(tmpFile.Name), "_")

                '... tim du lieu
                Long.TryParse(fileParts(0), uid)
                ' TryParse sets uid to 0 when the first part is not a number, so such files are
                ' skipped.
                If uid = 0 Then Continue For

                u = UserCollection.GetUser(uid)
                currentPhoto = (From tmp As Photo In oldPhotos
                                Where tmp.ServerUserID = uid).FirstOrDefault

                'xoa file anh cu
                If currentPhoto Is Nothing Then
                    If u IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.PhotoKey) Then
                        pk = u.PhotoKey
                    Else
                        pk = fileParts(1)
                    End If
                Else
                    pk = currentPhoto.PhotoKey
                    ' A stored key that differs from the user's key is deleted as stale, and the
                    ' user's key is used instead.
                    If u IsNot Nothing AndAlso Not pk.Equals(u.PhotoKey) Then
                        'doi ten
                        Actions.DeleteUserPhoto(pk)
                        pk = u.PhotoKey
                    End If
                End If

                'Delete old key/image files
                Actions.DeleteUserPhoto(pk)

                'Hien thi photo len popup

                Dim s As String = System.IO.Path.Combine(Modcommon.PROFILE_PATH, pk)
                ' A copy or resize failure skips only this file, and its image is then not raised.
                Try
                    System.IO.File.Copy(tmpFile.FullName, s)
                    'bo sung resize file profile nho hon 100kb
                    Modcommon.CheckProfileImageAndResize(s)
                Catch ex As Exception
                    LogData(ex)
                    Continue For
                End Try

                ' Only users present in UserCollection get a photo record, but the image is still
                ' copied and raised for the others.
                If u IsNot Nothing Then
                    savedPhotos.Add(Actions.GetDTOPhoto(u, u.UserId, u.PhotoKey, ""))
                End If

                Dim pImage As Image = Modcommon.GetUserPhotofromkey(pk, uid)
                RaiseSetUserPhoto(uid, pImage)
            Next

            ' All collected records are written in one batch after the loop.
            If savedPhotos IsNot Nothing AndAlso savedPhotos.Count > 0 Then
                Modcommon.OMDB.AddPhotos(savedPhotos)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetLogFiles(ByVal logPath As String) As FileInfo()
        ' Only top-level files are returned, sorted by name as text in descending order, so
        ' "9_x.jpg" comes before "12_y.jpg".
        Dim allFiles As String() = System.IO.Directory.GetFiles(logPath, "*", IO.SearchOption.TopDirectoryOnly)
        Return allFiles.Select(Function(f As String) New IO.FileInfo(f)) _
                        .OrderByDescending(Function(f As FileInfo) f.Name).ToArray
    End Function

End Class
