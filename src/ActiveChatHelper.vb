''' <summary>
''' SetActiveKey only writes FCHAT_KEY while it is empty, so the first key set while inactive is
''' kept.
''' </summary>
Public Class ActiveChatHelper

    'insert or update active chat
    Public Shared Sub SetActiveKey(ByVal key As String, Optional isActiveChatTab As Boolean = True)
        'Added to avoid the chat tab with notification not clearing when the main window is active but the tab is not selected
        If Not WinMod.IsActiveMainWindow OrElse Not isActiveChatTab Then
            'added to remove blink if window is inactive
            If String.IsNullOrEmpty(FCHAT_KEY) Then _
                FCHAT_KEY = key
        End If
    End Sub

End Class
