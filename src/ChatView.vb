''' <summary>
''' Names the two chat layouts, Compact and Bubble, as text values.
''' </summary>
NotInheritable Friend Class ChatView
    Public Const COMPACT As String = "Compact"
    Public Const BUBBLE As String = "Bubble"
End Class
