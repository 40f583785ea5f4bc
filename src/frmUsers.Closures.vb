' Holds captured state for predicate methods that frmUsers passes as filters over chat keys, room
' keys, recent logs, users and DataRows. Each closure class keeps the values a filter compares
' against in public fields, and its Friend functions read those fields on every call. The fields
' must therefore be set before a filter runs, and changing them afterwards changes what later
' calls match. Copy constructors share the other instance's references, and passing Nothing leaves
' every field at its default. The DataRow filters match a key only when it sits between two
' separators in the "cellgrid" column, so a partial key does not match.
Imports TortaTro.GeneralFunctions
Imports TortaTro.Utils
Imports OM.Extensions
Imports System.Data.SqlClient
Imports System.Resources
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class ChatKeysClosure

        ''' <summary>
        ''' Keys and KeyIndex together pick the current key, and each *OfCurrentKey filter compares
        ''' against Keys(KeyIndex), so advancing KeyIndex points the same instance at the next key.
        ''' </summary>
        Public Keys As List(Of String)
        Public KeyIndex As Integer
        Public ChatRoom As OM.OMDB.DTO.ChatRoom
        Public MessageId As String

        ''' <summary>
        ''' Fields are copied by reference, so the new instance shares the same Keys list and
        ''' ChatRoom object with other.
        ''' </summary>
        Public Sub New(other As ChatKeysClosure)
            If other IsNot Nothing Then
                Keys = other.Keys
                KeyIndex = other.KeyIndex
                ChatRoom = other.ChatRoom
                MessageId = other.MessageId
            End If
        End Sub

        ''' <summary>
        ''' Returns True when k is absent from Keys, and Keys must not be Nothing.
        ''' </summary>
        Friend Function IsNotInList(k As String) As Boolean
            Return Not Keys.Contains(k)
        End Function

        ''' <summary>
        ''' KeyIndex must be a valid index into Keys, or this throws ArgumentOutOfRangeException.
        ''' </summary>
        Friend Function IsRecentLogOfCurrentKey(log As OM.OMDB.DTO.RecentLog) As Boolean
            Return log.GroupChatKey = Keys(KeyIndex)
        End Function

        Friend Function IsChatRoomOfCurrentKey(c As OM.OMDB.DTO.ChatRoom) As Boolean
            Return c.ChatRoomKey = Keys(KeyIndex)
        End Function

        ''' <summary>
        ''' ChatRoom must be set before this filter runs.
        ''' </summary>
        Friend Function IsUserOfChatRoom(c As OM.OMDB.DTO.ChatRoomUser) As Boolean
            Return c.ChatRoomID = ChatRoom.ChatRoomID
        End Function

        Friend Function IsGroupChatUserOfCurrentKey(g As OM.OMDB.DTO.GroupChatUser) As Boolean
            Return g.GroupChatKey = Keys(KeyIndex)
        End Function

        Friend Function IsUserLogOfCurrentKey(g As OM.OMDB.DTO.UserLog) As Boolean
            Return g.GroupChatKey = Keys(KeyIndex)
        End Function

        Friend Function IsRecentLogOfMessage(log As OM.OMDB.DTO.RecentLog) As Boolean
            Return log.MessageID = MessageId
        End Function
    End Class

    Friend NotInheritable Class RoomKeysClosure
        ''' <summary>
        ''' Must be assigned before IsNotRoomKey runs, because that filter calls Contains on this
        ''' array.
        ''' </summary>
        Public RoomKeys() As String 'roomkeys

        Public Sub New(other As RoomKeysClosure)
            If other IsNot Nothing Then
                RoomKeys = other.RoomKeys
            End If
        End Sub

        Friend Function IsNotRoomKey(c As String) As Boolean
            Return Not RoomKeys.Contains(c)
        End Function
    End Class

    Friend NotInheritable Class UserClosure
        Public User As LUser

        Public Sub New(other As UserClosure)
            If other IsNot Nothing Then
                User = other.User
            End If
        End Sub

        Friend Function IsRecentLogOfUser(log As OM.OMDB.DTO.RecentLog) As Boolean
            ' The equality yields a nullable Boolean, so when log.UserID is Nothing the result has
            ' no value and .Value throws InvalidOperationException. User must also be set.
            Return (log.UserID = User.UserId).Value
        End Function
    End Class

    Friend NotInheritable Class UserGroupChatClosure
        Public UserId As Long
        Public GroupChatKey As String
        Public UserFilter As Func(Of OM.OMDB.DTO.RecentLog, Boolean)
        Public GroupChatFilter As Func(Of OM.OMDB.DTO.RecentLog, Boolean)

        ''' <summary>
        ''' Only UserId and GroupChatKey are copied, so UserFilter and GroupChatFilter start as
        ''' Nothing in the new instance.
        ''' </summary>
        Public Sub New(other As UserGroupChatClosure)
            If other IsNot Nothing Then
                UserId = other.UserId
                GroupChatKey = other.GroupChatKey
            End If
        End Sub

        Friend Function IsRecentLogOfUser(u As OM.OMDB.DTO.RecentLog) As Boolean
            ' This is the same nullable comparison as in UserClosure, so a log with no UserID
            ' makes .Value throw.
            Return (u.UserID = UserId).Value
        End Function

        Friend Function IsRecentLogOfGroupChat(u As OM.OMDB.DTO.RecentLog) As Boolean
            Return u.GroupChatKey = GroupChatKey
        End Function
    End Class

    Friend NotInheritable Class CellKeyClosure
        Public Key As String
        Public Form As frmUsers

        Friend Function RowContainsKey(r As DataRow) As Boolean
            ' Wrapping Key in TXTSEPARATOR on both sides makes this a whole-token match. With Key
            ' "K1", a cellgrid holding separator, K1, separator matches, but one holding only K12
            ' does not. A row whose cellgrid is Nothing throws here.
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & Key & Form.TXTSEPARATOR)
        End Function
    End Class

    Friend NotInheritable Class UserCellKeyClosure
        Public Key As String
        Public Form As frmUsers

        Friend Function IsUserRowFirst(r As DataRow) As Boolean
            ' Passes only rows that hold Key as a token and also hold a "U" or "OU" token, with
            ' every token wrapped in separators in the same way.
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & Key & Form.TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "U" & Form.TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "OU" & Form.TXTSEPARATOR))
        End Function

        Friend Function IsUserRowSecond(r As DataRow) As Boolean
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & Key & Form.TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "U" & Form.TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "OU" & Form.TXTSEPARATOR))
        End Function
    End Class

    Friend NotInheritable Class UserCellClosure
        Public Key As String
        Public Form As frmUsers

        Friend Function IsUserRowFirst(r As DataRow) As Boolean
            ' Applies the same token tests as UserCellKeyClosure, reading Key and Form from this
            ' instance.
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & Key & Form.TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "U" & Form.TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "OU" & Form.TXTSEPARATOR))
        End Function

        Friend Function IsUserRowSecond(r As DataRow) As Boolean
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & Key & Form.TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "U" & Form.TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & "OU" & Form.TXTSEPARATOR))
        End Function
    End Class

    Friend NotInheritable Class PairCellKeyClosure
        Public FirstKey As String
        Public SecondKey As String
        Public Form As frmUsers

        Friend Function RowContainsBoth(r As DataRow) As Boolean
            ' Passes only rows that hold both keys as separate tokens, in either order. If
            ' FirstKey equals SecondKey, a single occurrence satisfies both tests.
            Return r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & FirstKey & Form.TXTSEPARATOR) AndAlso r.Field(Of String)("cellgrid").Contains(Form.TXTSEPARATOR & SecondKey & Form.TXTSEPARATOR)
        End Function
    End Class

    Friend NotInheritable Class RowKeyClosure
        Public Key As String

        Friend Function RowContainsKey(row As DataRow) As Boolean
            ' Reads the first column through late binding and searches for Key between pipe
            ' characters, so Key "42" matches "a|42|b" but not "a|421|b". CBool converts the
            ' late-bound result to Boolean.
            Return CBool(row(0).Contains(String.Format("|{0}|", Key)))
        End Function
    End Class

    ''' <summary>
    ''' These are signatures for subs with no return value, and any method with matching parameters,
    ''' such as one taking a room name and key, can be bound to them.
    ''' </summary>
    Public Delegate Sub DelegateDeleteChatRoom(roomName As String, roomKey As String)
    Public Delegate Sub SetStyleSheetEventHandler(wBrowser As System.Windows.Forms.WebBrowser)
    Public Delegate Sub TabChangedEventHandler()

End Class
