' The framework's names of some of the program's controls, as the chat and log designers create
' them; each is the program's control of the same name.
Namespace Global.OM
    Public Class WebBrowserEx
        Inherits Global.TortaTro.WebBrowserEx
    End Class

    Public Class PanelEx
        Inherits Global.TortaTro.PanelEx
    End Class

    Public Class SplitterEX
        Inherits Global.TortaTro.SplitterEX
    End Class
End Namespace

Namespace Global.OM.CustomClass
    Public Class WebBrowserEx
        Inherits Global.TortaTro.WebBrowserEx
    End Class
End Namespace
