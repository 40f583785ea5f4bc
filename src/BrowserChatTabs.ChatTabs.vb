' Implements the chat-tab interface for the browser-hosted chat window: most members look up the
' relevant ChatMaster form, either the active one or one found by chat key, and then call into the
' form or into script functions of its webChat document through InvokeScript. The shared state is
' BrowserChatCollection, which maps chat keys to BrowserChat entries and their ExtendsChatArgs,
' plus the Util.ChatForms and Util.GroupChatForms dictionaries of open forms. Switching layouts
' snapshots the open chats, clears the collection and closes the forms, then reopens each chat by
' kind. Most members catch exceptions and pass them to LogData instead of rethrowing.
Imports OM
Imports OM.Common
Imports OM.OMDB
Imports OM.User
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.ChatCommands
Imports OM.Plugin
Imports System.Data.DataTableExtensions
Imports OM.OMDB.DTO
Imports OM.OMDB.DB

Partial Public Class BrowserChatTabs
    Implements IChatTabs
    ''' <summary>
    ''' Refreshes the tool icons on the current chat form. Unlike ResetChatToolIcons there is no
    ''' Nothing check, so a missing form ends up in the catch block and is only logged.
    ''' </summary>
    Public Sub ChangeChatToolIcons() Implements IChatTabs.ChangeChatToolIcons
        Try
            Dim chatForm As ChatMaster = GetChatForm()
            chatForm.ChangeChatToolIcons()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ResetChatToolIcons() Implements IChatTabs.ResetChatToolIcons
        Try
            Dim cform As ChatMaster = GetChatForm()
            If cform Is Nothing Then Return
            ' The toolbar is rebuilt from the extended args of the active chat tab, so its icons
            ' match the chat that is currently shown.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(GetActiveChatKey)
            cform.DisplayChatToolIcons(xArg, False)
            cform.DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ResetFont() Implements IChatTabs.ResetFont
        Try
            Dim cform As ChatMaster = GetChatForm()
            cform.GetRTFHtmlHeaderStyle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-resolves the peer user object of each one-to-one chat from the user collection, using the
    ''' user id derived from the chat key; chat rooms and group chats have no single peer and are
    ''' skipped.
    ''' </summary>
    Public Sub ResetUserObject() Implements IChatTabs.ResetUserObject
        Try
            Dim chats() As BrowserChat = BrowserChatCollection.GetChats()
            If chats Is Nothing Then Return

            For Each xChat As BrowserChat In chats
                If xChat.ExtendsArgs.IsChatRoom OrElse xChat.ExtendsArgs.IsGroupChat Then Continue For
                xChat.ExtendsArgs.ToUser = UserCollection.GetUser(UserID(xChat.Key))
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DoggleSpellCheck() Implements IChatTabs.DoggleSpellCheck
        Try
            Dim cform As ChatMaster = GetChatForm()
            If cform Is Nothing Then Return
            cform.RaiseDoggleSpellCheck()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Forwards sound changes to both the RDVC and RDV sessions of the chat under the form's bare
    ''' send key. All reloads the full settings and ignores value; MasterVolumn and ActivationLevel
    ''' pass value through, and other rdType values do nothing.
    ''' </summary>
    Public Sub UpdateSoundSettings(rdType As UpdateRDType, value As Short) Implements IChatTabs.UpdateSoundSettings
        Try
            Dim cform As ChatMaster = GetChatForm()
            If cform Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cform._sendKey.Bare)

            If Not xArg.RDVC Is Nothing Then
                Select Case (rdType)
                    Case UpdateRDType.All : xArg.RDVC.UpdateSoundSettings()
                    Case UpdateRDType.MasterVolumn : xArg.RDVC.UpdateMasterVolumn(value)
                    Case UpdateRDType.ActivationLevel : xArg.RDVC.UpdateActivationLevel(value)
                End Select
            End If

            If Not xArg.RDV Is Nothing Then
                Select Case (rdType)
                    Case UpdateRDType.All : xArg.RDV.UpdateSoundSettings()
                    Case UpdateRDType.MasterVolumn : xArg.RDV.UpdateMasterVolumn(value)
                    Case UpdateRDType.ActivationLevel : xArg.RDV.UpdateActivationLevel(value)
                End Select
            End If
        Catch ex As Exception
            LogData(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only UpdateRDType.All has an effect, and value is not used; the call is dropped when there
    ''' is no form, no args or no RD session.
    ''' </summary>
    Public Sub UpdateRemoteDesktopSettings(rdType As UpdateRDType, value As String) Implements IChatTabs.UpdateRemoteDesktopSettings
        Try
            Dim cform As ChatMaster = GetChatForm()
            If cform Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cform._sendKey.Bare)
            If xArg Is Nothing Then Return
            If xArg.RD Is Nothing Then Return

            Select Case (rdType)
                Case UpdateRDType.All : xArg.RD.UpdateRemoteDesktopSettings()
            End Select
        Catch ex As Exception
            LogData(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for video: only UpdateRDType.All reloads the RDV video settings, and value is
    ''' not read.
    ''' </summary>
    Public Sub UpdateVideoSettings(rdType As UpdateRDType, value As String) Implements IChatTabs.UpdateVideoSettings
        Try
            Dim cform As ChatMaster = GetChatForm()
            If cform Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cform._sendKey.Bare)
            If xArg.RDV Is Nothing Then Return

            Select Case (rdType)
                Case UpdateRDType.All : xArg.RDV.UpdateVideoSettings()
            End Select
        Catch ex As Exception
            LogData(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the drag-control state to every open one-to-one and group chat form, not just the
    ''' active one.
    ''' </summary>
    Public Sub DragDropFilePanelTilesView(val As Boolean) Implements IChatTabs.DragDropFilePanelTilesView
        Try
            For Each key In Util.ChatForms.Keys
                Dim Cform As ChatMaster = Util.ChatForms(key)
                Cform.DisableDragControls(Cform.ExtendsArgs, val)
            Next

            For Each key In Util.GroupChatForms.Keys
                Dim Cform As ChatMaster = Util.GroupChatForms(key)
                Cform.DisableDragControls(Cform.ExtendsArgs, val)
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves from the tabbed layout to separate windows. The chat list is captured before ClearAll
    ''' because each reopen call below registers its chat again. The tabbed form, the main "Chat"
    ''' tab and all chat forms are closed first, then each chat is reopened by kind. Chat rooms are
    ''' reloaded from the database by id. Plugins are re-registered with AddPlugin and shown with a
    ''' running position counter, so two plugins get 1 and 2.
    ''' </summary>
    Public Sub LoadSeparateChildForms() Implements IChatTabs.LoadSeparateChildForms

        Try
            Dim chats() As BrowserChat = BrowserChatCollection.GetChats()
            Dim cr As OMDB.DTO.ChatRoom
            Dim Cform As ChatMaster = GetChatForm()
            Dim fDetail As Details
            Dim ctr As Integer = 1
            If chats IsNot Nothing AndAlso chats.Count > 0 Then

                ' The collection is emptied before the forms close, so the reopen loop starts from
                ' a clean registry.
                BrowserChatCollection.ClearAll()

                If Not Cform.pnlPluginContainer Is Nothing Then Cform.pnlPluginContainer.Controls.Clear()

                Cform.Close()
                frmMain.CloseTab("Chat")
                BrowserHelper.CloseAllChatForms()

                For Each chat As BrowserChat In chats
                    If chat.ExtendsArgs.IsChatRoom Then
                        cr = OMDB.GetChatRoom(chat.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(cr, Nothing, False, False)
                    ElseIf chat.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(chat.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "")
                    ElseIf chat.ExtendsArgs.IsPlugin Then
                        fDetail = BrowserHelper.GetPluginDetail(chat.ExtendsArgs)
                        AddPlugin(chat.ExtendsArgs.Key, fDetail)
                        frmMain.ShowSeparateForm(fDetail, ctr, False)
                        ctr = ctr + 1
                    Else
                        OpenChatWindow(chat.ExtendsArgs.ToUser, True, False)
                    End If
                Next

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves to the tabbed layout with the same snapshot-and-reopen sequence, except that forms are
    ''' closed before the collection is cleared. Plugins reopen as tabs through OpenPlugin, and
    ''' one-to-one chats whose ToUser is Nothing are skipped.
    ''' </summary>
    Public Sub LoadTabbedChildForms() Implements IChatTabs.LoadTabbedChildForms
        Try
            Dim chats() As BrowserChat = BrowserChatCollection.GetChats()
            If chats IsNot Nothing AndAlso chats.Count > 0 Then
                BrowserHelper.CloseAllChatForms()
                BrowserChatCollection.ClearAll()

                Dim cr As OMDB.DTO.ChatRoom
                Dim fDetail As Details

                For Each chat As BrowserChat In chats
                    If chat.ExtendsArgs.IsChatRoom Then
                        cr = OMDB.GetChatRoom(chat.ExtendsArgs.ChatRoomID)
                        OpenChatRoom(cr, Nothing, False, False)
                    ElseIf chat.ExtendsArgs.IsGroupChat Then
                        OpenGroupChat(chat.ExtendsArgs.SendKey, Nothing, True, True, True, False, "", False, "", "", "")
                    ElseIf chat.ExtendsArgs.IsPlugin Then
                        fDetail = BrowserHelper.GetPluginDetail(chat.ExtendsArgs)
                        OpenPlugin(chat.ExtendsArgs.Key, fDetail, False)
                    Else
                        If Not chat.ExtendsArgs.ToUser Is Nothing Then OpenChatWindow(chat.ExtendsArgs.ToUser, True, False)
                    End If

                    ' Lets pending UI messages run after each chat reopens, before the next one is
                    ' opened.
                    Application.DoEvents()

                Next

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles drag-and-drop panels only in the default view and only when a tab exists. The
    ''' activate parameter is not read.
    ''' </summary>
    Public Sub DragDropfilePanel(st As Boolean, Optional activate As Boolean = False) Implements IChatTabs.DragDropfilePanel
        Try
            If DEFAULTVIEW = False Then Exit Sub
            If ICHAT_TABS.IsTabExists = False Then Exit Sub
            Dim key As String = ICHAT_TABS.GetActiveChatKey()
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)

            ' When no args exist under the raw active key, the plugin form of that key is tried
            ' before giving up.
            If xArg Is Nothing Then
                xArg = ICHAT_TABS.GetExtendsArg(PluginKey(key))
                If xArg Is Nothing Then Exit Sub
            End If

            If xArg.IsPlugin = False Then
                Dim cform As ChatMaster
                ' Keys containing "conference." are treated as group chats and looked up among the
                ' group chat forms; any other key is looked up among one-to-one chat forms.
                If key.Contains("conference.") Then
                    If ICHAT_TABS.IsGroupChatFormExsits(key) Then
                        cform = ICHAT_TABS.GetGroupChatForm(key)
                    End If
                    If Not cform Is Nothing Then
                        cform.DisableDragControls(xArg, st)
                    End If
                Else
                    If ICHAT_TABS.IsChatFormExsits(key) Then
                        cform = ICHAT_TABS.GetChatForm(key)
                    End If
                    If Not cform Is Nothing Then
                        cform.DisableDragControls(xArg, st)
                    End If
                End If
            Else

                ' Plugin tabs are routed by PluginName to the matching Util form dictionary and
                ' cast to Details. Names that are not listed are ignored.
                Select Case (xArg.PluginName)
                    Case "Mail"
                        Dim f As Details = CType(Util.MailForms(xArg.Key), Details)
                        If Not f Is Nothing Then f.RaiseEnablePanelForDragDrop(st)
                    Case "Announcement"
                        Dim f As Details = CType(Util.AnnouncementForms(xArg.Key), Details)
                        If Not f Is Nothing Then f.RaiseEnablePanelForDragDrop(st)
                    Case "Reminder"
                        Dim f As Details = CType(Util.ReminderForms(xArg.Key), Details)
                        If Not f Is Nothing Then f.RaiseEnablePanelForDragDrop(st)
                    Case "OutputDesk"
                        Dim f As Details = CType(Util.DeskForms(xArg.Key), Details)
                        If Not f Is Nothing Then f.RaiseEnablePanelForDragDrop(st)
                    Case "Task"
                        Dim f As Details = CType(Util.TaskForms(xArg.Key), Details)
                        If Not f Is Nothing Then f.RaiseEnablePanelForDragDrop(st)
                    Case Else

                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Records every open chat in the recent-users list. Rooms and group chats are stored by chat
    ''' key, and one-to-one chats by their peer's UserId. One-to-one chats without a ToUser are
    ''' skipped, and the existence check keeps duplicates out.
    ''' </summary>
    Public Sub SetRecentOpenedChatUsers() Implements IChatTabs.SetRecentOpenedChatUsers
        Try
            Dim chats() As BrowserChat = BrowserChatCollection.GetChats()
            If chats Is Nothing Then Return

            Dim uK As String

            For Each chat As BrowserChat In chats
                If chat.ExtendsArgs.IsChatRoom OrElse chat.ExtendsArgs.IsGroupChat Then
                    uK = chat.Key
                Else
                    If Not chat.ExtendsArgs.ToUser Is Nothing Then
                        uK = chat.ExtendsArgs.ToUser.UserId
                    Else : Continue For
                    End If
                End If
                If Not RecentUsersHelper.CheckRecentUserExists(uK) Then
                    RecentUsersHelper.AddRecentUser(uK)
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes a chat through CloseChat in the default view, or by closing its form directly
    ''' otherwise. It returns True even when closing threw and was logged.
    ''' </summary>
    Public Function QuitChatWindow(chatKey As String) As Boolean Implements IChatTabs.QuitChatWindow
        Try
            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If DEFAULTVIEW Then
                CloseChat(chatForm, GetExtendsArg(chatForm, chatKey), False)
            Else : chatForm.Close()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Tab switching is done by the page script, which receives the current tab's key.
    ''' </summary>
    Public Sub MoveToNextTab(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.MoveToNextTab
        Try
            cForm.webChat.Document.InvokeScript("movetonexttab", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only works when a group chat form exists for the key; the key and image path go to the
    ''' changephoto script, and userName is not used.
    ''' </summary>
    Public Sub ChangeTabTitleAndImage(chatKey As String, userName As String, imgPath As String) Implements IChatTabs.ChangeTabTitleAndImage
        Try
            Dim Cform As ChatMaster = GetGroupChatForm(chatKey)
            If Cform Is Nothing Then Return
            Cform.webChat.Document.InvokeScript("changephoto", New String() {chatKey, imgPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.UpdateAckIcon
        Try
            ' CBit turns the unread-acknowledgement check for this chat into a Short, which is
            ' handed to the showack script as text together with the chat key.
            Dim ack As Short = CBit(AckUnreadMessageCollection.CheckUserExists(xArg.Key))
            cForm.webChat.Document.InvokeScript("showack", New String() {xArg.Key, ack})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shares UpdateAckIcon's logic, so showing and updating the icon behave the same.
    ''' </summary>
    Public Sub ShowAckIcon(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowAckIcon
        UpdateAckIcon(cForm, xArg)
    End Sub

    ''' <summary>
    ''' Re-keys an open one-to-one chat when the user's JID changes. The old key is captured, and
    ''' the form and args are looked up under it, before u.JKey is replaced. Then the form, the
    ''' args, the page markup and both registries are moved to the new bare key.
    ''' </summary>
    Public Sub ChangeChatKey(u As LUser, newJKey As Packet.Jid) Implements IChatTabs.ChangeChatKey
        Try
            Dim oldKey As String = u.Key
            Dim newKey As String = newJKey.Bare

            Dim Cform As ChatMaster = GetChatForm(u.Key)
            If Cform Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = GetExtendsArg(u.Key)
            If xArg Is Nothing Then Return

            u.JKey = newJKey


            ' The form's own send key is replaced only if it still points at this user's old key.
            If Cform._sendKey.Bare = oldKey Then
                Cform._sendKey = newJKey
                Cform.Key = newKey
            End If
            xArg.Key = newKey
            xArg.SendKey = newJKey
            ' The page script renames the tab's DOM using both keys and receives freshly built tab
            ' and header HTML for the user.
            Cform.webChat.Document.InvokeScript("changeuserkey", New String() {oldKey, newKey, GetChatTab(u), GetChatTopInnerHTML(xArg)})

            Dim bChat As BrowserChat = BrowserChatCollection.GetChat(oldKey)
            bChat.Key = newKey

            ' Both registries are re-keyed by removing the old key and adding the same objects
            ' under the new one, so later lookups by the new key find this form and chat.
            Util.ChatForms.Remove(oldKey)
            Util.ChatForms.Add(newKey, Cform)
            BrowserChatCollection.Remove(oldKey)
            BrowserChatCollection.Add(newKey, bChat)

            BrowserHelper.ChangeUserStatus(Cform, u)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In popup view each chat has its own window, so the key picks a one-to-one form first and a
    ''' group form second; an empty key returns Nothing. Other views return the single tabbed form
    ''' whatever key is passed.
    ''' </summary>
    Public Function GetActiveChatWindow(Optional chatkey As String = "") As ChatMaster Implements IChatTabs.GetActiveChatWindow
        Try
            Dim MChatForm As ChatMaster

            If WINDOW_VIEW = WindowViewType.Popup Then
                If String.IsNullOrEmpty(chatkey) = False Then
                    If IsChatFormExsits(chatkey) Then MChatForm = GetChatForm(chatkey)
                    If MChatForm Is Nothing AndAlso IsGroupChatFormExsits(chatkey) Then MChatForm = GetGroupChatForm(chatkey)
                End If
            Else : MChatForm = GetChatForm()
            End If

            Return MChatForm
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

#Region "CHATTAB ICHATTABS"
    Public Sub RemoveBrowserChatCollection(chatKey As String) Implements IChatTabs.RemoveBrowserChatCollection
        Try
            BrowserChatCollection.Remove(chatKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub WebBrowserSizeChanged(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.WebBrowserSizeChanged
        Try
            IBROWSER_WINDOW_VIEW.WebBrowserSizeChanged(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The script reports a match as the string "1". Any other result, a Nothing result or a
    ''' disposed browser gives False, and an exception leaves the Object result as Nothing.
    ''' </summary>
    Public Function HasGalleryElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String) As Object Implements IChatTabs.HasGalleryElement
        Try
            If cForm.webChat.IsDisposed Then Return False
            Dim result As String = cForm.webChat.Document.InvokeScript("hasgalleryelementbyquery", New String() {xArg.Key, elementID})
            If result Is Nothing Then Return False

            Return result.Equals("1")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same contract as HasGalleryElement, but it searches the chat body through the
    ''' haselementbyquery script.
    ''' </summary>
    Public Function HasElement(cForm As ChatMaster, xArg As ExtendsChatArgs, elementID As String) As Object Implements IChatTabs.HasElement
        Try
            If cForm.webChat.IsDisposed Then Return False
            Dim result As String = cForm.webChat.Document.InvokeScript("haselementbyquery", New String() {xArg.Key, elementID})
            If result Is Nothing Then Return False

            Return result.Equals("1")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The script's result is implicitly converted to Short; if the call throws, the function
    ''' returns 0.
    ''' </summary>
    Public Function GetDivCount(cForm As ChatMaster, xArg As ExtendsChatArgs) As Short Implements IChatTabs.GetDivCount
        Try
            Return cForm.webChat.Document.InvokeScript("getdivcount", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The script returns the id of the div at position indx inside this chat, which is then
    ''' resolved to an HtmlElement; Nothing means no div at that index.
    ''' </summary>
    Public Function GetDivElementByIndex(cForm As ChatMaster, xArg As ExtendsChatArgs, indx As Short) As HtmlElement Implements IChatTabs.GetDivElementByIndex
        Try
            Dim x As String = cForm.webChat.Document.InvokeScript("getdiv", New String() {xArg.Key, CStr(indx)})
            If x Is Nothing Then Return Nothing
            Return cForm.webChat.Document.GetElementById(x)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Each chat's message body is a page element whose id is the chat key prefixed with "cb_", so
    ''' key "room1" maps to "cb_room1".
    ''' </summary>
    Public Function GetDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetDocumentBody
        Try
            Return cForm.webChat.Document.GetElementById(String.Format("cb_{0}", xArg.Key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The gallery container follows the same scheme with a "gallery_" prefix, so "room1" maps to
    ''' "gallery_room1".
    ''' </summary>
    Public Function GetGalleryDocumentBody(cForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetGalleryDocumentBody
        Try
            Return cForm.webChat.Document.GetElementById(String.Format("gallery_{0}", xArg.Key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetCompactViewWebTabCSS() As String Implements IChatTabs.GetCompactViewWebTabCSS
        Return IBROWSER_WINDOW_VIEW.GetCompactViewWebTabCSS
    End Function
    Public Function GetBubbleViewWebTabCSS() As String Implements IChatTabs.GetBubbleViewWebTabCSS
        Return IBROWSER_WINDOW_VIEW.GetBubbleViewWebTabCSS
    End Function

    ''' <summary>
    ''' Intentionally has no body; calling it does nothing.
    ''' </summary>
    Public Sub ShowDetailForm(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.ShowDetailForm

    End Sub

    ''' <summary>
    ''' Auto-close handling is left entirely to the browser window view.
    ''' </summary>
    Public Sub AutoCloseTimerElapsed(cForm As ChatMaster, xArg As ExtendsChatArgs) Implements IChatTabs.AutoCloseTimerElapsed
        IBROWSER_WINDOW_VIEW.AutoCloseTimerElapsed(cForm, xArg)
    End Sub

    ''' <summary>
    ''' Forwards to the full overload with the main form and a TabPage that is never assigned;
    ''' isTryToChat is not used.
    ''' </summary>
    Public Sub AddNewTab(fDetail As Plugin.Details, isTryToChat As Boolean, isBlink As Boolean) Implements IChatTabs.AddNewTab
        Try
            Dim nTabPage As TabPage
            AddNewTab(frmMain, nTabPage, fDetail, isBlink)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Details that are not a frmChat are opened as plugins and the method returns. A chat detail
    ''' replaces the existing chat detail panel with a new fill-docked panel placed in the main
    ''' split container's second pane.
    ''' </summary>
    Public Sub AddNewTab(fMain As frmMain, nTabPage As TabPage, fDetail As Plugin.Details, Optional isBlink As Boolean = False) Implements IChatTabs.AddNewTab
        Try
            Dim cForm As ChatMaster = GetChatForm(fDetail.Key)
            Dim isChat As Boolean
            If fDetail.GetType() Is GetType(frmChat) Then isChat = True Else OpenPlugin(fDetail.Key, fDetail, isBlink) : Return
            If isChat OrElse cForm Is Nothing Then
                fMain.DisposeChatDetailPanel()
                frmMain.pnlChatDetail = New PanelEx()
                frmMain.pnlChatDetail.Dock = DockStyle.Fill
                fDetail.Dock = DockStyle.Fill
                frmMain.pnlChatDetail.Controls.Add(fDetail)
                frmMain.pnlChatDetail.BringToFront()
                fMain.stcMain.Panel2.Controls.Add(frmMain.pnlChatDetail)
                ' While maximized the splitter is nudged 2 pixels and moved back, forcing a relayout.
                If fMain.WindowState = FormWindowState.Maximized Then
                    fMain.stcMain.SplitterDistance += 2
                    fMain.stcMain.SplitterDistance -= 2
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while CLOSE_CANCEL is set. For a known key, IsPlugin is cleared on its args
    ''' before closing. With an open form the full CloseChat path runs; without one, only the
    ''' collection entry is removed.
    ''' </summary>
    Public Sub CloseTab(key As String) Implements IChatTabs.CloseTab
        Try
            If CLOSE_CANCEL Then Return

            If BrowserChatCollection.CheckChatExists(key) Then

                Dim xArg As ExtendsChatArgs = GetExtendsArg(key)
                Dim cform As ChatMaster = GetChatForm(key)
                xArg.IsPlugin = False

                If Not cform Is Nothing Then
                    IBROWSER_WINDOW_VIEW.CloseChat(cform, xArg, True)
                Else
                    ICHAT_TABS.RemoveBrowserChatCollection(key)
                End If
            Else
                ' When the key is unknown and no chats remain, the detail panel is disposed and
                ' the chat panel is collapsed to its minimum size.
                If BrowserChatCollection.GetChatsCount = 0 Then
                    frmMain.DisposeChatDetailPanel()
                    frmMain.HideChatPanelWithMinSize(True)
                End If
            End If

        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the existing entry for key if there is one. Otherwise it registers a new plugin
    ''' entry with MessageType -1, a JID created from the key and the form's PluginName. If anything
    ''' throws, the function returns Nothing.
    ''' </summary>
    Public Function AddPlugin(key As String, pluginFrm As Plugin.Details) As BrowserChat Implements IChatTabs.AddPlugin
        Dim bChat As BrowserChat
        Try
            bChat = BrowserChatCollection.GetChat(key)
            If bChat Is Nothing Then
                bChat = New BrowserChat
                bChat.Key = key
                bChat.ExtendsArgs.Key = key
                bChat.ExtendsArgs.SendKey = CreateJID(key)
                bChat.ExtendsArgs.MessageType = -1
                bChat.ExtendsArgs.IsPlugin = True
                bChat.ExtendsArgs.PluginName = pluginFrm.PluginName
                BrowserChatCollection.Add(key, bChat)
            End If
            Return bChat
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region
End Class
