' Base form of the user pickers: reports the picked users (names and keys joined with ";") and its closing.
Namespace Global.OM.Common

    Public Class SelectedUsersMaster
        Inherits Form

        Public Event OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Public Event OnClose(ByVal fUsers As SelectedUsersMaster)

        ''' <summary>Called by a picker when the user confirms the selection.</summary>
        Protected Sub RaiseSelectedUsers(ByVal displayNames As String, ByVal userKeys As String)
            RaiseEvent OnSelectedUsers(Me, displayNames, userKeys)
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            If Not Disposing AndAlso Not IsDisposed Then RaiseEvent OnClose(Me)
        End Sub

    End Class

End Namespace
