Imports OM.Client

''' <summary>
''' Holds five settable properties and has no logic of its own.
''' </summary>
Public Class SearchPerson
    Public Property Name As String
    Public Property Key As String
    Public Property Rank As Long
    Public Property IsChatRoom As Boolean
    Public Property DepartmentName As String
End Class
