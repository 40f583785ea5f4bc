''' <summary>
''' Names four window layouts; SINGLE needs brackets because Single is a Visual Basic keyword.
''' </summary>
NotInheritable Friend Class WindowView
    Public Const TABBED As String = "Tabbed"
    Public Const TILES As String = "Tiles"
    Public Const POPUP As String = "Popup"
    Public Const [SINGLE] As String = "Single"
End Class
