' Page event hooks of the wall image viewer: the right click on the image opens its copy/save menu.
Partial Public Class WallImagePopup

    Private Sub AddHandlers()
        Try
            ' The page DOM exists only where the browser has an engine; without one there is nothing to hook.
            Dim doc As mshtml.HTMLDocumentEvents2_Event = TryCast(webImage.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then AddHandler doc.onmousedown, AddressOf WebBrowser_MouseDown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            Dim doc As mshtml.HTMLDocumentEvents2_Event = TryCast(webImage.Document?.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then RemoveHandler doc.onmousedown, AddressOf WebBrowser_MouseDown
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
