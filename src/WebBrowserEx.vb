' WebBrowser used for the chat, log and notification pages; drops and script errors are kept inside the page.
Public Class WebBrowserEx
    Inherits WebBrowser

    Public Sub New()
        AllowWebBrowserDrop = False
        ScriptErrorsSuppressed = True
    End Sub

    ' The windows dispose their page browser with Dispose(True): the full Dispose; False frees only the engine.
    Public Overloads Sub Dispose(disposing As Boolean)
        If disposing Then
            MyBase.Dispose()
        Else
            MyBase.Dispose(False)
        End If
    End Sub

End Class
