' Users whose status changes the user asked to be alerted about; the periodic processing of synced history; the
' file of message ids already synced; the sound devices that passed the voice test.
Imports OM.Common

Public NotInheritable Class AlertUserStatusChange
    Private Shared ReadOnly _users As New HashSet(Of Long)

    Public Shared Sub AddUser(userID As Long)
        SyncLock _users
            _users.Add(userID)
        End SyncLock
    End Sub

    Public Shared Sub RemoveUser(userID As Long)
        SyncLock _users
            _users.Remove(userID)
        End SyncLock
    End Sub

    Public Shared Function CheckUserExists(userID As Long) As Boolean
        SyncLock _users
            Return _users.Contains(userID)
        End SyncLock
    End Function
End Class

''' <summary>While signed in, processes the queue of synced history messages once a minute.</summary>
Public NotInheritable Class SyncLog
    Private Shared _timer As Threading.Timer

    Public Shared Sub StartTimer()
        StopTimer()
        _timer = New Threading.Timer(AddressOf OnTick, Nothing, 60000, 60000)
    End Sub

    Public Shared Sub StopTimer()
        If _timer IsNot Nothing Then
            _timer.Dispose()
            _timer = Nothing
        End If
    End Sub

    Private Shared Sub OnTick(state As Object)
        If ChatLogHelper.QueueCount() > 0 Then ChatLogHelper.TreadProcessQueue()
    End Sub
End Class

''' <summary>Ids (one a line) of the messages saved as they came (not by the history sync), in the temporary folder: the
''' next sync batch leaves them out (ChatLogHelper.TrimSyncLogs), so a message is not saved twice.</summary>
Public NotInheritable Class SyncMessageLog
    Private Shared ReadOnly _lock As New Object

    Private Shared Function FilePath() As String
        Return IO.Path.Combine(TEMP_PATH, "syncmessages.log")
    End Function

    Public Shared Sub Add(messageID As String)
        If String.IsNullOrEmpty(messageID) Then Exit Sub
        SyncLock _lock
            IO.File.AppendAllText(FilePath(), messageID & vbCrLf)
        End SyncLock
    End Sub

    Public Shared Function Read() As String
        Dim path As String = FilePath()
        If Not IO.File.Exists(path) Then Return String.Empty
        Return IO.File.ReadAllText(path)
    End Function

    Public Shared Sub DeleteFile()
        Dim path As String = FilePath()
        If IO.File.Exists(path) Then IO.File.Delete(path)
    End Sub
End Class

''' <summary>Tests the chosen sound devices; the ones that pass are kept as the "success" voice options.</summary>
Public NotInheritable Class ValidateDevice
    Public Shared Sub SetValidDevice(duplex As Boolean, echoCancel As Boolean, inputDeviceID As Integer, outputDeviceID As Integer)
        Dim rd As New OM.RD.RemoteDesktop()
        rd.Init()
        Dim reason As String = String.Empty
        Dim passed As Boolean = rd.TestVoiceChat(inputDeviceID, outputDeviceID, echoCancel, reason)
        rd.CloseTestVoiceChat()
        If Not passed Then
            Func.LogData("ValidateDevice: " & reason)
            Exit Sub
        End If
        Dim opt As VoiceChatSuccessDeviceOptions = UserSettings.GetVoiceChatSuccessDeviceOptions()
        opt.successduplex = duplex
        opt.successInputDeviceID = inputDeviceID.ToString()
        opt.successOutputDeviceID = outputDeviceID.ToString()
        opt.successInputDeviceName = OM.RD.RemoteDesktop.SoundinputDev1(inputDeviceID)
        opt.successOutputDeviceName = OM.RD.RemoteDesktop.SoundoutputDev1(outputDeviceID)
        UserSettings.SetVoiceChatSuccessDeviceOptions(opt)
    End Sub
End Class
