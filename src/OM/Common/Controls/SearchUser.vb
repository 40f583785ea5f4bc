' One entry picked in a UserSelectionTextBox: a user, a department or a custom group.
Namespace Global.OM.Common

    Public Class SearchUser
        Public Property Name As String
        Public Property UserKey As String
        Public Property IsGroup As Boolean
        Public Property IsCustomGroup As Boolean
        Public Property Role As String
        Public Property CanDelete As Boolean = True

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
