' Adds the ChatMaster form's handlers for menus, the caret in the send box, the gallery panel,
' message acknowledgements, offline files, call notifications and the recent chat tool icon. Each
' of the form's methods catches its own exceptions and logs them through Func.LogData rather than
' passing them to the caller. Most handlers start from the active chat's ExtendsChatArgs, fetched
' with GetExtendsArg, and drive the embedded browser through InvokeScript calls whose first
' argument is the chat key. Updates that arrive off the UI thread go through the Thread* methods,
' which queue the real work with BeginInvoke and return at once. Shared fields carry the pending
' caret timer, the open call notification and CHAT_TOOL_RECENT; ChatToolOptionsClick writes
' CHAT_TOOL_RECENT and DisplayChatToolRecentIcon reads it back.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports OM
Imports OM.ChatCommands
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.Common
Imports OM.Snip.CommonSnipClasses
Imports OM.User
Imports OM.Client
Imports OM.Client.Send

Partial Public Class ChatMaster
    Inherits Plugin.Details

#Region "Controls"
#End Region

#Region "Private Class"

    Private Class ChatLogArg
        Public StartDate As Date
        Public EndDate As Date
        Public Months As Integer
        Public ChatKey As String
    End Class
#End Region

#Region "Menu Handlers"

    ''' <summary>
    ''' Sends the send box's current text as typed at click time, with an empty second argument and
    ''' True as the third.
    ''' </summary>
    Private Sub mnuSendAsTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendAsTable.Click
        Try
            Send(txtSend.Text, "", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips ALLOW_ENTER and the menu check mark together so they always match, then saves the new
    ''' value as a single "AllowEnter" setting.
    ''' </summary>
    Private Sub mnuAllowEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAllowEnter.Click
        Try
            Dim parameters As New List(Of OM.OMDB.DTO.Settings)

            If ALLOW_ENTER Then
                ALLOW_ENTER = False
                mnuAllowEnter.CheckState = CheckState.Unchecked
            Else
                ALLOW_ENTER = True
                mnuAllowEnter.CheckState = CheckState.Checked
            End If

            ' The setting is built after the toggle, so it stores the new value, not the old one.
            parameters.Add(New OM.OMDB.DTO.Settings With {.Type = "AllowEnter", _
                                                       .Value = ALLOW_ENTER})

            OMDB.SaveSettings(parameters)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Caret"



    ''' <summary>
    ''' The caret is only set up while txtSend has focus; otherwise the call does nothing.
    ''' </summary>
    Public Sub CreateAndShowCaret()
        Try
            If txtSend.Focused() = False Then Exit Sub
            StartCaretTimer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a 50 ms WinForms timer whose first tick does the caret work, so the caret is made
    ''' after pending focus and layout messages have been handled.
    ''' </summary>
    Public Sub StartCaretTimer()
        Try
            ' While a timer is still enabled, a second call does nothing, so repeated calls yield
            ' a single caret setup. A stopped or cleared timer lets a new one be made.
            If _caretTimer IsNot Nothing AndAlso _caretTimer.Enabled = True Then
                Exit Sub
            End If
            _caretTimer = New System.Windows.Forms.Timer
            _caretTimer.Enabled = True
            _caretTimer.Interval = 50
            AddHandler _caretTimer.Tick, AddressOf CaretTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the timer and drops the field, so the next StartCaretTimer builds a fresh one.
    ''' Calling it with no timer does nothing.
    ''' </summary>
    Public Sub StopCaretTimer()
        Try
            If _caretTimer Is Nothing Then Exit Sub
            _caretTimer.Enabled = False
            _caretTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs as a one-shot: the timer is stopped on its first tick before the caret is built.
    ''' </summary>
    Private Sub CaretTimerElapsed()
        Try
            ' The cursor position is read before the caret work and focus change, so it can be
            ' written back afterwards and the cursor stays where the user left it.
            Dim txtPosition As Integer = txtSend.SelectionStart
            StopCaretTimer()
            ' Sizes the caret from the measured height of one "x" in the box's font, giving a
            ' caret one pixel wide and one text line high.
            Dim sizeText As Drawing.Size = TextRenderer.MeasureText("x", txtSend.Font)
            CreateCaret(txtSend.Handle, IntPtr.Zero, 1, sizeText.Height)
            ShowCaret(txtSend.Handle)

            txtSend.SelectionStart = txtPosition
            txtSend.Focus()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Gallery Functions"
    ''' <summary>
    ''' Each gallery menu handler below follows the same pattern: check whether the gallery already
    ''' exists in the page, clear its body if so, set the caption, reset the history markers, choose
    ''' the view, load the current month, and open the gallery only if it was not there before.
    ''' </summary>
    Public Sub mnuallclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            ' The existence flag is read once here and used twice: to clear the old content now
            ' and to decide later whether the gallery needs to be toggled open.
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("All Files")})
            ' Both history dates go back to the same fixed early date and the first-message id is
            ' emptied, so nothing from the previous view's history position carries over.
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.AllFiles
            xArg.GalleryChatHistoryType = GalleryType.AllFiles
            ' Loads from the first day of the current month up to today; on the 15th of a month,
            ' for example, that covers the 1st through the 15th.
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            ' A gallery that already existed was cleared above and is not toggled again; only a
            ' new one is toggled into view after its content is requested.
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub mnufilesclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Documents")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Documents
            xArg.GalleryChatHistoryType = GalleryType.Documents
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub mnuVideoclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Audio/Videos")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.AudioVideos
            xArg.GalleryChatHistoryType = GalleryType.AudioVideos
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub mnuStarredclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Starred")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Starred
            xArg.GalleryChatHistoryType = GalleryType.Starred
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the handlers above, this one checks and clears the gallery before unchecking the
    ''' menu, and it also runs checkdefaultgallerymenu before the caption is set.
    ''' </summary>
    Public Sub mnumediaclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            UnCheckGalleryMenu(xArg, True)
            Me.webChat.Document.InvokeScript("checkdefaultgallerymenu", New [String]() {xArg.Key})
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Images")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Images
            xArg.GalleryChatHistoryType = GalleryType.Images
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the existence check and clear before unchecking the menu, like mnumediaclick, but does
    ''' not call checkdefaultgallerymenu.
    ''' </summary>
    Public Sub mnulinksclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim galleryExists As Boolean = CBool(Me.webChat.Document.InvokeScript("checkgalleryexists", New [String]() {xArg.Key}))
            If galleryExists Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            UnCheckGalleryMenu(xArg, True)
            Me.webChat.Document.InvokeScript("changegallerycaption", New [String]() {xArg.Key, ChangeLanguageForText("Links")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFromDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Links
            xArg.GalleryChatHistoryType = GalleryType.Links
            GetGalleryLogforDate(xArg, xArg.Key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
            If Not galleryExists Then
                Me.webChat.Document.InvokeScript("togglegallery", New [String]() {xArg.Key})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Queues the update on the form's UI thread with BeginInvoke and returns without waiting for
    ''' it.
    ''' </summary>
    Public Sub ThreadUpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            BeginInvoke(New MethodInvoker(Sub() UpdatAckMessages(ackUsersList)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty list does nothing. The chat args are looked up once from the first entry's
    ''' GroupChatKey and then used for every entry in the list.
    ''' </summary>
    Public Sub UpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            If ackUsersList Is Nothing OrElse ackUsersList.Count = 0 Then
                Exit Sub
            End If
            Dim xArg = ICHAT_TABS.GetExtendsArg(Me, ackUsersList(0).GroupChatKey)
            Dim mastername As String = Client.Displayname
            For Each value In ackUsersList
                ' Entries with no Type are skipped entirely.
                If String.IsNullOrEmpty(value.Type) Then Continue For

                ' With no display name, the acknowledgement is set through
                ' SetAcknowledgementMessage; the local user's display name is passed only for Type
                ' "S", and an empty name otherwise.
                If String.IsNullOrEmpty(value.DisplayName) Then
                    SetAcknowledgementMessage(xArg, value.MessageID, value.TableName, False, IIf(value.Type = "S", mastername, ""), True)
                Else
                    Dim currentuser As String = String.Empty
                    Dim btnClass = "s-active"
                    Dim ackClass = "ack-s-status"
                    Dim ackButtonHtml As String = String.Empty
                    Dim ackHtml As String = String.Empty
                    currentuser = value.DisplayName
                    ackHtml = currentuser
                    ' When the acknowledging user is the local user, only the page's
                    ' acknowledgement button for that message is hidden, and the default
                    ' "s-active" and "ack-s-status" classes are used.
                    If currentuser = Client.Displayname Then
                        Me.webChat.Document.InvokeScript("hideacknowledgementbutton", {value.MessageID})
                        If ackHtml <> Client.Displayname Then
                            If String.IsNullOrEmpty(ackHtml) Then ackHtml = currentuser
                            ackClass = String.Empty
                            btnClass = "r-inactive"
                        End If
                    Else
                        ' For another user, the status is inserted with an empty ack class, the
                        ' "r-inactive" button class and a freshly built acknowledgement button.
                        If ackHtml <> Client.Displayname Then
                            ackClass = String.Empty
                            btnClass = "r-inactive"
                            ackButtonHtml = ICHAT_DESIGN.GetAckButton(xArg, value.MessageID, value.TableName)
                        End If
                    End If
                    InsertAckStatus(xArg, btnClass, value.MessageID, value.TableName, ackClass, ackButtonHtml, ackHtml)
                    ' After the status is inserted, the page switches the message from
                    ' "s-inactive" to "s-active" and records the user with the current local time,
                    ' not a time taken from the log entry.
                    Me.webChat.Document.InvokeScript("updateacknowledgement", {value.MessageID, "s-inactive", "s-active"})
                    Me.webChat.Document.InvokeScript("addackuser", {value.MessageID, currentuser, ToShortDateTimeFormat(Now)})
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Update offline file"
    ''' <summary>
    ''' IsDisposed is checked first because BeginInvoke on a disposed control throws. The refresh
    ''' itself then runs on the UI thread.
    ''' </summary>
    Private Sub ThreadUpdateOfflineFiles()
        Try
            If IsDisposed Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() UpdateOfflineFiles()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Goes through every stored offline-file entry and replaces the matching message element in
    ''' the browser with file-received HTML. Entries whose element is not on the page are left in
    ''' the collection.
    ''' </summary>
    Private Sub UpdateOfflineFiles()
        Try
            If OM.File.Util.OfflineFileCollections.Count = 0 Then Exit Sub
            Dim tmplist As List(Of String)
            Dim xArg As ExtendsChatArgs
            Dim html As String
            Dim ids As New List(Of String)
            For Each key As String In OM.File.Util.OfflineFileCollections.Keys
                tmplist = OM.File.Util.OfflineFileCollections(key)
                For Each value In tmplist
                    ' Each entry is one string split on "<D<". Fewer than eight fields means the
                    ' entry is ignored. Field 0 is a file path, field 1 the chat key, and field 4
                    ' a second element id to fall back on.
                    Dim args() As String = Split(value, "<D<")
                    If args.Count >= 8 Then
                        ' An entry counts as shown if an element exists under the collection key
                        ' or under field 4.
                        If CheckMessageExistsInWebbrowser(key) OrElse CheckMessageExistsInWebbrowser(args(4)) Then
                            ' The collection key is recorded once for each matching entry, so a
                            ' key with several matching entries appears more than once.
                            ids.Add(key)
                            xArg = ICHAT_TABS.GetExtendsArg(args(1))
                            html = GetFileLogHtml(xArg, args(3), Path.GetFileName(args(0)), args(0), "file received", args(2), key, 0, 0, 0, "", args(5), args(6), args(7))
                            ' The element under the collection key is replaced first; field 4's
                            ' element is used only when that replacement reports failure.
                            If Not LoadContentToElementOuterHtml(key, html) Then
                                LoadContentToElementOuterHtml(args(4), html)
                            End If
                        End If
                    End If
                Next
            Next
            If ids.Count > 0 Then OfflineFileActions.RemoveOfflineFiles(ids.ToArray)
            ToDoIntervalTask.Add("CLEARALLOFFLINEFILE", AddressOf OfflineFileActions.ClearAllOfflineFile, 600)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Loads the shortcut command users when the list becomes visible with no rows, so later
    ''' showings of a filled list keep their rows.
    ''' </summary>
    Private Sub lstUserArg_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstUserArg.VisibleChanged
        Try
            If lstUserArg.Visible AndAlso lstUserArg.RowCount = 0 Then
                LoadShortCutCommandUsers(GetExtendsArg())
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "VoipNotification"

    Private Sub ShowVoipNotification(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal isVoice As Boolean, ByVal isVisible As Boolean)
        Try
            ' A new notification replaces the stored reference. Any earlier one is hidden
            ' first.
            If _voipNotification IsNot Nothing Then _voipNotification.HideVoipNotification()
            ' Show is called on the new form before ShowVoipNotification fills it with the key,
            ' name, channel and voice flag.
            _voipNotification = New VoipNotification
            _voipNotification.Show()
            _voipNotification.ShowVoipNotification(key, name, channel, isVoice)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a False value does anything: it resets the call start time to the fixed early date and
    ''' hides and drops the open notification. True leaves everything as it is.
    ''' </summary>
    Public Sub ToggleVoipNotification(ByVal xArg As ExtendsChatArgs, ByVal val As Boolean)
        Try
            If val = False Then
                xArg.CallStartTime = #1/1/1900#
                If _voipNotification IsNot Nothing Then
                    _voipNotification.HideVoipNotification()
                    _voipNotification = Nothing
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Does nothing while this chat key still has unread messages. Otherwise it zeroes the page's
    ''' new-message alert for the key.
    ''' </summary>
    Public Sub TurnOffChatWindowNotification(ByVal xArg As ExtendsChatArgs)
        Try
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then Exit Sub
            Me.webChat.Document.InvokeScript("shownewmsgalert", New [String]() {xArg.Key, CStr(0)})
            ' Outside the default view, flashing always stops. In the default view it stops only
            ' once no user has unread messages left, so another chat's unread messages keep the
            ' window flashing.
            If Not DEFAULTVIEW OrElse UnreadMessageCollection.GetUserCount() = 0 Then
                FlashWin.StopWin(Me.Handle)
            End If
            My.Forms.frmMain.ChangeTitleInTaskBarOnActive(xArg.Key)
            ClearAutoSwitchNewTabKey()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "ChatTool Options"
    ''' <summary>
    ''' Maps the clicked PictureBox, by control name, to a ChatToolsType. picVoiceChat, and any
    ''' unmatched name, keeps the VOICE_CHAT default.
    ''' </summary>
    Private Sub ChatToolOptionsClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        picVideoChat.Click, picVoiceChat.Click, picAudioRec.Click, _
        picVideoconference.Click, picViewDesktop.Click, picPresetMessage.Click, _
        picBuzz.Click, picSeal.Click, picFileSend.Click, _
        picAcknowledgment.Click, picScreenClipper.Click
        Try
            Dim selectedchattool As ChatToolsType = ChatToolsType.VOICE_CHAT
            Dim msg As String = DirectCast(sender, System.Windows.Forms.PictureBox).Name
            If msg = Me.picScreenClipper.Name Then
                selectedchattool = ChatToolsType.SCREEN_CLIPPER
            ElseIf msg = Me.picSeal.Name Then
                selectedchattool = ChatToolsType.OTR
            ElseIf msg = Me.picVideoconference.Name Then
                selectedchattool = ChatToolsType.VIDEO_CONFERENCE
            ElseIf msg = Me.picPresetMessage.Name Then
                selectedchattool = ChatToolsType.PRESET_MESSAGE
            ElseIf msg = Me.picBuzz.Name Then
                selectedchattool = ChatToolsType.BUZZ
            ElseIf msg = Me.picAcknowledgment.Name Then
                selectedchattool = ChatToolsType.ACKNOWLEDGE_MESSAGE
            ElseIf msg = Me.picFileSend.Name Then
                selectedchattool = ChatToolsType.FILE_SEND
            ElseIf msg = Me.picViewDesktop.Name Then
                selectedchattool = ChatToolsType.SHARE_SCREEN
            ElseIf msg = Me.picVideoChat.Name Then
                selectedchattool = ChatToolsType.VIDEO_CHAT
            ElseIf msg = Me.picAudioRec.Name Then
                selectedchattool = ChatToolsType.AUDIO_RECORD
            End If
            ' The choice is stored as an integer both in CHAT_TOOL_RECENT and in the user
            ' settings, which DisplayChatToolRecentIcon reads back.
            CHAT_TOOL_RECENT = CInt(selectedchattool)
            UserSettings.SetChatToolRecentOption(New ChatToolOptions With {.ChatToolRecent = CInt(selectedchattool)})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the most recently used tool's icon to the tool panel when that tool is currently
    ''' allowed for this chat. A null xArg, an empty stored value, DEFAULT, or a tool that is not
    ''' allowed adds nothing.
    ''' </summary>
    Private Sub DisplayChatToolRecentIcon(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            Dim recentpic As PictureBox = Nothing
            Dim recentValue As Double

            ' The stored value is loaded from user settings only when the field is still Nothing;
            ' after that the in-memory value is used.
            If CHAT_TOOL_RECENT Is Nothing Then
                CHAT_TOOL_RECENT = UserSettings.GetChatToolRecentOption.ChatToolRecent
            End If

            If String.IsNullOrEmpty(CHAT_TOOL_RECENT) Then Exit Sub

            ' Val turns the stored value into a number for the Select Case. VOICE_CHAT has no
            ' case, so a value mapped there adds no icon.
            recentValue = Val(CHAT_TOOL_RECENT)
            Select Case recentValue
                Case ChatToolsType.SCREEN_CLIPPER
                    recentpic = picScreenClipper
                Case ChatToolsType.OTR
                    ' The seal icon needs confidential messages enabled, a chat not already
                    ' sealed, a manager user, and a one-to-one chat, not a group chat or chat
                    ' room.
                    If ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal Then
                        If Client.IsManager Then
                            If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                                recentpic = picSeal
                            End If
                        End If
                    End If
                Case ChatToolsType.PRESET_MESSAGE
                    recentpic = picPresetMessage
                Case ChatToolsType.BUZZ
                    If ENABLE_BUZZ Then
                        recentpic = picBuzz
                    End If
                Case ChatToolsType.VIDEO_CONFERENCE
                    If PluginServices.IsVideoConferencePluginEnabled Then
                        recentpic = picVideoconference
                    End If
                Case ChatToolsType.ACKNOWLEDGE_MESSAGE
                    If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso Not xArg.IsActiveAcknowledgement Then
                        recentpic = picAcknowledgment
                    End If
                Case ChatToolsType.FILE_SEND
                    If Not FILE_BLOCK Then
                        recentpic = picFileSend
                    End If
                Case ChatToolsType.SHARE_SCREEN
                    ' Screen sharing, video chat and audio recording each need their feature flag
                    ' and an empty per-chat tag, so their icon is not offered while that tag is
                    ' set.
                    If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) Then
                        recentpic = picViewDesktop
                    End If
                Case ChatToolsType.VIDEO_CHAT
                    If ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then
                        recentpic = picVideoChat
                    End If
                Case ChatToolsType.AUDIO_RECORD
                    If ENABLE_AUDIO_RECORD AndAlso String.IsNullOrEmpty(xArg.audiorec) Then
                        recentpic = picAudioRec
                    End If
                Case ChatToolsType.DEFAULT
                    Exit Sub
            End Select
            If recentpic Is Nothing Then Exit Sub
            ' Layout is suspended while the icon is added. picSmiley and reqPanel are brought to
            ' the front after it, so they stay on top of the new icon.
            pnlChatToolContainer.SuspendLayout()
            pnlChatToolContainer.Controls.Add(recentpic)
            recentpic.BringToFront()
            picSmiley.BringToFront()
            reqPanel.BringToFront()
            pnlChatToolContainer.ResumeLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Re-applies Fill docking whenever the panel's client size changes, then repaints the users
    ''' grid on frmUsers.
    ''' </summary>
    Private Sub ChatPanel_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChatPanel.ClientSizeChanged
        Try
            ChatPanel.Dock = DockStyle.Fill
            My.Forms.frmUsers.dgvUsers.Refresh()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for the same picAudioRec click that ChatToolOptionsClick handles, so one click both
    ''' records the recent tool and starts audio recording for the active chat.
    ''' </summary>
    Private Sub picAudioRec_Click(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAudioRec.Click
        Try
            AudioRec_click(GetExtendsArg())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A menu item built from a value, a display text and a click handler. It keeps the handler so
    ''' the item can detach it when disposed.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        Private _handler As EventHandler

        Public Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            ' The localized "Preset Settings" text is shown as it is. Any other text gets the
            ' value added in parentheses, so text "Hello" with value "F1" shows "Hello (F1)".
            If text.Equals(ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = text & " (" & value & ")"
            End If
            Me.Visible = True
            ' The raw value is also kept in Tag, where the click handler can read it back without
            ' parsing the text.
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            _handler = handler
            AddHandler Click, handler
        End Sub

        ''' <summary>
        ''' Detaches the same handler instance that the constructor attached.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            RemoveHandler Click, _handler
        End Sub
    End Class

End Class
