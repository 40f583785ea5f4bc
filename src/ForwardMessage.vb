Imports OM.Common
Imports System.Text

Public Class ForwardMessage
    ''' <summary>
    ''' The open user-selection dialog, or Nothing. mnuSelectUsers_Click creates it on demand, and
    ''' OnSelectedUsersClose disposes it and resets it, so the next click builds a fresh dialog.
    ''' </summary>
    Dim _fSelectUsers As SelectedUsersMaster
    ''' <summary>
    ''' User id set by Init. Load removes it from recipient search only when it is above 0, it is
    ''' passed to the newer selection dialog, and AddUserToCollection never adds it as a recipient.
    ''' </summary>
    Private Property _filterUser As Long
    ''' <summary>
    ''' Stored by Init and copied unchanged into the reply JSON body and into FileTransfer.Init.
    ''' </summary>
    Private Property _parentHash As String
    ''' <summary>
    ''' Init does not set this, so callers assign it directly. It is read only when the reply body
    ''' is built in picSend_Click.
    ''' </summary>
    Property ParentKey As String
    ''' <summary>
    ''' Init writes this through the hidden backing field _ishtml, which VB provides for
    ''' auto-implemented properties. The value goes into the reply body.
    ''' </summary>
    Property ishtml As Boolean = False
    Property msgid As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetBGColor()
        ' The form and all of its controls are double buffered, and the listed controls get the
        ' same treatment explicitly. Together with the SetStyle flags below, the whole form paints
        ' off-screen in WM_PAINT to avoid flicker.
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)

        Moddoublebuffer.DoubleBuffered(parentMessageCtrl)
        Moddoublebuffer.DoubleBuffered(pnlTitlebar)
        Moddoublebuffer.DoubleBuffered(lblClose)
        Moddoublebuffer.DoubleBuffered(lblMax)
        Moddoublebuffer.DoubleBuffered(lblMin)
        Moddoublebuffer.DoubleBuffered(txtMessage)
        Moddoublebuffer.DoubleBuffered(ToUserBox)

        ' Uses the same CanShowDepartments check that hides the Departments and All Users menu
        ' entries in lblTo_MouseDown, so search results and menus agree.
        ToUserBox.ShowGroupInSearch = CanShowDepartments()

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' The designer texts are already English, so translation runs only for other
            ' languages.
            If OM_LANGUAGE.Equals("English") Then Return
            lblTitle.Text = ChangeLanguageForText("Forward Message")
            mnuSelectUsers.Text = ChangeLanguageForText("Selected Users") & "..."
            lblTo.Text = ChangeLanguageForText("To") & ":"
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuToGroup.Text = ChangeLanguageForText("Departments")
            mnuAllusers.Text = ChangeLanguageForText("All Users")
            ToolTip1.SetToolTip(picSend, ChangeLanguageForText("Send"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ForwardMessage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            SetTemplateColor()
            ChangeLanguage()
            ' Relies on Init having run before the form loads. Otherwise _filterUser is still 0
            ' and no user is filtered.
            If _filterUser > 0 Then
                ToUserBox.AddFilterUser(_filterUser)
                ToUserBox.RefilterUser()
            End If

            ' The label is owner-drawn: lblTo_Paint draws "To:" itself, so the Text is cleared to
            ' avoid drawing it twice. An empty Tag means no button image is drawn.
            ToUserBox.ParentXLocation = lblTitle.Height
            ToUserBox.SetFocus()
            lblTo.Tag = String.Empty
            lblTo.Text = String.Empty

            ToDoIntervalTask.Add("FORWARD_CUSTOM_GROUP", AddressOf LoadCustomGroupsMenu, 1)
            Me.parentMessageCtrl.SetColor(ICHAT_DESIGN.GetForwardMessageColor(True))
            CheckSendBoxRTL()
            ' Subscribes to the shared theme event. RemoveHandlers undoes this in FormClosed, so a
            ' closed form is not called back.
            AddHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub Init(ByVal displayName As String, ByVal message As String, ByVal messageDate As String, Optional ByVal isFile As Boolean = False, Optional ByVal filterUser As Long = 0, Optional ByVal parentHash As String = "", Optional ByVal isHtml As Boolean = False, Optional ByVal messageid As String = "")
        Try
            parentMessageCtrl.lblName.Text = displayName
            parentMessageCtrl.lblMessage.Text = message
            parentMessageCtrl.MessageDate = messageDate
            _filterUser = filterUser
            _parentHash = parentHash
            msgid = messageid
            _ishtml = isHtml
            ' For files, the message string also goes to AssignFile. picSend_Click later reads
            ' IsFile and FileFullPath back from parentMessageCtrl.
            If isFile Then
                parentMessageCtrl.AssignFile(message)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblTo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblTo.Paint
        Using f As New Font(lblTo.Font.Name, lblTo.Font.Size, FontStyle.Regular)
            ' The Tag holds the mouse state set by the handlers below: "MD" draws btn_sel2 and
            ' "MH" draws btn_unsel2. "ML" or an empty Tag draws only the text. The image is inset
            ' from the clip rectangle; for a 40x30 clip at (0,0) it is drawn at (2,3) with a size
            ' of 32x24.
            Select Case lblTo.Tag
                Case "MD"
                    e.Graphics.DrawImage(My.Resources.btn_sel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 8, e.ClipRectangle.Height - 6))
                Case "MH"
                    e.Graphics.DrawImage(My.Resources.btn_unsel2, New Rectangle(e.ClipRectangle.X + 2, e.ClipRectangle.Y + 3, e.ClipRectangle.Width - 8, e.ClipRectangle.Height - 6))
            End Select
            TextRenderer.DrawText(e.Graphics, ChangeLanguageForText("To") & ":", f, New Point(0, 2), lblTo.ForeColor)
        End Using
    End Sub

    Private Sub lblTo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTo.MouseDown
        Try
            lblTo.Tag = "MD"
            lblTo.Refresh()
            ' Once the single "All Users" box is present, the group menus are disabled because
            ' that box already covers everyone.
            If ToUserBox.CheckSelectedUserExists("All Users") Then
                mnuChatGroups.Enabled = False
                mnuToGroup.Enabled = False
            Else
                mnuChatGroups.Enabled = True
                mnuToGroup.Enabled = True
            End If
            ' The two entries are only ever hidden here, never shown again, so the hidden state
            ' lasts for the life of the form.
            If Not CanShowDepartments() Then
                mnuAllusers.Visible = False
                mnuToGroup.Visible = False
            End If
            mnuMail.Show(lblTo, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblTo_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTo.MouseHover
        lblTo.Tag = "MH"
        lblTo.Refresh()
    End Sub

    Private Sub lblTo_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTo.MouseLeave
        lblTo.Tag = "ML"
        lblTo.Refresh()
    End Sub

    Private Sub mnuAllusers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAllusers.Click
        Try
            ' "All Users" replaces every existing recipient with one box. picSend_Click recognises
            ' that box by its trimmed, lower-cased name.
            If ToUserBox.CheckSelectedUserExists("All Users") Then Exit Sub
            ToUserBox.ClearUsers()
            ToUserBox.RemoveAllUserBoxes()
            ToUserBox.AddUserBox("All Users", "", False, False, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSelectUsers.Click
        Try
            ' Only one dialog exists at a time. A second click just shows the existing dialog and
            ' brings it to the front. The currently selected display names pre-fill either dialog
            ' type, and frmMain.IsMaxUsers decides which type is built.
            If _fSelectUsers Is Nothing Then
                If frmMain.IsMaxUsers() Then
                    _fSelectUsers = New frmSelectUsersNew(ToUserBox.GetSelectedDisplaynames, SORT_VIEW, _filterUser, DISPLAY_MOBILE_STATUS_ONLINE, False)
                Else
                    _fSelectUsers = New frmSelectUsers(ToUserBox.GetSelectedDisplaynames, frmMain.GetSortType, DISPLAY_MOBILE_STATUS_ONLINE, False, False)
                End If
                AddHandler _fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                AddHandler _fSelectUsers.OnClose, AddressOf OnSelectedUsersClose
                _fSelectUsers.Show()
            Else
                _fSelectUsers.Show()
                _fSelectUsers.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadCustomGroupsMenu()
        If Me.IsDisposed Then Return
        Try
            ' Each menu is built in its own Try block, so a failure while loading departments
            ' still leaves the custom-group menu filled.
            mnuToGroup.DropDownItems.Clear()
            Dim groups = GroupCollection.GetUserGroupsOnly
            If groups IsNot Nothing Then
                ' Only departments with at least one user are listed, sorted by name. An item
                ' reads, for example, "Sales (5)" and has the Name "Sales". MyMenuItems_Click adds
                ' the box using the Text, count included, and picSend_Click passes that box name
                ' through ConvertToGroupName before matching users.
                Dim tsiGroups = (From g In groups
                                Where g.UsersCount > 0
                                Order By g.Groupname
                                Select New ToolStripMenuItem(g.Groupname & " (" & g.UsersCount & ")", Nothing, AddressOf MyMenuItems_Click, g.Groupname)).ToArray

                mnuToGroup.DropDownItems.AddRange(tsiGroups)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Try
            mnuChatGroups.DropDownItems.Clear()
            Dim cgs As List(Of OM.OMDB.DTO.CustomGroup) = OMDB.GetCustomGroups
            ' With no custom groups, a disabled "None" placeholder is shown instead.
            ' CustomGroup_click also ignores it.
            If cgs Is Nothing OrElse cgs.Count = 0 Then
                Dim mt = New ToolStripMenuItem
                mt.Name = "None"
                mt.Text = "None"
                mt.Tag = "None"
                mt.Enabled = False
                mnuChatGroups.DropDownItems.Add(mt)
                AddHandler mt.Click, AddressOf CustomGroup_click
            End If
            If cgs IsNot Nothing Then
                Dim users = OMDB.GetCustomGroupUsers
                Dim fUsers As List(Of OM.OMDB.DTO.CustomGroupUser)
                Dim tmp As New List(Of String)
                Dim count As Int16
                ' For each custom group, every member contributes its GroupName when one is set,
                ' or its ServerUserID otherwise. The entries are joined with "|" into the item's
                ' Tag. For example, user 12 plus department "Sales" gives the Tag "12|Sales" and
                ' the text "Team (2)".
                For Each cg In cgs
                    fUsers = (From u In users
                             Where u.CustomGroupID = cg.CustomGroupID).ToList

                    tmp.Clear()
                    count = 0

                    If fUsers IsNot Nothing Then
                        tmp = (From cgu In fUsers
                               Select CStr(IIf(String.IsNullOrEmpty(cgu.GroupName), cgu.ServerUserID, cgu.GroupName))).ToList
                        count = tmp.Count
                    End If

                    Dim mt2 = New ToolStripMenuItem
                    ' Name is kept equal to Text because CustomGroup_click adds the box under the
                    ' menu Text. AddCustomGroupToCollection then finds the item again by that box
                    ' name through DropDownItems.Find.
                    mt2.Name = cg.CustomGroupName & " (" & count & ")"
                    mt2.Text = cg.CustomGroupName & " (" & count & ")"
                    mt2.Tag = String.Join("|", tmp.ToArray())

                    mnuChatGroups.DropDownItems.Add(mt2)
                    AddHandler mt2.Click, AddressOf CustomGroup_click
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub MyMenuItems_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim menu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            ' A recipient box whose name is already present is not added twice.
            If ToUserBox.CheckSelectedUserExists(menu.Text) Then Exit Sub
            ' This differs from CustomGroup_click only in which of the two Boolean flags is True.
            ' picSend_Click branches on each box's IsGroup and IsCustomGroup.
            ToUserBox.AddUserBox(menu.Text, "", True, False, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CustomGroup_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim menu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            If menu.Text = "None" Then Exit Sub
            If ToUserBox.CheckSelectedUserExists(menu.Text) Then Exit Sub
            ToUserBox.AddUserBox(menu.Text, "", False, True, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnSelectedUsers(ByVal fUsers As OM.Common.SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            ToUserBox.ClearUsers()
            ToUserBox.RemoveAllUserBoxes()

            ' The dialog returns two ";"-separated lists whose entries match by position. For
            ' example, "Ann;Bob" with "k1;k2" produces the boxes Ann/k1 and Bob/k2.
            Dim displaynames2() As String = Split(displayNames, ";")
            Dim userkeys2() As String = Split(userKeys, ";")

            For i As Integer = 0 To UBound(displaynames2)
                ToUserBox.AddUserBox(displaynames2(i), userkeys2(i), False, False, "", True)
            Next

            ' The dialog is closed and disposed once its choice has been applied.
            OnSelectedUsersClose(_fSelectUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnSelectedUsersClose(ByVal fUsers As OM.Common.SelectedUsersMaster)
        _fSelectUsers.Dispose()
        _fSelectUsers = Nothing
    End Sub

    Private Sub ForwardMessage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    CloseForm()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ReplaceEmojiCodeToUniCode(ByVal htm As String) As String
        Dim tmp = htm
        Try
            ' Conversion runs a script function in the main form's browser document. If there is
            ' no document, the script returns an empty result, or the call throws, the original
            ' text is returned.
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("getemojiunicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then htm = tmp
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function

    Private Function ReplaceEmojiSymbolToImage(ByVal htm As String) As String
        Dim tmp = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("emoconvertt2", New String() {htm})
                If String.IsNullOrEmpty(htm) Then htm = tmp
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function

    Private Sub picSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSend.Click
        Try
            ' With no recipients the user is told, focus returns to the recipient box, and nothing
            ' is sent.
            If ToUserBox.SelectedUsers.Count = 0 Then
                MsgBox(ChangeLanguageForText("Please specify recipients!"), MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, PRODUCT_NAME)
                ToUserBox.SetFocus()
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            picSend.Enabled = False
            Dim isfile As Boolean = parentMessageCtrl.IsFile
            Dim message As String = txtMessage.Text
            Dim serverslist As New Collection
            Dim fileserverslist As Collection
            Dim isoff As String
            ' The current user's own server key is used as the fallback server for recipients
            ' whose key yields a blank server.
            Dim toServerKey As String = ServerKey(ExClient.Client.UserKey)
            Dim sealGroupKey As New StringBuilder
            Dim memberJids As New StringBuilder
            Dim packet As New OM.Packet.protocol.client.Message
            Dim filekey As String = String.Empty
            ' One snapshot of the user list is used both for expanding groups and for the status
            ' lookups below.
            Dim users As List(Of OM.User.UserInfo) = UserCollection.GetUsers().ToList
            If isfile Then
                ' A file key is generated only for file forwards. The same key goes into the reply
                ' body and into the FileTransfer.
                filekey = GetUniqueAlphaNumericID()
            End If

            ' Only the user's added note is escaped and, when configured, converted to a network
            ' path; the quoted text is not.
            If Not String.IsNullOrEmpty(message) Then
                message = StringHelper.ReplaceAmpLT(message)
                message = StringHelper.ReplaceAmpGT(message)
                If CONVERT_TO_NETWORK_PATH Then
                    message = Pathing.ConvertUNCPath(message)
                End If
            End If
            Dim m = parentMessageCtrl.lblMessage.Text
            m = ReplaceEmojiCodeToUniCode(m)
            ' The body is a reply JSON holding the note, the original sender, date and quoted
            ' text, a "1"/"0" file flag, the file key, the parent hash, ParentKey and the HTML
            ' flag.
            packet.Body = StringHelper.GetReplyJsonMessage(message, parentMessageCtrl.lblName.Text, parentMessageCtrl.MessageDate, m, IIf(isfile, "1", "0"), filekey, _parentHash, ParentKey, ishtml, "")

            packet.SetAttribute("rid", "1")
            packet.Type = OM.Packet.protocol.client.MessageType.chat
            packet.From = ExClient.Client.MyJid

            For i As Integer = 0 To ToUserBox.SelectedUsers.Count - 1
                Dim userInfo = ToUserBox.SelectedUsers(i)
                ' "All Users" adds every user and ends the loop, because any later boxes could
                ' only add duplicates.
                If userInfo.Name.Trim.ToLower = "all users" Then
                    AddAllUsersToCollection(serverslist, users, toServerKey)
                    Exit For
                ElseIf userInfo.IsCustomGroup Then
                    AddCustomGroupToCollection(serverslist, users, userInfo.Name, toServerKey)
                Else
                    If userInfo.IsGroup Then
                        AddGroupToCollection(serverslist, users, ConvertToGroupName(userInfo.Name), toServerKey)
                    Else
                        Dim toUserKey As String = userInfo.UserKey
                        AddUserToCollection(serverslist, toUserKey, toServerKey)
                    End If
                End If
            Next
            ' For files not stored on the server, every collected user key across all servers is
            ' listed. memberJids holds the keys, and sealGroupKey holds key, online flag and
            ' optional seal mark. For example, "a|O;b|F|1" means a is online and b is offline and
            ' sealed.
            If isfile AndAlso Not SAVE_FILE_ON_SERVER Then
                For Each fileserverslist In serverslist
                    If (fileserverslist.Count > 0) Then
                        For Each fukey As String In fileserverslist
                            If Not String.IsNullOrEmpty(fukey) Then
                                Dim status As OM.User.UserStatus = users.FirstOrDefault(Function(u) u.UserId = UserID(fukey)).UserStatus
                                ' A user counts as offline ("F") while in OfflineMessage or
                                ' GoingOffline status; every other status counts as online ("O").
                                If status = OM.User.UserStatus.OfflineMessage OrElse status = OM.User.UserStatus.GoingOffline Then
                                    isoff = "F"
                                Else
                                    isoff = "O"
                                End If

                                Dim sealed = SealHelper.CheckUser(UserID(fukey))

                                sealGroupKey.AppendFormat("{0}|{1}{2};", fukey, isoff, IIf(sealed, "|1", ""))
                                memberJids.AppendFormat("{0};", fukey)
                            End If
                        Next
                    End If
                Next

                If sealGroupKey.Length > 0 Then
                    ' Removes the trailing ";" from both lists. This runs only when at least one
                    ' key was appended, so the strings are never empty here.
                    sealGroupKey.Remove(sealGroupKey.Length - 1, 1)
                    memberJids.Remove(memberJids.Length - 1, 1)
                    Dim to2 As OM.Packet.Jid = CreateGroupFileKey()
                    Dim ft = New OM.File.FileTransfer
                    ft.Init(to2, parentMessageCtrl.FileFullPath, "", True, filekey, False, memberJids.ToString, sealGroupKey.ToString, 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, True, OM.Common.Modcommon.ToDateTime(parentMessageCtrl.MessageDate), filekey, _parentHash, "", False, "", False, False)
                End If
                ' The task is queued with the server list and packet even when no member keys were
                ' collected.
                ToDoFileTask.Add(ExClient.Client.UserKey, serverslist, parentMessageCtrl.FileFullPath, packet)
            Else
                Dim taskFile As New TaskFileInfo
                taskFile.CurrentUserKey = ExClient.Client.UserKey
                taskFile.ServerList = serverslist
                ' Files stored on the server are sent with an autodownload attribute, and
                ' FileFullPath is split on ";" into the file list.
                If isfile AndAlso SAVE_FILE_ON_SERVER Then
                    packet.SetAttribute("autodownload", "1")
                    taskFile.Files = parentMessageCtrl.FileFullPath.Split(";")
                End If
                taskFile.UserMessage = packet
                ToDoFileTask.SendForwardMessage(taskFile)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        ' This runs after the Try, so the form closes even when sending failed and the error was
        ' only logged.
        Me.Cursor = Cursors.WaitCursor
        picSend.Enabled = True
        CloseForm()
    End Sub

    Private Sub AddCustomGroupToCollection(ByVal serversList As Collection, ByVal users As List(Of OM.User.UserInfo), ByVal customGroup As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(customGroup) Then Exit Sub

            ' The custom-group item is found by the box name, which equals the item Name set in
            ' LoadCustomGroupsMenu. An unknown name adds nobody.
            Dim tsi = mnuChatGroups.DropDownItems.Find(customGroup, True).FirstOrDefault()
            If tsi IsNot Nothing Then
                Dim userids = tsi.Tag.ToString.Split("|")
                For i As Integer = 0 To userids.Length - 1
                    If Not String.IsNullOrEmpty(userids(i)) Then
                        ' Tag entries with a numeric value above 0 are looked up as user ids. Any
                        ' other entry is treated as a department name. With "12|Sales", user 12 is
                        ' added along with every member of Sales.
                        If Val(userids(i)) > 0 Then
                            Dim u = users.FirstOrDefault(Function(c) c.UserId = CDbl(userids(i)))
                            If u IsNot Nothing Then
                                Dim userkey As String = u.Key
                                AddUserToCollection(serversList, userkey, curUserServerKey)
                            End If
                        Else
                            AddGroupToCollection(serversList, users, CStr(userids(i)), curUserServerKey)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddGroupToCollection(ByVal serversList As Collection, ByVal users As List(Of OM.User.UserInfo), ByVal group As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(group) Then Exit Sub
            ' Department names match case-insensitively, and each matching user is added through
            ' AddUserToCollection.
            Dim f = users.Where(Function(u) u.Groupname.ToLower = group.ToLower).ToArray
            If f Is Nothing Then Exit Sub
            For i As Integer = 0 To f.Count - 1
                Dim userInfo = f(i)
                If userInfo IsNot Nothing Then
                    Dim userKey As String = userInfo.Key
                    AddUserToCollection(serversList, userKey, curUserServerKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddAllUsersToCollection(ByVal serversList As Collection, ByVal users As List(Of OM.User.UserInfo), ByVal curUserServerKey As String)
        Try
            If users Is Nothing Then Exit Sub
            For i As Integer = 0 To users.Count - 1
                Dim userInfo = users(i)
                If userInfo IsNot Nothing Then
                    Dim uKey As String = userInfo.Key
                    AddUserToCollection(serversList, uKey, curUserServerKey)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' serversList maps each server key to a Collection of user keys, and each key is also its own
    ''' item key, so duplicates are ignored. The current user and the filter user are always
    ''' skipped. For example, key A on server s1 plus key B with a blank server gives s1:[A] and
    ''' ownServer:[B].
    ''' </summary>
    Private Sub AddUserToCollection(ByVal serversList As Collection, ByVal uKey As String, ByVal curUserServerKey As String)
        Try
            If String.IsNullOrEmpty(uKey) Then Exit Sub
            Dim userColl As Collection
            Dim srvKey As String = ServerKey(uKey)
            Dim uId As Long = UserID(uKey)
            If uId = ExClient.Client.UserId OrElse uId = _filterUser Then Exit Sub
            If String.IsNullOrEmpty(srvKey.Trim) Then
                srvKey = curUserServerKey
            End If
            If Not serversList.Contains(srvKey) Then
                userColl = New Collection
                userColl.Add(uKey, uKey)
                serversList.Add(userColl, srvKey)
            Else
                If serversList(srvKey).Contains(uKey) = False Then
                    serversList(srvKey).Add(uKey, uKey)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseForm()
        Me.Close()
    End Sub

    Private Sub txtMessage_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMessage.TextChanged
        Me.CheckSendBoxRTL()
    End Sub

    Private Sub ForwardMessage_InputLanguageChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles MyBase.InputLanguageChanged
        Me.CheckSendBoxRTL(True)
    End Sub

    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
            ' isFullRTL is True only when the input language changes. Typing passes False.
            Dim rl = Modcommon.CheckRTL(txtMessage.Text, isFullRTL)
            If txtMessage.RightToLeft <> rl Then
                Dim sl = CShort(txtMessage.SelectionLength)
                txtMessage.RightToLeft = rl
                ' Switching RightToLeft can leave text selected. If nothing was selected before
                ' the switch, the selection is cleared again.
                If sl = 0 AndAlso txtMessage.SelectionLength > 0 Then
                    txtMessage.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddHandlers()
        Try
            AddHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            SetBGColor()
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        ' SuspendLayout and ResumeLayout sit outside the Try, so layout always resumes even if a
        ' colour assignment fails.
        Me.SuspendLayout()
        Try
            pnlCenter.BackColor = Template.BACKGROUND_COLOR
            pnlToUser.BackColor = Template.BACKGROUND_COLOR
            ToUserBox.BackColor = Template.BACKGROUND_COLOR
            txtMessage.BackColor = Template.BACKGROUND_COLOR
            txtMessage.ForeColor = Template.FORE_COLOR
            parentMessageCtrl.BackColor = Template.REPLY_BG_COLOR
            sepTo.BackColor = Template.BACKGROUND_COLOR
            sepTo.LineColor = Template.CONTROL_SEP_COLOR
            ToUserBox.SetThemeColor()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Hides the base method's parameterless form and passes the current theme values. It is called
    ''' from the constructor and again on every theme change.
    ''' </summary>
    Public Shadows Sub SetBGColor()
        MyBase.SetBGColor(Template.IS_DARK_THEME, Template.POPUP_BORDER_COLOR, Template.POPUP_INACTIVE_BG_COLOR)
    End Sub

    Private Sub ForwardMessage_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandlers()
    End Sub

    Private Sub picSend_MouseHover(sender As Object, e As EventArgs) Handles picSend.MouseHover
        ' Hovering shows the highlighted send arrow, and leaving restores the normal one.
        picSend.Image = My.Resources.send_arrow2_b
    End Sub

    Private Sub picSend_MouseLeave(sender As Object, e As EventArgs) Handles picSend.MouseLeave
        picSend.Image = My.Resources.send_arrow2
    End Sub
End Class
