' Stand-in for the remote desktop / voice / video library OM.RD (its engine and devices are not available here):
' a session object that keeps the state the chat windows read and raises the events they listen to; its one
' camera is a stand-in camera that draws test frames.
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
    ''' carries no media: it records what was asked and takes part in its channel through a folder of this machine
    ''' (one file per user in it), so sessions of the same channel see each other join (updateRDIcon for a desktop,
    ''' UserJoinVoicechat/UserJoinVideochat) and leave (rdclose for a desktop left alone, UserLeft...), on the thread
    ''' that connected.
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

        ''' <summary>Last frame of the camera preview (Nothing while none runs).</summary>
        Public Shared Property VideoBmp As Bitmap
        Public Shared ReadOnly VideoDevices As New Dictionary(Of String, String)
        Public Shared ReadOnly captureformats As New Dictionary(Of String, String)
        Public Shared ReadOnly SoundinputDev1 As New Dictionary(Of Integer, String)
        Public Shared ReadOnly SoundoutputDev1 As New Dictionary(Of Integer, String)

        Private Shared ReadOnly _live As New List(Of RemoteDesktop)
        Private _myName As String = String.Empty
        Private _channelDir As String
        Private _watcher As IO.FileSystemWatcher
        Private _context As Threading.SynchronizationContext
        Private _testingVoice As Boolean
        Private _popupShown As Boolean
        Private _statusPopup As Boolean
        Private WithEvents _cameraClock As System.Windows.Forms.Timer
        Private _frameCount As Integer

        ''' <summary>The camera listed on this machine, which has no camera engine: it draws colour bars with its name, the time and the frame number.</summary>
        Public Const StandInCameraName As String = "Stand-in Camera"
        Private Shared ReadOnly StandInFrameSize As New Size(320, 240)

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

        ''' <summary>Reads the sound devices of the machine into SoundinputDev1/SoundoutputDev1 (the stand-in devices where the machine has no sound device layer).</summary>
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
                    SoundinputDev1(0) = Global.TortaTro.StandInWaveOut.InputDeviceName
                    SoundoutputDev1(0) = Global.TortaTro.StandInWaveOut.OutputDeviceName
                End Try
            End SyncLock
        End Sub

        ''' <summary>Refreshes the camera list (the stand-in camera, by its key, and its one capture format, whose key holds the camera's name) and tells the listeners.</summary>
        Public Sub GetVideodevices()
            VideoDevices.Clear()
            captureformats.Clear()
            VideoDevices("0") = StandInCameraName
            captureformats(String.Format("{0} {1}x{2}", StandInCameraName, StandInFrameSize.Width, StandInFrameSize.Height)) = String.Format("{0} x {1}", StandInFrameSize.Width, StandInFrameSize.Height)
            RaiseEvent UpdateVideoDevice()
        End Sub

        ''' <summary>First camera as its list position, the key and the text of its first capture format, joined by the program's TEXT_SEPARATOR; empty when there is no camera.</summary>
        Public Function InitializeVideodevicesfirst() As String
            GetVideodevices()
            If VideoDevices.Count = 0 Then Return String.Empty
            Dim format = captureformats.First(Function(f) f.Key.Contains(VideoDevices.Values.First()))
            Return String.Join(Global.TortaTro.Modcommon.TEXT_SEPARATOR, "0", format.Key, format.Value)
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
            _myName = If(myName, String.Empty)
            _context = Threading.SynchronizationContext.Current
            Try
                _channelDir = IO.Path.Combine(IO.Path.GetTempPath(), "rd-channels", SafeName(Jchannel & If(isBoth, "-both", "")))
                IO.Directory.CreateDirectory(_channelDir)
                IO.File.WriteAllText(IO.Path.Combine(_channelDir, SafeName(_myName)), _myName)
                _watcher = New IO.FileSystemWatcher(_channelDir)
                AddHandler _watcher.Created, Sub(o, e) Notify(UserOf(e.FullPath), True)
                AddHandler _watcher.Deleted, Sub(o, e) Notify(e.Name, False)
                _watcher.EnableRaisingEvents = True
                SyncLock _live
                    _live.Add(Me)
                End SyncLock
                For Each other As String In OthersInChannel()
                    Notify(other, True)
                Next
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>A client that quits leaves the channels of its sessions.</summary>
        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf LeaveAll
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf LeaveAll
        End Sub

        Private Shared Sub LeaveAll(sender As Object, e As EventArgs)
            SyncLock _live
                For Each rd As RemoteDesktop In _live.ToArray()
                    rd.LeaveChannel()
                Next
            End SyncLock
        End Sub

        Private Shared Function SafeName(name As String) As String
            Return String.Concat(name.Select(Function(c) If(Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "."c, c, "_"c)))
        End Function

        Private Function OthersInChannel() As List(Of String)
            If _channelDir Is Nothing OrElse Not IO.Directory.Exists(_channelDir) Then Return New List(Of String)
            Return IO.Directory.GetFiles(_channelDir).Where(Function(f) IO.Path.GetFileName(f) <> SafeName(_myName)).Select(AddressOf UserOf).ToList()
        End Function

        ''' <summary>The user name a channel file holds (its file name while it is being written).</summary>
        Private Shared Function UserOf(file As String) As String
            Try
                Dim name As String = IO.File.ReadAllText(file)
                If name.Length > 0 Then Return name
            Catch ex As IO.IOException
            End Try
            Return IO.Path.GetFileName(file)
        End Function

        Private Sub Notify(userName As String, joined As Boolean)
            If SafeName(userName) = SafeName(_myName) Then Exit Sub
            Dim raise As Threading.SendOrPostCallback =
                Sub()
                    If _channelDir Is Nothing Then Exit Sub
                    If RemoteDesktop Then
                        If joined Then
                            RaiseEvent updateRDIcon()
                        ElseIf Not IsGroupChat AndAlso OthersInChannel().Count = 0 Then
                            RaiseEvent rdclose("RD", Senderr, RDBoth)
                        End If
                    ElseIf Videochat Then
                        If joined Then RaiseEvent UserJoinVideochat(userName) Else RaiseEvent UserLeftVideochat(userName)
                    ElseIf joined Then
                        RaiseEvent UserJoinVoicechat(userName)
                    Else
                        RaiseEvent UserLeftVoicechat(userName)
                    End If
                End Sub
            If _context Is Nothing Then raise(Nothing) Else _context.Post(raise, Nothing)
        End Sub

        Private Sub LeaveChannel()
            Dim dir As String = _channelDir
            _channelDir = Nothing
            SyncLock _live
                _live.Remove(Me)
            End SyncLock
            If _watcher IsNot Nothing Then _watcher.Dispose()
            _watcher = Nothing
            If dir Is Nothing Then Exit Sub
            Try
                IO.File.Delete(IO.Path.Combine(dir, SafeName(_myName)))
                If Not IO.Directory.EnumerateFileSystemEntries(dir).Any() Then IO.Directory.Delete(dir)
            Catch ex As IO.IOException
                ' another session of the channel is writing its file; the folder stays
            End Try
        End Sub

        ''' <summary>True while another user than this one is in the channel.</summary>
        Public Function CheckUsersInChannel(includeWaiting As Boolean) As Boolean
            Return OthersInChannel().Count > 0
        End Function

        Public Sub ActivatePopup(muteTag As String, video As Boolean, voice As Boolean, remote As Boolean, Optional tag As String = "")
            _popupShown = True
        End Sub

        Public Sub DeActivatePopup()
            _popupShown = False
        End Sub

        Public Sub ChangeVoicechatPopup(muteTag As String, voiceChatTag As String)
            IsMuted = muteTag = "S" ' the chat's mute tag (ChatMaster.ChangeMuteImage): "S" muted, "" live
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
            LeaveChannel()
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

        ''' <summary>Loop-back test of the sound devices (the stand-in devices carry nothing audible): fails with the reason when a device is missing.</summary>
        Public Function TestVoiceChat(inputDeviceID As Integer, outputDeviceID As Integer, echoCancel As Boolean, ByRef reason As String) As Boolean
            If Not SoundinputDev1.ContainsKey(inputDeviceID) Then
                reason = "No sound input device"
                Return False
            End If
            If Not SoundoutputDev1.ContainsKey(outputDeviceID) Then
                reason = "No sound output device"
                Return False
            End If
            _testingVoice = True
            Return True
        End Function

        Public Sub CloseTestVoiceChat()
            _testingVoice = False
        End Sub

        ''' <summary>Starts the camera preview (on the calling window thread): a frame in VideoBmp and SendLocalVideo ten times a second; False when there is no camera.</summary>
        Public Function TestVideo() As Boolean
            If VideoDevices.Count = 0 Then Return False
            _frameCount = 0
            _cameraClock = New System.Windows.Forms.Timer With {.Interval = 100}
            _cameraClock.Start()
            Return True
        End Function

        Private Sub _cameraClock_Tick(sender As Object, e As EventArgs) Handles _cameraClock.Tick
            _frameCount += 1
            Dim frame As New Bitmap(StandInFrameSize.Width, StandInFrameSize.Height)
            Using g As Graphics = Graphics.FromImage(frame)
                Dim bars() As Color = {Color.White, Color.Yellow, Color.Cyan, Color.Lime, Color.Magenta, Color.Red, Color.Blue}
                Dim w As Integer = frame.Width \ bars.Length + 1
                For i As Integer = 0 To bars.Length - 1
                    Using b As New SolidBrush(bars(i))
                        g.FillRectangle(b, i * frame.Width \ bars.Length, 0, w, frame.Height)
                    End Using
                Next
                g.FillRectangle(Brushes.Black, 0, frame.Height - 28, frame.Width, 28)
                g.DrawString(String.Format("{0}  {1:HH:mm:ss}  #{2}", StandInCameraName, Now, _frameCount), SystemFonts.DefaultFont, Brushes.White, 6, frame.Height - 22)
            End Using
            Dim last As Bitmap = VideoBmp
            VideoBmp = frame
            RaiseEvent SendLocalVideo()
            If last IsNot Nothing Then last.Dispose()
        End Sub

        ''' <summary>Stops the camera preview.</summary>
        Public Sub closeVideo()
            If _cameraClock IsNot Nothing Then _cameraClock.Dispose()
            _cameraClock = Nothing
            VideoBmp = Nothing
        End Sub
    End Class

    ''' <summary>The small menu of desktop options (share desktop, screen clipper) beside the chat tools.</summary>
    Public Class frmRDOption
        Inherits Form
        Public Event OnSelectedOption(optionName As String)
        Public Event OnClose()
        Public Event OnSelectedScreenClipper()

        ''' <summary>Share Desktop is offered while the peer is online and no desktop session is running.</summary>
        Public Sub New(userOnline As Boolean, desktopRunning As Boolean, fileBlock As Boolean)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(170, 56)
            Dim share As New Button With {.Text = OM.Common.Modcommon.ChangeLanguageForText("Share Desktop"), .Dock = DockStyle.Top, .Enabled = userOnline AndAlso Not desktopRunning}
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
