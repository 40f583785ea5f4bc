' Declares the private SuccessMessageDetail enum for frmMain, naming the fields of a success
' message: company and user identity, profile details, status, per-feature permission switches,
' server details and network settings. Its 47 members take the implicit values 0 through 46 in
' declaration order. Inserting, removing or reordering a member shifts the value of every member
' after it.
Partial Public Class frmMain
    Inherits frmResize

#Region "Enum Definitions"
    Private Enum SuccessMessageDetail
        CompanyID
        UserID
        UserKey
        UserName
        DisplayName
        GroupName
        Gender
        Email
        MobilePhone
        PersonalMessage
        Status
        CompanyName
        Role
        BlockFile
        VoiceServerIP
        IdleMinutes
        ChangePassword
        ChangePhone
        RemoteDesktop
        VoiceChat
        VideoChat
        ConfidenticalMessage
        DisplayMobileStatusOnline
        ChangeProfilePicture
        DisableSignout
        ServerDate
        ServerVersion
        SaveFile
        Buzz
        PreviousGroupChatMessage
        ServerLessCommunication
        SaveLog
        AcknowledgementMessage
        CopyPasteMessage
        CreateChatRoom
        EditDeleteMessage
        IPRange
        NetworkID
        HideUserProfile
        DisplayAllUsersTab
        ChatWindowBackground
        SSLVoipServer
        AudioRecord
        DisableExit
        IsSSLWebApi
        WebApiPort
        CentralLogAllUsers
    End Enum

#End Region

End Class
