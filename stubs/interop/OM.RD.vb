' Stand-in for the remote desktop / voice / video library OM.RD (its engine and devices are not available here):
' a session object that keeps the state the chat windows read and raises the events they listen to.
Imports NAudio.Wave

Namespace Global.OM.RD
    Public Enum UpdateRDType
        All = 0
        MasterVolumn = 1
        ActivationLevel = 2
    End Enum

    Public Enum UpdateSoundSystem
        Automatic = 0
        Manual = 1
    End Enum

    ''' <summary>Where the library keeps its files; set once at sign-in.</summary>
    Public NotInheritable Class RemoteDesktopSettings
        Public Shared Property Host As Form
        Public Shared Property OMPath As String
        Public Shared Property TempPath As String

        Public Shared Sub Init(host As Form, omPath As String, tempPath As String)
            RemoteDesktopSettings.Host = host
            RemoteDesktopSettings.OMPath = omPath
            RemoteDesktopSettings.TempPath = tempPath
        End Sub
    End Class

    ''' <summary>The video window of a call.</summary>
    Public Class VideoDialog
        Public Property IsDetached As Boolean
        Public Event Detached()

        Public Sub detachwindow()
            IsDetached = True
            RaiseEvent Detached()
        End Sub
    End Class

    ''' <summary>
    ''' One remote desktop, voice or video session with a peer in a channel. With no media engine here the session
    ''' never carries media: it records what was asked, reports nobody else in the channel and ends by CloseClient.
    ''' </summary>
    Public Class RemoteDesktop
        Public Delegate Sub rdcloseEventHandler(str As String, sender As Boolean, rdboth As Boolean)
        Public Delegate Sub updateRDIconEventHandler()
        Public Delegate Sub VoiceOrVideoTerminateEventHandler()
        Public Delegate Sub OnMuteMicEventHandler(muted As Boolean)
        Public Delegate Sub OnVoiceChatCallEventHandler()
        Public Delegate Sub OnCloseVideoPopupEventHandler(closed As Boolean)
        Public Delegate Sub VideoDetachEventHandler()
        Public Delegate Sub VideodlgShowEventHandler()
        Public Delegate Sub UserJoinVideochatEventHandler(userName As String)
        Public Delegate Sub UserLeftVideochatEventHandler(userName As String)
        Public Delegate Sub UserJoinVoicechatEventHandler(userName As String)
        Public Delegate Sub UserLeftVoicechatEventHandler(userName As String)
        Public Delegate Sub CancelVideoEventHandler(userName As String)
        Public Delegate Sub UpdateVideoDeviceEventHandler()
        Public Delegate Sub SendLocalVideoEventHandler()

        Public Event rdclose As rdcloseEventHandler
        Public Event updateRDIcon As updateRDIconEventHandler
        Public Event VoiceOrVideoTerminate As VoiceOrVideoTerminateEventHandler
        Public Event OnMuteMic As OnMuteMicEventHandler
        Public Event OnVoiceChatCall As OnVoiceChatCallEventHandler
        Public Event OnCloseVideoPopup As OnCloseVideoPopupEventHandler
        Public Event VideoDetach As VideoDetachEventHandler
        Public Event VideodlgShow As VideodlgShowEventHandler
        Public Event UserJoinVideochat As UserJoinVideochatEventHandler
        Public Event UserLeftVideochat As UserLeftVideochatEventHandler
        Public Event UserJoinVoicechat As UserJoinVoicechatEventHandler
        Public Event UserLeftVoicechat As UserLeftVoicechatEventHandler
        Public Event CancelVideo As CancelVideoEventHandler
        Public Event UpdateVideoDevice As UpdateVideoDeviceEventHandler
        Public Event SendLocalVideo As SendLocalVideoEventHandler

        ''' <summary>Last local video frame (none without a camera engine).</summary>
        Public Shared Property VideoBmp As Bitmap
        Public Shared ReadOnly VideoDevices As New Dictionary(Of String, String)
        Public Shared ReadOnly captureformats As New Dictionary(Of String, String)
        Public Shared ReadOnly SoundinputDev1 As New Dictionary(Of Integer, String)
        Public Shared ReadOnly SoundoutputDev1 As New Dictionary(Of Integer, String)

        Private ReadOnly _users As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _popupShown As Boolean
        Private _statusPopup As Boolean

        Public ReadOnly Property dlgv As New VideoDialog
        Public Property Senderr As Boolean
        Public Property Sendername As String = String.Empty
        Public Property Jchannel As String = String.Empty
        Public Property RemoteDesktop As Boolean
        Public Property Voicechat As Boolean
        Public Property Videochat As Boolean
        Public Property RDBoth As Boolean
        Public Property IsGroupChat As Boolean
        Public Property MasterVolume As Short
        Public Property ActivationLevel As Short
        Public Property IsMuted As Boolean

        ''' <summary>Reads the sound devices of the machine into SoundinputDev1/SoundoutputDev1 (empty where there are none).</summary>
        Public Sub Init()
            SyncLock SoundinputDev1
                SoundinputDev1.Clear()
                SoundoutputDev1.Clear()
                Try
                    For i As Integer = 0 To WaveIn.DeviceCount - 1
                        SoundinputDev1(i) = WaveIn.GetCapabilities(i).ProductName
                    Next
                    For i As Integer = 0 To WaveOut.DeviceCount - 1
                        SoundoutputDev1(i) = WaveOut.GetCapabilities(i).ProductName
                    Next
                Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                    ' no sound device layer on this machine
                End Try
            End SyncLock
        End Sub

        ''' <summary>Refreshes the camera list (none without a camera engine) and tells the listeners.</summary>
        Public Sub GetVideodevices()
            VideoDevices.Clear()
            captureformats.Clear()
            RaiseEvent UpdateVideoDevice()
        End Sub

        ''' <summary>First camera as "camera|formatkey|format"; empty when there is no camera.</summary>
        Public Function InitializeVideodevicesfirst() As String
            GetVideodevices()
            If VideoDevices.Count = 0 Then Return String.Empty
            Return VideoDevices.Keys.First()
        End Function

        Public Sub ConnectToServer(isSsl As Boolean, serverIP As String, isSender As Boolean, myName As String, peerName As String,
                                   channel As String, Optional isRemoteDesktop As Boolean = False, Optional isVideo As Boolean = False,
                                   Optional isVoice As Boolean = False, Optional isBoth As Boolean = False, Optional isGroupChat As Boolean = False,
                                   Optional userCount As Integer = 0, Optional option13 As String = "", Optional isNewServer As Boolean = False)
            Senderr = isSender
            Sendername = If(peerName, String.Empty)
            Jchannel = If(channel, String.Empty)
            RemoteDesktop = isRemoteDesktop
            Videochat = isVideo
            Voicechat = isVoice
            RDBoth = isBoth
            Me.IsGroupChat = isGroupChat
        End Sub

        ''' <summary>True while another user than this one is in the channel.</summary>
        Public Function CheckUsersInChannel(includeWaiting As Boolean) As Boolean
            Return _users.Count > 0
        End Function

        Public Sub ActivatePopup(muteTag As String, video As Boolean, voice As Boolean, remote As Boolean, Optional tag As String = "")
            _popupShown = True
        End Sub

        Public Sub DeActivatePopup()
            _popupShown = False
        End Sub

        Public Sub ChangeVoicechatPopup(muteTag As String, voiceChatTag As String)
            IsMuted = String.Equals(muteTag, "M", StringComparison.OrdinalIgnoreCase)
            RaiseEvent OnMuteMic(IsMuted)
        End Sub

        Public Sub SetStatusPopup(shown As Boolean)
            _statusPopup = shown
        End Sub

        Public Function CheckVideoIconPopup() As Boolean
            Return Videochat AndAlso _popupShown AndAlso Not _statusPopup
        End Function

        ''' <summary>Ends the session of the given kind (RD, V, VC) and tells the listeners.</summary>
        Public Sub CloseClient(kind As String)
            _users.Clear()
            Dim wasRD As Boolean = RemoteDesktop
            RemoteDesktop = False
            Voicechat = False
            Videochat = False
            _popupShown = False
            If wasRD Then RaiseEvent rdclose(kind, Senderr, RDBoth) Else RaiseEvent VoiceOrVideoTerminate()
        End Sub

        Public Sub UpdateSoundSettings()
            RaiseEvent updateRDIcon()
        End Sub

        Public Sub UpdateMasterVolumn(value As Short)
            MasterVolume = value
        End Sub

        Public Sub UpdateActivationLevel(value As Short)
            ActivationLevel = value
        End Sub

        Public Sub UpdateRemoteDesktopSettings()
            RaiseEvent updateRDIcon()
        End Sub

        Public Sub UpdateVideoSettings()
            GetVideodevices()
        End Sub

        ''' <summary>Loop-back test of the sound devices: fails here with the reason when a device is missing.</summary>
        Public Function TestVoiceChat(inputDeviceID As Integer, outputDeviceID As Integer, echoCancel As Boolean, ByRef reason As String) As Boolean
            If Not SoundinputDev1.ContainsKey(inputDeviceID) Then
                reason = "No sound input device"
                Return False
            End If
            If Not SoundoutputDev1.ContainsKey(outputDeviceID) Then
                reason = "No sound output device"
                Return False
            End If
            reason = "Voice engine not available"
            Return False
        End Function

        Public Sub CloseTestVoiceChat()
            _users.Clear()
        End Sub

        ''' <summary>Starts the camera preview: False when there is no camera.</summary>
        Public Function TestVideo() As Boolean
            Return VideoDevices.Count > 0
        End Function

        Public Sub closeVideo()
            VideoBmp = Nothing
        End Sub
    End Class

    ''' <summary>The small menu of desktop options (share desktop, screen clipper) beside the chat tools.</summary>
    Public Class frmRDOption
        Inherits Form
        Public Event OnSelectedOption(optionName As String)
        Public Event OnClose()
        Public Event OnSelectedScreenClipper()

        Public Sub New(userOnline As Boolean, remoteDesktopEnabled As Boolean, fileBlock As Boolean)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(170, 56)
            Dim share As New Button With {.Text = OM.Common.Modcommon.ChangeLanguageForText("Share Desktop"), .Dock = DockStyle.Top, .Enabled = userOnline AndAlso remoteDesktopEnabled}
            Dim clip As New Button With {.Text = OM.Common.Modcommon.ChangeLanguageForText("Screen Clipper"), .Dock = DockStyle.Top, .Enabled = Not fileBlock}
            AddHandler share.Click, Sub()
                                        RaiseEvent OnSelectedOption("RD")
                                        Close()
                                    End Sub
            AddHandler clip.Click, Sub()
                                       RaiseEvent OnSelectedScreenClipper()
                                       Close()
                                   End Sub
            Controls.Add(clip)
            Controls.Add(share)
        End Sub

        Protected Overrides Sub OnDeactivate(e As EventArgs)
            MyBase.OnDeactivate(e)
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            MyBase.OnFormClosed(e)
            RaiseEvent OnClose()
        End Sub
    End Class
End Namespace
