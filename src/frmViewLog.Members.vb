' Event hooks of the View Log window: the keyword box, the user drop-down under it and the log page's mouse and
' selection events; attached when the window is set up, detached when it closes.
Partial Public Class frmViewLog

    Private Sub AddHandlers()
        Try
            AddHandler txtFilterSearch.TBox.KeyDown, AddressOf txtFilterSearch_KeyDown
            AddHandler txtFilterSearch.TBox.GotFocus, AddressOf txtFilterSearch_GotFocus
            AddHandler cboSearchUser.SelectedValue, AddressOf OnUserSearchDropDownSelectedValue
            ' The page DOM exists only where the browser has an engine; without one there is nothing to hook.
            Dim doc As mshtml.HTMLDocumentEvents2_Event = TryCast(webViewLog.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then
                AddHandler doc.ondblclick, AddressOf WebViewLog_mousedoubleclick
                AddHandler doc.onmousedown, AddressOf Webviewlog_mousedown
                AddHandler doc.onclick, AddressOf Webviewlog_mouseclick
                AddHandler doc.onselectionchange, AddressOf WebViewLog_onselectionchange
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler txtFilterSearch.TBox.KeyDown, AddressOf txtFilterSearch_KeyDown
            RemoveHandler txtFilterSearch.TBox.GotFocus, AddressOf txtFilterSearch_GotFocus
            RemoveHandler cboSearchUser.SelectedValue, AddressOf OnUserSearchDropDownSelectedValue
            Dim doc As mshtml.HTMLDocumentEvents2_Event = TryCast(webViewLog.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then
                RemoveHandler doc.ondblclick, AddressOf WebViewLog_mousedoubleclick
                RemoveHandler doc.onmousedown, AddressOf Webviewlog_mousedown
                RemoveHandler doc.onclick, AddressOf Webviewlog_mouseclick
                RemoveHandler doc.onselectionchange, AddressOf WebViewLog_onselectionchange
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
