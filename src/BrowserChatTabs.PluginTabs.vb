' Opens plugin panels as tabs inside a browser-hosted chat window and forwards several other tab
' operations to IBROWSER_WINDOW_VIEW. OpenPlugin first finds or creates the chat record for a key.
' It then creates or reuses a chat form, and only for a newly created record injects tab header
' and body HTML into the page. All page changes go through webChat.Document.InvokeScript, so they
' rely on the loaded page defining addtab, addbodycontainer, changetitle and changenetworkicon.
' Most methods here log exceptions instead of rethrowing them.
Imports System.Text
Imports OM
Imports OM.RD
Imports OM.Common
Imports System.Runtime.InteropServices
Imports OM.Client
Imports OM.Plugin
Imports OM.User

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    Public Sub OpenPlugin(ByVal key As String, ByVal pluginFrm As Details, Optional ByVal isBlink As Boolean = False) Implements IChatTabs.OpenPlugin
        Try
            ' A missing chat is created by AddPlugin, and the flag records that its tab HTML still
            ' has to be injected further down.
            Dim target As BrowserChat = BrowserChatCollection.GetChat(key)
            Dim isNewTabCreated As Boolean
            If target Is Nothing Then
                isNewTabCreated = True
                target = AddPlugin(key, pluginFrm)
            End If

            Dim cMaster As ChatMaster
            Dim isNewWindow As Boolean

            ' With no window for this key, a new frmChat is shown and wired to the chat's
            ' arguments. Otherwise the existing form scrolls its active tab to the bottom and
            ' disables dragging for this tab.
            If IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(key) = False Then
                cMaster = New frmChat(pluginFrm)
                frmMain.ShowDetailForm(cMaster, False, False)
                cMaster.AddControlsHandler(target.ExtendsArgs)
                isNewWindow = True
            Else
                cMaster = GetChatForm(key)
                BrowserHelper.SetActiveTabScrollBottom(cMaster, cMaster.GetExtendsArg)
                cMaster.DisableDragControls(target.ExtendsArgs, True)
            End If

            If isNewTabCreated Then
                ' When blinking, the tab is added inactive (isActive receives isBlink = False) and
                ' the saved scroll position is put back, so the visible tab does not jump.
                Dim lastScrollTop As Long = GetActiveTabScrollTop(cMaster)
                AddWebPluginTab(cMaster, target.ExtendsArgs, isBlink = False, pluginFrm)
                If isBlink Then
                    SetActiveTabScrollTop(cMaster, lastScrollTop)
                End If
            End If
            If (target.ExtendsArgs.PluginName = "Announcement") Then
                frmMain.ShowMainformstate()
            End If
            ' Only a window created in this call shows the blinking plugin explicitly.
            If isBlink AndAlso isNewWindow Then
                cMaster.ShowPlugin(target.ExtendsArgs, isBlink)
            End If
        Catch x As Exception
            OM.Common.Func.LogData(x)
        End Try
    End Sub


    Public Sub AddWebPluginTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal pluginFrm As Details)
        Try
            ' If the document is not loaded yet, nothing is injected and no tab appears.
            If cMaster.webChat.Document IsNot Nothing Then
                Dim tabHTML As String = BrowserHelper.GetPluginTab(xArg, pluginFrm)
                ' The same isActive flag also decides whether the body pane gets the 'active'
                ' class.
                cMaster.webChat.Document.InvokeScript("addtab", New String() {xArg.Key, tabHTML, Func.CBit(isActive)})

                Dim bodyHTML As String = GetPluginBody(xArg, pluginFrm, isActive)
                cMaster.webChat.Document.InvokeScript("addbodycontainer", New String() {xArg.Key, bodyHTML})
            End If
        Catch x As Exception
            OM.Common.Func.LogData(x)
        End Try
    End Sub

    Public Function GetPluginBody(ByVal xArg As ExtendsChatArgs, ByVal frm As Details, ByVal isActive As Boolean)
        Try
            Dim sb As New Text.StringBuilder
            ' For key "abc" and active, the result is "<div class='chat-pane active'
            ' id='chat_abc'><div class='panel-body' id='cb_abc'></div></div>". After a logged
            ' exception the function returns Nothing.
            sb.AppendFormat("<div class='chat-pane {1}' id='chat_{0}'>", xArg.Key, IIf(isActive, "active", ""))
            sb.AppendFormat("<div class='panel-body' id='cb_{0}'>", xArg.Key)
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString()
        Catch x As Exception
            OM.Common.Func.LogData(x)
        End Try
    End Function

    Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As Details) Implements IChatTabs.EditDetailScreen
        IBROWSER_WINDOW_VIEW.EditDetailScreen(oldKey, frm)
    End Sub

    Public Function GetTabPagesCount() As Short Implements IChatTabs.GetTabPagesCount
        Return BrowserChatCollection.GetChatsCount()
    End Function

    Public Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.EndVoiceRequestTimer
        IBROWSER_WINDOW_VIEW.EndVoiceRequestTimer(cForm, xArg)
    End Sub

    Public Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.EndOrangeTimer
        IBROWSER_WINDOW_VIEW.EndOrangeTimer(cForm, xArg)
    End Sub

    Public Sub ChangePluginTabTitle(ByVal key As String, ByVal title As String, ByVal newKey As String, ByVal frm As Details) Implements IChatTabs.ChangePluginTabTitle
        Try
            ' Titles change only when the key stays the same. A renamed "NewNote" key is routed to
            ' EditDetailScreen, and other renamed keys are ignored.
            If (key <> newKey) Then
                If key = "NewNote" Then
                    ICHAT_TABS.EditDetailScreen(key, frm)
                End If
            Else
                Dim cMaster As ChatMaster = GetChatForm(newKey)
                If cMaster IsNot Nothing Then
                    cMaster.webChat.Document.InvokeScript("changetitle", New String() {newKey, title})
                End If
            End If
        Catch x As Exception
            OM.Common.Func.LogData(x)
        End Try
    End Sub

    Public Sub ChangeNetworkIcon(ByVal cForm As ChatMaster, ByVal u As OM.User.UserInfo) Implements IChatTabs.ChangeNetworkIcon

        Try
            ' Missing or disposed forms are skipped. The script receives the user key, the network
            ' id and the name IPRangeHelper resolves for it.
            If cForm IsNot Nothing AndAlso cForm.IsDisposed = False Then
                cForm.webChat.Document.InvokeScript("changenetworkicon", New String() {u.Key, u.NetworkID, IPRangeHelper.GetNerworkName(u.NetworkID)})

            End If
        Catch x As Exception
            OM.Common.Func.LogData(x)
        End Try
    End Sub

End Class
