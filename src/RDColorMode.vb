''' <summary>
''' Names three color depths, 16, 24 and 32 bit, as text values.
''' </summary>
NotInheritable Friend Class RDColorMode
    Public Const Color_16 As String = "16-bit colors"
    Public Const Color_24 As String = "24-bit colors"
    Public Const Color_32 As String = "32-bit colors"
End Class
