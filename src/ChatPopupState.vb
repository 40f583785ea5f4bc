''' <summary>
''' Names three ways a chat popup can appear, as text values.
''' </summary>
NotInheritable Friend Class ChatPopupState
    Public Const ALWAYS_ON_TOP As String = "Always on Top"
    Public Const IN_MINIMIZED_STATE As String = "In Minimized State"
    Public Const NON_DISTURB_DISPLAY As String = "Non-Disturb Display"
End Class
