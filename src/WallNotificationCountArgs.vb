' Arguments of the Office Wall notification count event.
Public Enum WallNotificationCountType
    Parent = 0
    [Object] = 1
End Enum

Public Class WallNotificationCountArgs
    Inherits EventArgs
    Public Property Type As WallNotificationCountType
    Public Property Count As Integer
    Public Property PostID As String
    Public Property Actioncode As String
    Public Property NotificationType As String
End Class
