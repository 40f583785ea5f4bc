' Program-wide events: a user's or room's photo changed, the Office Wall count, a key for the search box, a
' download finished.
Public Module EventHandlers
    ''' <summary>
    ''' These are module events, so every subscriber in the program hears each change, whichever
    ''' window raised it.
    ''' </summary>
    Public Delegate Sub SetUserPhotoEventHandler(userID As Long, photo As Image)
    Public Delegate Sub SetRoomPhotoEventHandler(roomKey As String, photo As Image, photoPath As String)

    ''' <summary>
    ''' Raising an event that has no handlers does nothing, so the Raise methods may be called
    ''' before any form subscribes.
    ''' </summary>
    Public Event SetUserPhoto As SetUserPhotoEventHandler
    Public Event SetRoomPhoto As SetRoomPhotoEventHandler
    Public Event SetWallNotificationCount(args As WallNotificationCountArgs)
    Public Event SearchBoxFocus(isAlt As Boolean, isControl As Boolean, isShift As Boolean, keyCode As Keys)
    ''' <summary>
    ''' FinishedDownloadFile hands the download's message to its handlers;
    ''' HtmlHelper.OpenFile(Message) has the matching signature and opens the path held in the body.
    ''' </summary>
    Public Event FinishedDownloadFile(m As OM.Packet.protocol.client.Message)

    Public Sub RaiseSetUserPhoto(userID As Long, photo As Image)
        RaiseEvent SetUserPhoto(userID, photo)
    End Sub

    Public Sub RaiseSetRoomPhoto(roomKey As String, photo As Image, photoPath As String)
        RaiseEvent SetRoomPhoto(roomKey, photo, photoPath)
    End Sub

    Public Sub RaiseSearchBoxFocus(isAlt As Boolean, isControl As Boolean, isShift As Boolean, keyCode As Keys)
        RaiseEvent SearchBoxFocus(isAlt, isControl, isShift, keyCode)
    End Sub

    Public Sub RaiseFinishedDownloadFile(m As OM.Packet.protocol.client.Message)
        RaiseEvent FinishedDownloadFile(m)
    End Sub
End Module
