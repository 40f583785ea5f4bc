Imports OM
Imports OM.File
Imports OM.Common.Modcommon
Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client.x
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol.server.x
Imports OM.Plugin
Imports OM.OMDB

''' <summary>
''' Gives script running in the chat, log and theme web pages a set of callable methods and forwards
''' each call to a chat form, the log viewer, the theme chooser or the program's shared helpers.
''' Each constructor fills exactly one owner field and leaves the rest Nothing, so a method that
''' touches a field works only on an instance built with that owner; methods using only shared
''' helpers, such as the file and download calls, also work on the parameterless instance. Arguments
''' come in as strings and are converted inside each method. Most methods wrap their work in
''' Try/Catch and log the failure through Func.LogData, so script callers rarely see exceptions. The
''' drag, mouse and storage forwarders further down have no handler, so their errors reach the
''' calling script.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<Security.Permissions.PermissionSetAttribute(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ChatScriptHelper
    ''' <summary>
    ''' Owner chat form, set only by the ChatMaster constructor; the tab, drag, scroll,
    ''' acknowledgement and group chat methods call it directly and need that constructor.
    ''' </summary>
    Private _chatMaster As ChatMaster
    ''' <summary>
    ''' Set only by the frmViewLog constructor and read by RemoveStarredMessage and OpenMessage; the
    ''' other log-viewer methods go through frmViewLog itself rather than this field.
    ''' </summary>
    Private _frmviewlog As frmViewLog
    ''' <summary>
    ''' Set only by the ChooseTheme constructor and used by SelectImage, CloseTheme and
    ''' RemoveThemeImage.
    ''' </summary>
    Private _chooseTheme As ChooseTheme
    ''' <summary>
    ''' Set only by the VoipNotification constructor.
    ''' </summary>
    Private _voipNotification As VoipNotification
    Public Sub New(cMaster As ChatMaster)
        _chatMaster = cMaster
    End Sub

    Public Sub New(cMaster As frmViewLog)
        _frmviewlog = cMaster
    End Sub
    Public Sub New(cTheme As ChooseTheme)
        _chooseTheme = cTheme
    End Sub

    Public Sub New(vNotification As VoipNotification)
        _voipNotification = vNotification
    End Sub
    ''' <summary>
    ''' Leaves every owner field Nothing, so only methods that rely on shared helpers, such as
    ''' downloads, file actions and OpenInNewTab, can succeed on this instance.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Writes to the console with a fixed prefix instead of going through Func.LogData like the
    ''' rest of the class.
    ''' </summary>
    Public Sub WriteDebugLog(msg As String)
        Console.WriteLine("*****WriteDebugLog: " & msg)
    End Sub
    Public Sub OnDrop(e As DragEventArgs)

    End Sub
    ''' <summary>
    ''' Actions dispatched by RaiseFileAction; this class raises only AcceptFile,
    ''' CancelReceivingFile and CancelSendingFile, while its ShowInFolder, OpenReceivedFile and
    ''' MoveReceivedFile methods call HtmlHelper directly.
    ''' </summary>
    Public Enum FileAction
        AcceptFile = 0
        ShowInFolder = 1
        OpenReceivedFile = 2
        MoveReceivedFile = 3
        CancelReceivingFile = 4
        CancelSendingFile = 5
    End Enum


    ''' <summary>
    ''' The hash is the key under which the transfer is held in OM.File.Util.FileForms; see
    ''' RaiseFileAction.
    ''' </summary>
    Public Sub CancelReceivingFile(hash As String)
        RaiseFileAction(hash, FileAction.CancelReceivingFile)
    End Sub
    Public Sub CancelSendingFile(hash As String)
        RaiseFileAction(hash, FileAction.CancelSendingFile)
    End Sub

    Public Sub Acceptfile(hash As String)
        RaiseFileAction(hash, FileAction.AcceptFile)
    End Sub

    ''' <summary>
    ''' The only difference from OpenReceivedFile is the True flag passed to HtmlHelper.OpenFile,
    ''' and here there is no handler, so an error reaches the script.
    ''' </summary>
    Public Sub ShowInFolder(filename As String)
        HtmlHelper.OpenFile(filename, True)
    End Sub
    ''' <summary>
    ''' Prefers the owner chat form and falls back to the log viewer, so the instance must have been
    ''' built with one of the two.
    ''' </summary>
    Public Sub RemoveStarredMessage(messageID As String)
        If _chatMaster IsNot Nothing Then
            _chatMaster.RemoveStarredMessage(messageID)
        Else
            _frmviewlog.RemoveStarredMessage(messageID)
        End If
    End Sub

    Public Sub MoveReceivedFile(filename As String)
        HtmlHelper.MoveFile(filename)
    End Sub

    Public Sub OpenReceivedFile(filename As String)
        Try
            HtmlHelper.OpenFile(filename, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenOrDownloadFile(fileFullPath As String, key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String)
        Try
            ' An empty path returns without logging anything.
            If String.IsNullOrEmpty(fileFullPath) Then Return
            If System.IO.File.Exists(New Uri(fileFullPath).LocalPath) Then
                OpenReceivedFile(fileFullPath)
            Else
                ToDoDelegateArgTask.Add(String.Format("OpenDownloadFile_{0}", fileHash), AddressOf HtmlHelper.OpenFile)
                DownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keys containing "conference." are looked up among group chat forms, all others among
    ''' one-to-one forms. The string selectedmenu is compared against the integer cases, so "3"
    ''' opens the files view, a value outside 1 to 6 does nothing, and non-numeric text throws a
    ''' conversion error that is logged.
    ''' </summary>
    Public Sub SelectGalleryMenu(chatKey As String, selectedmenu As String)
        Try
            ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ' Stays Nothing when no form is open for the key, and the method then exits.
            Dim chatForm As ChatMaster
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            If chatForm Is Nothing Then Exit Sub
            Select Case selectedmenu
                Case 1
                    chatForm.mnuallclick()
                Case 2
                    chatForm.mnumediaclick()
                Case 3
                    chatForm.mnufilesclick()
                Case 4
                    chatForm.mnulinksclick()
                Case 5
                    chatForm.mnuVideoclick()
                Case 6
                    chatForm.mnuStarredclick()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks the gallery menu first and then clears the gallery body, both with the args looked
    ''' up through the owner chat form for this key.
    ''' </summary>
    Public Sub CloseGallery(chatKey As String)
        Try


            Dim E As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Dim chatForm As ChatMaster
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            If chatForm IsNot Nothing Then
                chatForm.UnCheckGalleryMenu(E, False)
                ICHAT_TABS.GalleryClearBody(chatForm, E)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' sgallery is compared case-insensitively with "true", and Nothing counts as false. Group
    ''' chats either reload room history or show the gallery, then exit. One-to-one chats use AllLog
    ''' for ChatHistoryType.All and otherwise LoadSmoothChatLogs, which takes the from-date and
    ''' first message ID stored in the args rather than the monthCnt and firstMessageID passed in.
    ''' </summary>
    Public Sub ShowMorelog(chatKey As String, monthCnt As String, firstMessageID As String, ByVal historyType As String, ByVal sgallery As String)
        Try
            Dim e As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Dim chatForm As ChatMaster
            Dim isGallery As Boolean
            If sgallery Is Nothing Then sgallery = String.Empty
            If sgallery.ToLower.Equals("true") Then
                isGallery = True
            End If
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
                If chatForm IsNot Nothing AndAlso Not isGallery Then
                    chatForm.LoadChatRoomHistoryLogs(e, False)
                End If
                If isGallery AndAlso chatForm IsNot Nothing Then
                    ' The gallery type never drops below the one already stored in the args: a
                    ' request of 1 with 4 stored uses 4, and a request of 5 uses 5.
                    Dim newHistoryType As GalleryType = CInt(historyType)

                    If e.GalleryChatHistoryType > newHistoryType Then
                        newHistoryType = e.GalleryChatHistoryType
                    End If
                    chatForm.GalleryLog(chatKey, newHistoryType, CInt(monthCnt), True)
                End If
                ' Keeps group chats out of the one-to-one branch below.
                Exit Sub
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then chatForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            If chatForm IsNot Nothing Then
                If Not isGallery Then
                    If CInt(historyType) = ChatHistoryType.All Then
                        chatForm.AllLog(chatKey, CShort(monthCnt), firstMessageID)

                    Else
                        chatForm.LoadSmoothChatLogs(e, e.HistoryFromDate, e.HistoryFirstMessageID, False, False)
                    End If

                Else
                    ' Same rule as the group chat branch: the larger of the requested and stored
                    ' gallery types wins.
                    Dim newHistoryType As GalleryType = CInt(historyType)
                    If e.GalleryChatHistoryType > newHistoryType Then
                        newHistoryType = e.GalleryChatHistoryType
                    End If
                    chatForm.GalleryLog(chatKey, newHistoryType, CInt(monthCnt), True)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requires an instance built with a ChatMaster; the call fails and is logged otherwise.
    ''' </summary>
    Public Sub QuickForward(messageID As String)

        Try
            _chatMaster.QuickForward(messageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Start and end are the same date, dayCnt days before today, so one day is loaded; with dayCnt
    ''' 3 that is the day three days back. Nothing happens unless the log viewer is visible.
    ''' </summary>
    Public Sub ShowMoreViewDayLog(userID As Short, dayCnt As Short, firstMessageID As String, chatroomKey As String)
        Try
            If frmViewLog.Visible Then
                Dim t As Date = Date.Today.Date
                Dim sameDate As Date = t.AddDays(dayCnt * -1)
                frmViewLog.ShowLogforDays(sameDate, sameDate, userID, False, chatroomKey, True, False, dayCnt, firstMessageID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts userID to Long and monthCnt to Short, and runs only while the log viewer is
    ''' visible.
    ''' </summary>
    Public Sub ShowMoreViewLog(userID As String, monthCnt As String, firstMessageID As String, chatroomkey As String)
        Try
            If frmViewLog.Visible Then
                frmViewLog.ShowLogforAllDaysWithoutSearchValue(CLng(userID), CShort(monthCnt), firstMessageID, chatroomkey)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike ShowMoreViewLog, this converts userID with CInt, calls the search variant
    ''' ShowLogforAllDays, and passes chatroomkey before the month count.
    ''' </summary>
    Public Sub LoadMoreSearchLog(userID As String, monthCnt As String, firstMessageID As String, chatroomkey As String)
        Try
            If frmViewLog.Visible Then
                frmViewLog.ShowLogforAllDays(CInt(userID), chatroomkey, CShort(monthCnt), firstMessageID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Requests the download with an empty source tag.
    ''' </summary>
    Public Sub DownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String)
        RequestDownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey, "")
    End Sub
    ''' <summary>
    ''' Registers the hash with ViewLogDownloadFileHelper so that RequestDownloadFile can post an
    ''' offline notice into the log page. The source tag is "viewlog", or "centralviewlog" when the
    ''' visible log viewer has its central log tab selected.
    ''' </summary>
    Public Sub ViewLogDownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String)
        Try
            Dim sFrom As String = "viewlog"
            ViewLogDownloadFileHelper.AddFile(fileHash)

            If frmViewLog.Visible AndAlso frmViewLog.IsCentralLogTabSelected Then
                sFrom = "centralviewlog"
            End If
            RequestDownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey, sFrom)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Marks the client active, then finds the sender: by display name for "conference." keys,
    ''' which also sets the session key, the room JID and the remote-server flag, and by user ID
    ''' parsed from the key otherwise. When files are not kept on the server and that sender is
    ''' offline or has no status, the request is not sent; a status text goes to the open pages
    ''' instead.
    ''' </summary>
    Public Sub RequestDownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String, Optional sourceFrom As String = "")
        Try
            ExClient.Client().IsActive = True
            Dim chatSessionkey As String = String.Empty
            Dim eArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Nothing, key)
            Dim r As LUser = Nothing
            Dim remoteFile As Boolean = False
            Dim fileKey As Jid = Nothing
            If key.Contains("conference.") Then
                r = UserCollection.GetUserByName(fromName)
                chatSessionkey = key
                fileKey = CreateJID(key)
                If eArg IsNot Nothing Then remoteFile = eArg.IsRemoteServer
            Else
                r = UserCollection.GetUser(UserID(key))
            End If
            ' A sender found by name replaces the room JID, so the room JID is used only when the
            ' sender of a group file is unknown.
            If r IsNot Nothing Then fileKey = r.JKey
            If r IsNot Nothing Then
                If Not SAVE_FILE_ON_SERVER Then

                    Dim status As OM.User.UserStatus = r.UserStatus
                    If status = OM.User.UserStatus.Offline OrElse status = OM.User.UserStatus.NotSet Then
                        ' The sender's name followed by the translated "is not online" text.
                        Dim statusText As String = String.Format("{0} " & ChangeLanguageForText("is not online. Please try again later"), r.Name)
                        Dim chatForm As ChatMaster
                        If Not String.IsNullOrEmpty(chatSessionkey) Then
                            If ICHAT_TABS.IsGroupChatFormExsits(chatSessionkey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatSessionkey)
                        Else
                            If ICHAT_TABS.IsChatFormExsits(key) Then chatForm = ICHAT_TABS.GetChatForm(key)
                        End If
                        ' The log page is updated only for hashes registered by
                        ' ViewLogDownloadFile while the viewer is not disposed; the chat page is
                        ' updated as well whenever its form is open, so both pages can show the
                        ' notice.
                        If ViewLogDownloadFileHelper.CheckFileExists(fileHash) AndAlso Not frmViewLog.IsDisposed Then
                            frmViewLog.webViewLog.Document.InvokeScript("updatedownloadfilestatus", New String() {fileHash, statusText})
                        End If

                        If chatForm Is Nothing Then Exit Sub
                        chatForm.webChat.Document.InvokeScript("updatedownloadfilestatus", New String() {fileHash, statusText})
                        Exit Sub
                    End If
                End If
            End If
            ' fileKey is still Nothing when a one-to-one sender is not found, and then nothing is
            ' sent and nothing is logged.
            If fileKey IsNot Nothing Then
                Actions.SendDownloadFileRequest(ExClient.Client().MyJid, fileKey, OM.Common.Modcommon.ToDateTime(createdTime), fileHash, fileName, chatSessionkey, sessionID, messageID, fileID, parentKey, remoteFile, sourceFrom)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resends a file through an open chat form. Keys containing "conference." or
    ''' Constants.GROUP_FILE are looked up among group chat forms. fileName is a URI converted to a
    ''' local path, and a missing file shows a message box and stops.
    ''' </summary>
    Public Sub RetryFile(key As String, createdTime As String, fileHash As String, fileName As String)
        Try
            ExClient.Client().IsActive = True
            Dim isGroupChat As Boolean
            Dim isChatroom As Boolean
            If key.Contains("conference.") Then
                isGroupChat = True
            ElseIf key.Contains(Constants.GROUP_FILE) Then
                isGroupChat = True
            End If
            Dim filePath As String = New Uri(fileName).LocalPath
            If Not System.IO.File.Exists(filePath) Then
                MsgBox(ChangeLanguageForText("File doesn't exist."), MsgBoxStyle.Information, PRODUCT_NAME)
                Exit Sub
            End If
            Dim _chat As ChatMaster

            If isGroupChat Then
                If ICHAT_TABS.IsGroupChatFormExsits(key) Then _chat = ICHAT_TABS.GetGroupChatForm(key)
            Else
                If ICHAT_TABS.IsChatFormExsits(key) Then _chat = ICHAT_TABS.GetChatForm(key)
            End If
            ' Without an open form for the key there is nothing to attach the retry to, so it
            ' stops silently.
            If _chat Is Nothing Then Exit Sub

            Dim e As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chat, key)
            isChatroom = e.IsChatRoom
            ' The transfer targets the JID built from the key, and takes its chat-room,
            ' secure-chat and remote-server flags from the chat form and its args.
            Dim fileKey As New Jid(key)
            Dim transfer As New FileTransfer
            transfer.Init(fileKey, filePath, "", False, "", isChatroom,
                          "", "", 1, fileHash, False, "", False, "", "", "", "", True, _chat.IsSecureChat(e), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, e.IsRemoteServer)
            Dim _worker As New FileWorker(_chat, e, transfer, "", False, #1/1/1900#)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub OpenInNewTab(url As String)
        OpenURL(url)
    End Sub
    ''' <summary>
    ''' Replaces the quoted token "[[User Name]]", quotes included, with the URL-encoded quoted
    ''' display name; a display name of Sales Desk becomes %22Sales+Desk%22.
    ''' </summary>
    Public Sub OpenVCInNewTab(url As String)
        url = url.Replace("""[[User Name]]""", System.Web.HttpUtility.UrlEncode(String.Format("""{0}""", ExClient.Client().Displayname)))
        OpenURL(url)
    End Sub
    ''' <summary>
    ''' Converts the path to UNC form with UNCHelper and passes it as the argument to explorer.exe.
    ''' </summary>
    Public Sub OpenPath(url As String)
        Try
            url = UNCHelper.GetUNCPath(url)
            System.Diagnostics.Process.Start("explorer.exe", url)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Looks the user up by display name; an unknown name does nothing.
    ''' </summary>
    Public Sub OpenChatWindow(name As String)
        Try
            Dim us As LUser = UserCollection.GetUserByName(name)
            If us Is Nothing Then Exit Sub
            Actions.OpenChatWindow(us, True, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub OpenUserProperties(name As String)
        Try
            Dim us As LUser = UserCollection.GetUserByName(name)
            If us Is Nothing Then Exit Sub
            Actions.OpenUserProperties(us)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the note plugin's detail screen for the ID, but only when the stored note is not
    ''' marked deleted.
    ''' </summary>
    Public Sub OpenNewNote(noteID As String)

        Try
            If Not OMDB.GetNoteByMessageID(noteID).IsDeleted Then
                Dim info As PluginInfo = frmMain.GetPluginInfo("OM.Notes.frmAddNote")
                frmMain.ShowDetailScreen(info, "", "", noteID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Looks up the transfer registered under the hash in FileForms and calls the method matching
    ''' the action; it exits when no transfer is found there.
    ''' </summary>
    Private Sub RaiseFileAction(hash As String, fAction As FileAction)
        Try

            Dim _ft As FileTransfer = DirectCast(OM.File.Util.FileForms(hash), FileTransfer)
            If _ft Is Nothing Then Exit Sub
            Select Case fAction
                Case FileAction.AcceptFile
                    _ft.Acceptfile()
                Case FileAction.CancelReceivingFile
                    _ft.CancelReceivingFile()
                Case FileAction.CancelSendingFile
                    _ft.CancelSendingFile()
                Case FileAction.OpenReceivedFile
                    _ft.OpenReceivedFile()
                Case FileAction.MoveReceivedFile
                    _ft.MoveReceivedFile()
                Case FileAction.ShowInFolder
                    _ft.ShowInFolder()
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the owner form's own send key, while OnWebTabScroll below takes the key from the page;
    ''' both start the previous-message timer and skip disposed or missing forms.
    ''' </summary>
    Public Sub OnScroll()
        Try
            If _chatMaster Is Nothing OrElse _chatMaster.IsDisposed Then Exit Sub

            Dim earg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, _chatMaster._sendKey.Bare)
            _chatMaster.StartPreviousMessageTimer(earg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub OnWebTabScroll(key As String)
        Try
            If _chatMaster Is Nothing OrElse _chatMaster.IsDisposed Then Exit Sub
            Dim earg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            _chatMaster.StartPreviousMessageTimer(earg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stops when no args exist for the key.
    ''' </summary>
    Public Sub OnSetScrollTop(key As String)
        Try
            Dim earg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If earg Is Nothing Then Exit Sub
            _chatMaster.SetScrollTopToXrg(earg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub OnReplyMessageArrow(key As String)
        Try
            Dim earg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If earg Is Nothing Then Exit Sub
            _chatMaster.CheckReplyMessageArrow(earg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An empty key falls back to the owner form's send key. The acknowledgement report is sent to
    ''' the args' key first, and the local acknowledgement state is updated after it.
    ''' </summary>
    Public Sub SendAcknowledgement(key As String, messageID As String, tableName As String)
        Try
            If String.IsNullOrEmpty(key) Then
                key = _chatMaster._sendKey.Bare
            End If
            Dim earg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)

            MessageAcknowledgement.SendAcknowledgedReport(earg.Key, messageID, tableName, False, earg.IsChatRoom)
            MessageAcknowledgement.UpdateAcknowledgement(_chatMaster, earg, messageID, tableName, True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves the scroll position alone while the blinking arrow picture is visible.
    ''' </summary>
    Public Sub SetScrollPosition(key As String)
        Try
            Dim e As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If e Is Nothing Then Exit Sub
            If Not _chatMaster.picArrowBlink.Visible Then
                _chatMaster.SetScrollPosition(e)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub OpenPluginMessage(key As String, matchedmsg As String)
        Try
            PluginReplaceMessage.OpenPluginMessage(key, matchedmsg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the named plugin to open its task with opentask 1 and the parent key, then closes the
    ''' web chat tab for the plugin key without choosing a next tab.
    ''' </summary>
    Public Sub EditPlugin(pluginName As String, pluginKey As String, parentKey As String)
        Try
            Dim msgOpen As New client.Message
            msgOpen.Id = pluginKey
            msgOpen.SetAttribute("opentask", 1)
            msgOpen.SetAttribute("openparentkey", parentKey)
            OM.Plugin.PluginServices.SendMessageToPlugin(pluginName, msgOpen)
            CloseWebChat(pluginKey, String.Empty)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the task list form before sending selectmenu 1 and the task type to the Task plugin.
    ''' </summary>
    Public Sub AddTask(roomKey As String, Optional type As String = "")
        Try
            frmMain.OpenListForm("OM.Task.TaskList", True)
            Dim msgOpen As New client.Message
            msgOpen.Id = roomKey
            msgOpen.SetAttribute("selectmenu", 1)
            msgOpen.SetAttribute("tasktype", type)
            OM.Plugin.PluginServices.SendMessageToPlugin("Task", msgOpen)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends opengroupchat 1 with the task ID and source to the Task plugin; no message ID is set.
    ''' </summary>
    Public Sub OpenTaskGroupChat(taskID As String, source As String)
        Try

            Dim msgOpen As New client.Message
            msgOpen.SetAttribute("opengroupchat", 1)
            msgOpen.SetAttribute("taskid", taskID)
            msgOpen.SetAttribute("source", source)
            OM.Plugin.PluginServices.SendMessageToPlugin("Task", msgOpen)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Application.DoEvents lets pending window messages run before the request is accepted.
    ''' Without an owner form, the chat form open for the key is used.
    ''' </summary>
    Public Sub AcceptVideoVoiceRequest(key As String, name As String, channel As String, type As String)
        Try
            Dim eArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If eArg Is Nothing Then Exit Sub
            System.Windows.Forms.Application.DoEvents()
            If _chatMaster IsNot Nothing Then
                _chatMaster.AcceptVideoVoiceRequest(eArg, type, channel, name)
            Else
                Dim _chat As ChatMaster = ICHAT_TABS.GetChatForm(key)
                If _chat Is Nothing Then Exit Sub
                _chat.AcceptVideoVoiceRequest(eArg, type, channel, name)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the owner form when there is one and the form open for the key otherwise, cancels the
    ''' request, then turns off that chat's window notification.
    ''' </summary>
    Public Sub CancelVideoVoiceRequest(key As String, name As String, type As String)
        Try
            Dim eArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If eArg Is Nothing Then Exit Sub
            Dim _chat As ChatMaster
            If _chatMaster IsNot Nothing Then
                _chat = _chatMaster
            Else
                _chat = ICHAT_TABS.GetChatForm(key)
            End If
            If _chat Is Nothing Then Exit Sub
            _chat.CancelVideoVoiceRequest(eArg, type, name)
            _chat.TurnOffChatWindowNotification(eArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses fromDate with Modcommon.ToDateTime and loads earlier room messages, only when a group
    ''' chat form is open for the room.
    ''' </summary>
    Public Sub LoadChatRoomPrevMsg(chatroomKey As String, fromDate As String, lastMessageID As String)
        Try
            Dim eArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatroomKey)
            Dim chatForm As ChatMaster

            If ICHAT_TABS.IsGroupChatFormExsits(chatroomKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatroomKey)
            If chatForm Is Nothing Then Exit Sub
            chatForm.LoadChatRoomLogs(eArg, OM.Common.Modcommon.ToDateTime(fromDate), lastMessageID, False)
        Catch ex As Exception
            OM.Common.Func.LogData("LoadChatRoomPrevMsg", ex)
        End Try
    End Sub
    Public Sub OpenMessage(messageID As String)
        Try
            _frmviewlog.OpenMessage(messageID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same as LoadChatRoomPrevMsg, but it loads from the server and gets the args through the
    ''' key-only GetExtendsArg.
    ''' </summary>
    Public Sub LoadServerChatRoomPrevMsg(chatroomKey As String, fromDate As String, lastMessageID As String)
        Try
            Dim chatForm As ChatMaster

            If ICHAT_TABS.IsGroupChatFormExsits(chatroomKey) Then chatForm = ICHAT_TABS.GetGroupChatForm(chatroomKey)
            If chatForm Is Nothing Then Exit Sub
            Dim eArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatroomKey)
            chatForm.LoadChatRoomLogsFromServer(eArg, OM.Common.Modcommon.ToDateTime(fromDate), lastMessageID)
        Catch ex As Exception
            OM.Common.Func.LogData("LoadServerChatRoomPrevMsg", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Marks the client active and sends the text to the key's JID as a chat message with a new
    ''' unique alphanumeric ID. The body first goes through both StringHelper replacements and, when
    ''' CONVERT_TO_NETWORK_PATH is set, UNC path conversion. Namespaces on the message and its first
    ''' child are cleared before sending.
    ''' </summary>
    Public Sub SendMessage(key As String, message As String)
        Try
            ExClient.Client().IsActive = True
            message = StringHelper.ReplaceAmpLT(message)
            message = StringHelper.ReplaceAmpGT(message)
            If CONVERT_TO_NETWORK_PATH Then
                message = Pathing.ConvertUNCPath(message)
            End If
            Dim msg As New client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.chat
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID()
            msg.Body = message
            msg.To = New Jid(key)
            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then msg.FirstChild.Namespace = String.Empty
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the whole recent-emoji file, or an empty string when it does not exist; after a
    ''' logged read error the function returns Nothing.
    ''' </summary>
    Public Function getStorge() As String
        Try
            If IO.File.Exists(RECENTEMOJIPATH) Then
                Using sr As New IO.StreamReader(RECENTEMOJIPATH)
                    Return sr.ReadToEnd()
                End Using
            Else
                Return ""
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the recent-emoji file with the given text; there is no handler, so file errors
    ''' reach the script.
    ''' </summary>
    Public Sub setStorge(str As String)
        IO.File.WriteAllText(RECENTEMOJIPATH, str)
    End Sub
    ''' <summary>
    ''' Scrolls the owner form's active tab to the bottom using the form's own args.
    ''' </summary>
    Public Sub BeforeActiveChatTab()
        Try
            BrowserHelper.SetActiveTabScrollBottom(_chatMaster, _chatMaster.GetExtendsArg())

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ActiveChatTab(chatKey As String)
        Try
            _chatMaster.ActiveChatTab(chatKey)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' This and the drag, drop and mouse forwarders below have no handler and need an owner chat
    ''' form.
    ''' </summary>
    Public Sub MouseLeaveChatTab(chatKey As String)
        _chatMaster.MouseLeaveChatTab(chatKey)
    End Sub
    Public Sub DragEnterNavTab()
        _chatMaster.DragEnterNavTab()
    End Sub
    Public Sub DragLeaveNavTab()
        _chatMaster.DragLeaveNavTab()
    End Sub
    Public Sub DragEnterNavChatTab()
        _chatMaster.DragEnterNavChatTab()
    End Sub
    Public Sub DragLeaveNavChatTab()
        _chatMaster.DragLeaveNavChatTab()
    End Sub
    ''' <summary>
    ''' Goes to the same DropChatTab call as DropChatTab below.
    ''' </summary>
    Public Sub DropGroup(chatKey As String)
        _chatMaster.DropChatTab(chatKey)
    End Sub
    Public Sub DropGroupChatUser(chatKey As String, data As String)
        _chatMaster.DropGroupChatUser(chatKey, data)
    End Sub
    Public Sub DragLeaveChatTab(chatKey As String)
        _chatMaster.DragLeaveChatTab(chatKey)
    End Sub
    Public Sub DropChatTab(chatKey As String)
        _chatMaster.DropChatTab(chatKey)
    End Sub
    Public Sub MouseEnterChatTab(chatKey As String)
        _chatMaster.MouseEnterChatTab(chatKey)
    End Sub
    Public Sub RemoveUserChat(chatKey As String, name As String)
        _chatMaster.RemoveUserChat(chatKey, name)
    End Sub
    ''' <summary>
    ''' Closes the tab on the owner form with False as the second argument, handing over nextKey.
    ''' </summary>
    Public Sub CloseWebChat(chatKey As String, nextKey As String)
        Try
            _chatMaster.CloseWebChat(chatKey, False, nextKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Ignores chatKey and opens the media view on the owner form.
    ''' </summary>
    Public Sub OpenChatGalleryMenu(chatKey As String)
        Try
            _chatMaster.mnumediaclick()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub OpenChatHistoryMenu(chatKey As String)
        Try
            _chatMaster.ShowHistoryMenu(ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowAddUserMenu(chatKey As String)
        Try
            _chatMaster.ShowAddUserMenu(ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Flips the group chat's IsNotification flag through ICHAT_TABS.
    ''' </summary>
    Public Sub ToggleGroupChatNotification(chatKey As String)
        Try
            Dim g As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ICHAT_TABS.ChangeGroupChatNotification(_chatMaster, g, Not g.IsNotification, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ExitGroupChat(chatKey As String)
        Try
            Dim g As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ICHAT_TABS.GroupChatExit(_chatMaster, g)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub FocusAckMessage(chatKey As String)
        Try
            Dim e As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            _chatMaster.FocusToAcknowledgementMessage(e)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The message ID "c_1" is ignored, as is a call on an instance without an owner form.
    ''' </summary>
    Public Sub FocusToMessage(messageID As String, chatKey As String, times As Short)
        Try
            If _chatMaster Is Nothing OrElse messageID = "c_1" Then Exit Sub
            _chatMaster.FocusToMessage(messageID, chatKey, times)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowReplyArrow(messageID As String, chatKey As String)
        Try
            If _chatMaster Is Nothing OrElse messageID = "c_1" Then Exit Sub
            _chatMaster.ShowReplyArrow(messageID, chatKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A key stored as a chat room creates that room's form and focuses the message there; the
    ''' local _chatMaster shadows the field, so the owner form is not used. Other keys open a group
    ''' chat, with sending disabled, and focus the message in it.
    ''' </summary>
    Public Sub OpenReplyPrivateChatWindow(messageID As String, cKey As String, times As Short, chatkey As String)
        Try


            Dim rChatRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(chatkey)
            If rChatRoom IsNot Nothing Then
                ChatRoom.CreateChatRoomForm(ExClient.Client(), rChatRoom.ChatRoomID)
                Dim _chatMaster As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatkey)
                If _chatMaster IsNot Nothing Then
                    _chatMaster.FocusToMessage(messageID, chatkey, times)
                End If
            Else
                Dim chatJKey As New Jid(chatkey)
                Dim isPluginGroup As Boolean = PluginServices.IsPluginGroupChat(chatkey)
                Dim _newchat As ChatMaster = ICHAT_TABS.OpenGroupChat(chatJKey, Nothing, True, True, True, False, "", isPluginGroup, "", "", "")
                ICHAT_TABS.GroupChatDisableSend(_newchat, ICHAT_TABS.GetExtendsArg(_newchat, chatJKey.Bare))

                _newchat.FocusToMessage(messageID, chatkey, times)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Logs the text and returns the Boolean True converted to the string "True".
    ''' </summary>
    Public Function WriteLog(msg As String) As String
        Func.LogData(msg)
        Return True
    End Function
    ''' <summary>
    ''' This and the two theme methods below need an instance built with a ChooseTheme.
    ''' </summary>
    Public Sub SelectImage()
        Try
            _chooseTheme.SelectImage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub CloseTheme()
        Try
            _chooseTheme.CloseForm()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub RemoveThemeImage()
        Try
            _chooseTheme.RemoveThemeImage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
