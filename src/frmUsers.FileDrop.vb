' Handles files dragged onto the two user grids and starts a transfer to the row under the cursor.
' The files come either from Windows Explorer or as a single path that an in-app drag stores in
' FILEDRAG_PATH. DragEnter and DragOver set the drop effect, scroll the grid near its edges and
' highlight the target row. DragDrop hit-tests the row and reads its first cell's Tag to choose a
' group chat room or a single user. Each file becomes a FileTransfer handed to a FileWorker, and
' FILE_BLOCK stops transfers before any is built.
Imports System.Text.RegularExpressions
Imports OM.Packet
Imports OM.File
Imports System.IO
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.User
Imports OM.Plugin
Imports OM.ChatCommands
Imports OM.Packet.protocol.client



Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "FILE DRAG AND DROP"
    'User Groups
    'FUNCTION FOR DROPPING FILE TO THE GROUP CHAT ON USER GRID
    Private Sub DropFileInChatRoom(ByVal chatroomid As Long, ByVal e As System.Windows.Forms.DragEventArgs, Optional ByVal fpath As String = "")
        Try
            If FILE_BLOCK Then Exit Sub 'EXIT IF FILE TRANSFER IS DISABLE

            'GROUP CHATROOM
            Dim Room = OMDB.GetChatRoom(chatroomid)
            If Room Is Nothing Then Exit Sub
            ' Runs before GetGroupChatForm, which looks up the form by the same room key.
            CreateChatRoomForm(Room, Nothing, False)

            Dim ChatForm As ChatMaster = Nothing

            ' With no FileDrop data the single path arrives in fpath from dgvUsers_DragDrop;
            ' unlike the Windows branch, this one has no directory check and no recent-tab update.
            If e.Data.GetData(DataFormats.FileDrop) Is Nothing Then 'txt file trasnfer
                ChatForm = ICHAT_TABS.GetGroupChatForm(Room.GetRoomKey)
                Dim ExtendsChatArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatForm, Room.GetRoomKey)

                Dim ObjFile As New FileTransfer()
                ' The sender Jid is the room key plus this client's display name as resource, e.g.
                ' room key room1 and name me give room1/me.
                Dim sjid As New Jid(String.Format("{0}/{1}", Room.GetRoomKey, Client().Displayname))
                ObjFile.Init(sjid, fpath, False, False, "", True, "", "", 1S, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, ExtendsChatArg.IsRemoteServer) 'INIT DATA
                Dim fileWorker As New FileWorker(ChatForm, ExtendsChatArg, ObjFile)
            Else
                Dim MyFiles() As String = e.Data.GetData(DataFormats.FileDrop) 'FILE DROP FROM WINDOWS   

                For Each f As String In MyFiles
                    ' Only an entry whose attributes include Directory is skipped; every other
                    ' dropped path gets its own FileWorker and recent-tab update.
                    If ((File.GetAttributes(f) And FileAttributes.Directory) <> FileAttributes.Directory) Then
                        ' The form and its ExtendsChatArgs are fetched again for each file, so
                        ' each FileWorker gets the current pair.
                        ChatForm = ICHAT_TABS.GetGroupChatForm(Room.GetRoomKey)
                        Dim ExtendsChatArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatForm, Room.GetRoomKey)

                        Dim ObjFile As New FileTransfer()
                        Dim sjid As New Jid(String.Format("{0}/{1}", Room.GetRoomKey, Client().Displayname))
                        ObjFile.Init(sjid, f, False, False, "", True, "", "", 1S, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, ExtendsChatArg.IsRemoteServer) 'INIT DATA
                        Dim fileWorker As New FileWorker(ChatForm, ExtendsChatArg, ObjFile)
                        ' Only the file name reaches the recent tab, e.g. C:\docs\a.txt shows as
                        ' a.txt.
                        ChangeRecentTabUserGrid(Room.GetRoomKey, True, Path.GetFileName(f), False, True, True, False, Client().Displayname)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvUsers.DragDrop, dgvFilterUsers.DragDrop
        Try
            ' Called with True on drop, while DragOver calls it with False.
            frmMain.DisableActiveTabBrowserControls(True)
            Dim ChatForm As ChatMaster
            Dim uindex As Short
            If e.Data.GetData(DataFormats.FileDrop) Is Nothing Then 'txt file trasnfer
                ' An in-app drag supplies its path through FILEDRAG_PATH; the path is copied and
                ' cleared before the row is resolved, so even if the lookup below fails the next
                ' drop does not send it again.
                If Not FILEDRAG_PATH.Equals("") Then
                    If Not FILE_BLOCK Then
                        Dim fpath = FILEDRAG_PATH
                        FILEDRAG_PATH = String.Empty
                        ' e.X and e.Y are screen coordinates, so they are converted to the
                        ' sender's client space before HitTest on whichever grid is visible.
                        Dim uPosition As Point = sender.PointToClient(New Point(e.X, e.Y))
                        If dgvUsers.Visible Then
                            uindex = dgvUsers.HitTest(uPosition.X, uPosition.Y).RowIndex
                        Else
                            uindex = dgvFilterUsers.HitTest(uPosition.X, uPosition.Y).RowIndex
                        End If
                        ' Column 0's TextAndImageCell names the target: Tag "CU" marks a chat room
                        ' row read through chatroomid, any other row a user read through UserId. A
                        ' drop below the last row gives RowIndex -1, the Item lookup raises, and
                        ' the Catch logs it.
                        If CType(sender.Item(0, uindex), TextAndImageCell).Tag = "CU" Then
                            DropFileInChatRoom(CType(sender.Item(0, uindex), TextAndImageCell).chatroomid, e, fpath) 'GROUP 
                        Else
                            Dim lu = UserCollection.GetUser(CType(sender.Item(0, uindex), TextAndImageCell).UserId)
                            If lu Is Nothing Then Exit Sub
                            ' Dropping on one's own row does nothing on this in-app path.
                            If lu.UserId <> Client.UserId Then
                                DragFiletoUserlist(lu, fpath)
                            End If
                        End If
                    End If
                End If
            Else
                Dim uPosition As Point = sender.PointToClient(New Point(e.X, e.Y))
                If dgvUsers.Visible Then
                    uindex = dgvUsers.HitTest(uPosition.X, uPosition.Y).RowIndex
                Else
                    uindex = dgvFilterUsers.HitTest(uPosition.X, uPosition.Y).RowIndex
                End If
                If CType(sender.Item(0, uindex), TextAndImageCell).Tag = "CU" Then
                    ' Group rows rely on the FILE_BLOCK check inside DropFileInChatRoom; user rows
                    ' check it just below.
                    DropFileInChatRoom(CType(sender.Item(0, uindex), TextAndImageCell).chatroomid, e) 'GROUP 
                Else
                    Dim lu = UserCollection.GetUser(CType(sender.Item(0, uindex), TextAndImageCell).UserId)
                    If lu Is Nothing Then Exit Sub

                    If Not FILE_BLOCK Then 'ONLINECHAT
                        Dim MyFiles() As String = e.Data.GetData(DataFormats.FileDrop) 'FILE DROP FROM WINDOWS
                        For Each f As String In MyFiles
                            If ((File.GetAttributes(f) And FileAttributes.Directory) <> FileAttributes.Directory) Then
                                ' With no chat form for the user, one is opened and the secure
                                ' argument is False; otherwise the open form is reused, its
                                ' IsSecureChat result fills the same argument and the window is
                                ' made active.
                                If Not ICHAT_TABS.IsChatFormExsits(lu.Key) Then 'CREATE NEW 
                                    ChatForm = ICHAT_TABS.OpenChatWindow(lu, CType(Nothing, OM.Packet.protocol.client.Message), True)

                                    Dim ExtendsChatArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatForm, lu.Key)

                                    Dim ObjFile As New FileTransfer()
                                    ObjFile.Init(lu.JKey, f, "", False, "", False, "", "", 1S, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False) 'INIT DATA

                                    Dim fileWorker As New FileWorker(ChatForm, ExtendsChatArg, ObjFile)
                                Else 'ICHAT TABS
                                    ChatForm = ICHAT_TABS.GetChatForm(lu.Key)

                                    Dim ExtendsChatArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatForm, lu.Key)

                                    Dim ObjFile As New FileTransfer()
                                    ObjFile.Init(lu.JKey, f, "", False, "", False, "", "", 1S, "", False, "", False, "", "", "", "", False, ChatForm.IsSecureChat(ExtendsChatArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False) 'INIT DATA

                                    Dim fileWorker As New FileWorker(ChatForm, ExtendsChatArg, ObjFile)
                                    SetActiveChatWindow(lu.Key, False)
                                End If
                                ' Runs once per non-directory file, whichever branch built the
                                ' transfer.
                                ChangeRecentTabUserGrid(lu.Key, True, System.IO.Path.GetFileName(f), False, False, True, False, Client.Displayname)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvUsers.DragEnter, dgvFilterUsers.DragEnter
        Try
            ' File drops get Copy and text drags Move. Any other data keeps its effect unchanged here.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then ' check for the file drop type
                e.Effect = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub dgvUsers_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvUsers.DragOver, dgvFilterUsers.DragOver
        Try
            frmMain.DisableActiveTabBrowserControls(False)
            Dim gridview As DataGridView
            ' Both grids share this handler, so the sender's name picks the grid used for
            ' scrolling and hit tests.
            If sender.name.Equals(dgvUsers.Name) Then
                gridview = dgvUsers
            Else
                gridview = dgvFilterUsers
            End If
            ' Scrolls one row per DragOver event: up when the cursor is within 40 pixels of the
            ' grid's top edge, down within 10 of its bottom. For a grid spanning screen Y 200 to
            ' 600 it scrolls up at 240 or less and down at 590 or more. Setting
            ' FirstDisplayedScrollingRowIndex before the first row or past the last one raises,
            ' and this inner Try swallows that.
            Try
                'SCROLL UP DOWN WHILE DRAG
                If e.Y <= (PointToScreen(New Point(gridview.Location.X, gridview.Location.Y)).Y + 40) Then
                    gridview.FirstDisplayedScrollingRowIndex -= 1
                End If
                If e.Y >= (PointToScreen(New Point(gridview.Location.X + gridview.Width, gridview.Location.Y + gridview.Height)).Y - 10) Then
                    gridview.FirstDisplayedScrollingRowIndex += 1
                End If
            Catch ex As Exception
            End Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then ' check for the file drop type
                Dim uPosition As Point = sender.PointToClient(New Point(e.X, e.Y))
                Dim s As Short = gridview.HitTest(uPosition.X, uPosition.Y).RowIndex
                ' Over no row the handler exits before setting the effect, so e.Effect keeps
                ' whatever value it already had.
                If s = -1 Then Exit Sub
                e.Effect = DragDropEffects.Copy
                ' Selecting the row's first cell marks the drop target, and Refresh repaints the
                ' grid at once.
                sender(0, s).Selected = True
                sender.Refresh()
            ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region
End Class
