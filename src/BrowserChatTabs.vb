' Part of a chat-tabs class that, on construction, picks a tabbed or popup browser window view
' from the DEFAULTVIEW flag and keeps it in a public field.
Imports System.Timers
Imports OM.Client

Partial Class BrowserChatTabs
    Implements IChatTabs

    Public IBROWSER_WINDOW_VIEW As IBrowserWindowView
    Private _groupChatUsers As New List(Of String)
    Private ReadOnly _lock As New Object()

    Public Sub New()
        Init()
    End Sub

    Public Sub Init() Implements IChatTabs.Init
        ' Each call to Init replaces any view already held.
        If DEFAULTVIEW Then
            IBROWSER_WINDOW_VIEW = New BrowserTabbedWindowView()
        Else
            IBROWSER_WINDOW_VIEW = New BrowserPopupWindowView()
        End If
    End Sub

End Class
