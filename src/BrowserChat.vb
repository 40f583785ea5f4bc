' Wraps one chat's key, form, active flag and extended arguments, and sets up its browser tab:
' AddTab registers it, LoadInitMessages fills it, LoadSettings applies settings.
Imports OM.Common
Imports OM.Packet
Imports OM.Client

Public Class BrowserChat
    Public Key As String
    Public ChatForm As ChatMaster
    Public IsActive As Boolean
    Public ExtendsArgs As New ExtendsChatArgs

    Public Sub AddTab(ByVal isActive As Boolean)
        Try
            ' Any exception from adding the tab is discarded without logging.
            ICHAT_TABS.AddWebChatTab(ChatForm, ExtendsArgs, isActive)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LoadInitMessages(ByVal isActive As Boolean)
        Try
            If ExtendsArgs.IsGroupChat AndAlso Not ExtendsArgs.IsPluginGroupChat Then
                ChatForm.GetGroupChatLogforRecentTab(ExtendsArgs)
            Else
                ChatForm.DisplayInitialMessage(ExtendsArgs, isActive)
                ChatForm.InsertTopLoadingImage(ExtendsArgs)
            End If
            ' Runs after either branch, so the scroll listener script is attached whichever
            ' initial content was loaded.
            ChatForm.webChat.Document.InvokeScript("setScrollListener")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub LoadSettings()
        Try
            ' Only chat rooms refresh the notification setting and tab image; the group settings
            ' and ack icon below apply to every chat.
            If ExtendsArgs.IsChatRoom Then
                ExtendsGroupChat.SetChatRoomNotification(ExtendsArgs)
                ICHAT_TABS.ChangeNotificationImage(ChatForm, ExtendsArgs)
            End If
            ExtendsGroupChat.SetGroupChatSettingsInInterval(ChatForm, ExtendsArgs)
            ICHAT_TABS.ShowAckIcon(ChatForm, ExtendsArgs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
