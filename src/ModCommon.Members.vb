' Modcommon's member that frmMain's IPluginHost.AlertNewPluginMessage calls.
Partial Public Module Modcommon

    ''' <summary>
    ''' A plugin's new message for its chat tab: an inactive tab gets the new-message mark and the
    ''' window flashes.
    ''' </summary>
    Public Sub AlertNewPluginMessage(ByVal key As String)
        Try
            Dim cForm As ChatMaster = GetChatForm(key)
            If cForm Is Nothing Then Exit Sub
            If ICHAT_TABS.GetActiveChatKey() <> key Then ICHAT_TABS.ChangeToInActiveTabColor(key)
            FlashBeginChatAlways(cForm.Handle.ToInt64())
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Module
