''' <summary>
''' Tags option properties with the setting key they are stored under and a big-value flag;
''' SettingsType holds further key names.
''' </summary>
Public Class SettingsAttribute
    Inherits Attribute
    Public Property Type As String
    ''' <summary>
    ''' Among the shown options, only HideGroups sets this to True.
    ''' </summary>
    Public Property IsBigValue As Boolean

End Class


Public Class SettingsType
    Public Const IsMailPopup As String = "ismailpopup"
    Public Const ReadMessageUpdatedDate As String = "ReadMessageUpdatedDate"

End Class
