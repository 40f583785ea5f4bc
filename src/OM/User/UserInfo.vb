' OM.User: a user of the list (UserInfo), with its profile (User) and the list user (LUser).
Namespace Global.OM.User
    Public Class UserInfo
        ''' <summary>
        ''' Starts empty and the setter turns Nothing into "", so Status never returns Nothing.
        ''' </summary>
        Private _status As String = String.Empty
        Private _networkID As Short

        Public Property JKey As OM.Packet.Jid
        Public Property Name As String
        Public Property Groupname As String
        Public Property UserStatus As UserStatus
        Public Property PersonalMessage As String
        Public Property PhotoKey As String
        Public Property StatusTime As DateTime
        Public Property Rank As Long

        Public ReadOnly Property DisplayName As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>Bare JID of the user; chats and list rows are keyed by it.</summary>
        Public ReadOnly Property Key As String
            Get
                ' A user without a JID gets an empty key, not Nothing.
                If JKey Is Nothing Then Return String.Empty
                Return JKey.Bare
            End Get
        End Property

        ''' <summary>Numeric user id, the part of the JID before the @.</summary>
        Public ReadOnly Property UserId As Long
            Get
                Dim id As Long
                ' A user part that is not a number leaves the id at 0; for example, "1024@host"
                ' gives 1024, while "abc@host" gives 0.
                If JKey IsNot Nothing AndAlso JKey.User IsNot Nothing Then Long.TryParse(JKey.User, id)
                Return id
            End Get
        End Property

        ''' <summary>Presence show value ("" for available); setting it sets UserStatus to match.</summary>
        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                _status = If(value, String.Empty)
                ' Setting Status also overwrites UserStatus, but setting UserStatus directly
                ' leaves Status as it was.
                UserStatus = StatusFromShow(_status)
            End Set
        End Property

        ''' <summary>Network (IP range) of the user's device; a change raises UserServices.OnNetworkIDChange.</summary>
        Public Property NetworkID As Short
            Get
                Return _networkID
            End Get
            Set(value As Short)
                ' Setting the same value raises no event; otherwise the field is stored before the
                ' event fires, so handlers read the new value.
                If _networkID = value Then Return
                _networkID = value
                UserServices.RaiseEvent_OnNetworkIDChange(Me)
            End Set
        End Property

        Private Shared Function StatusFromShow(show As String) As UserStatus
            ' The match ignores case and surrounding spaces, so " Away " gives Away. Any show
            ' value not listed, including "", falls through to Online.
            Select Case show.Trim.ToLowerInvariant
                Case "away", "idle" : Return UserStatus.Away
                Case "dnd", "busy" : Return UserStatus.Busy
                Case "xa" : Return UserStatus.NotHere
                Case "om_dnd" : Return UserStatus.NonDisturb
                Case "mobile" : Return UserStatus.Mobile
                Case "hidden" : Return UserStatus.Hidden
                Case "offline" : Return UserStatus.Offline
                Case Else : Return UserStatus.Online ' "", normal, chat
            End Select
        End Function

        Public Shared Function GetUser(userId As Long) As LUser
            Return UserCollection.GetUser(userId)
        End Function

        Public Shared Function GetUsers() As UserInfo()
            Return UserCollection.GetUsers()
        End Function
    End Class

    Partial Public Module ModuleUserInfo
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToFullString(ByVal status As UserStatus) As String
            Return Global.TortaTro.Modcommon.ToFullString(status)
        End Function

        ''' <summary>User with the profile details read from the server (vCard).</summary>
        Public Class User
            Inherits UserInfo

            ''' <summary>
            ''' Raised only when a caller invokes RaiseEvent_OnReadInfo.
            ''' </summary>
            Public Event OnReadInfo(ByVal u As User)

            Public Property Gender As String
            Public Property Email As String
            Public Property Phone As String
            Public Property SystemUserName As String
            Public Property HostName As String
            Public Property HostIP As String
            Public Property HostIP4 As String
            Public Property IsReadInfo As Boolean

            Public Sub RaiseEvent_OnReadInfo()
                RaiseEvent OnReadInfo(Me)
            End Sub
        End Class
    End Module

    ''' <summary>User as held in the user list of the signed-in client.</summary>
    Public Class LUser
        Inherits User

        Public Event OnLastStatus(ByVal user As LUser, ByVal statusMessage As String)
        Public Event OnDeviceInfo(ByVal user As LUser, ByVal m As OM.Packet.protocol.client.Message)

        Public Property IsFilterUser As Boolean
        Public Property IsPeerOnline As Boolean
        Public Property IsStatusRequested As Boolean
        Public Property ActiveDevice As String
        Public Property PhotoLetterKey As String

        ''' <summary>
        ''' The received message is passed to OnDeviceInfo handlers as it is.
        ''' </summary>
        Public Sub RaiseEvent_OnDeviceInfo(ByVal m As OM.Packet.protocol.client.Message)
            RaiseEvent OnDeviceInfo(Me, m)
        End Sub
    End Class
End Namespace
