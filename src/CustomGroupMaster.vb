' Looks up a custom group by id and raises OnEditCusGroup with its id and name; if the lookup
' throws or returns Nothing, the exception is logged and no event is raised.
Imports OM.OMDB.DTO
Imports TortaTro.Modcommon
Imports OM.Common.Func


Public Class CustomGroupMaster
    Public Event OnEditCusGroup(ByVal customGroupId As Long, customGroupName As String)
    Public Sub EditCusGroup(ByVal customGroupId As Long)
        Try
            Dim objCustomGroup As CustomGroup = OMDB.GetCustomGroup(customGroupId)
            RaiseEvent OnEditCusGroup(customGroupId, objCustomGroup.CustomGroupName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

 
End Class
