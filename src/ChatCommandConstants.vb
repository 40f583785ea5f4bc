''' <summary>
''' Holds string constants for a double quote, a space and the at sign.
''' </summary>
Public Class ChatCommandConstants
    Public Const DOUBLE_QUOTES As String = """"
    Public Const SPACE As String = " "
    Public Const [AT] As String = "@"
End Class
