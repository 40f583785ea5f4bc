' OM.User: the presence status of a user in the user list; Description is the text shown for it.
Imports System.ComponentModel

Namespace Global.OM.User
    Partial Public Module ModuleUserInfo
        ''' <summary>
        ''' Several names share one value, and Enum.ToString may give any of the aliases for such a
        ''' value, so statuses should be compared by value, not by name.
        ''' </summary>
        Public Enum UserStatus
            <Description("None")> None = 0
            <Description("None")> NotSet = None
            <Description("Offline")> Offline = 1
            <Description("Idle")> Away = 2
            <Description("Idle")> Idle = Away
            <Description("Busy")> Busy = 3
            <Description("Busy")> DND = Busy
            <Description("Not Here")> NotHere = 4
            <Description("Not Here")> Xa = NotHere
            <Description("Mobile")> Mobile = 5
            <Description("Mobile")> OnlineMobile = Mobile
            <Description("Online")> Online = 6
            <Description("Online")> Available = Online
            <Description("Online")> Online_A = Online
            ''' <summary>
            ''' OfflineMobile has its own value but the "Offline" text, and GetOfflineUsers treats
            ''' it as offline.
            ''' </summary>
            <Description("Offline")> OfflineMobile = 7
            <Description("Offline")> Offline_Mobile = OfflineMobile
            ''' <summary>
            ''' OnlyMobile and MobileActive show "Mobile" but are not equal to Mobile (5).
            ''' </summary>
            <Description("Mobile")> OnlyMobile = 8
            <Description("Mobile")> MobileActive = 9
            <Description("Do Not Disturb")> NonDisturb = 10
            <Description("Hidden")> Hidden = 11
            ''' <summary>
            ''' The only negative value; no member has the value 12.
            ''' </summary>
            <Description("Chat Room")> Chatroom = -1
            <Description("Unknown")> Unknown = 13
            <Description("Disabled")> Disabled = 14
            <Description("Offline Message")> OfflineMessage = 15
            <Description("Going Offline")> GoingOffline = 16
        End Enum
    End Module
End Namespace
