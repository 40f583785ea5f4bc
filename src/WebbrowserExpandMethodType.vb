''' <summary>
''' Lists four lowercase expand units, character, word, sentence and textedit, as string constants.
''' </summary>
NotInheritable Friend Class WebbrowserExpandMethodType
    Public Const CHARACTER As String = "character"
    Public Const WORD As String = "word"
    Public Const SENTENCE As String = "sentence"
    Public Const TEXTEDIT As String = "textedit"
End Class
