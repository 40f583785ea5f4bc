' The names under which the view-log designer creates some of the program's controls; each is the program's
' control of the same name.
Namespace Global.OMControls
    Public Class FlatTextBox
        Inherits Global.TortaTro.FlatTextBox
    End Class

    Public Class SplitterBorderlessEx
        Inherits Global.TortaTro.SplitterBorderlessEx
    End Class

    Public Class UserSearchListDropdown
        Inherits Global.TortaTro.UserSearchListDropdown
    End Class
End Namespace
