' Part of the chat window that keeps the toolbar state for video, voice, audio recording, remote
' desktop, seal and acknowledgement, and handles the message input box. Most methods read or
' change the per-tab ExtendsChatArgs returned by GetExtendsArg and then redraw the toolbars with
' DisplayChatToolIcons and DisplayChatToolMoreIcons. Some pictures also depend on window-wide
' flags such as CALLREQUEST, VIDEOCALL and REMOTEDESK. A one-shot scroll timer runs on a worker
' thread and passes its tick back to the UI thread with BeginInvoke. The txtSend handlers manage
' the watermark, the context menu, keyboard shortcuts and preset messages, and they switch the
' vertical scrollbar on or off from the measured text height.
Imports OM
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Timers
Imports OM.Common
Imports OM.User
Imports OM.Plugin
Imports OM.Packet
Imports OM.Packet.client
Imports OM.Common.ApiAction
Imports OM.Packet.serialize.json
Imports OM.Common.Classic
Imports OM.Common.Classic.JSON
Imports OM.Common.Classic.Language.isSerialize
Imports OM.Common.Classic.Scripting
Imports System.Threading
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region " Methods "

#End Region


#Region "Video | Voice | File"

    ''' <summary>
    '''
    ''' </summary>
    ''' <param name="mousehover"></param>
    ''' <returns></returns>
    ''' <remarks> used video images 16x16: video.png,video_o.png, video_play.png, video_stop.png</remarks>
    Private Function GetVideoIcon(Optional ByVal mousehover As Boolean = False) As Image

        ' The tag states are "" for idle, "R" for a pending request, "RE" for running and "G" for
        ' the remaining state. The request picture is used only while CALLREQUEST is set, so "R"
        ' without it matches no branch and the function returns Nothing.
        Try

            ' With no chat args for the current tab, the stop picture is shown.
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then
                Return My.Resources.video_stop
            End If

            ' VB's = operator treats a Nothing string as equal to String.Empty, so an unset tag
            ' also gets the idle picture (blue while the mouse hovers).
            If xArg.VideoChatTag = String.Empty Then
                If mousehover Then
                    Return My.Resources.video_blue
                Else
                    Return My.Resources.video
                End If
            ElseIf xArg.VideoChatTag = "R" And CALLREQUEST Then
                Return My.Resources.video_o
            ElseIf xArg.VideoChatTag = "RE" Then
                Return My.Resources.video_play
            ElseIf xArg.VideoChatTag = "G" Then
                Return My.Resources.video_stop
            End If

        Catch ex As Exception
            ' After a logged exception the function falls through and returns Nothing.
            LogData("GetVideoIcon", ex)
        End Try
    End Function

    ''' <summary>
    ''' Picks the audio-record picture from the audiorec flag only: green while recording, blue on
    ''' hover, grey otherwise or when there are no chat args.
    ''' </summary>
    Private Function GetAudioIcon(Optional ByVal mousehover As Boolean = False) As Image

        ' Any exception is logged and the function returns Nothing.
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then
                Return My.Resources.add_rec_g4
            End If
            If Not xArg.audiorec Then
                If mousehover Then
                    Return My.Resources.add_rec_g4_blue
                Else
                    Return My.Resources.add_rec_g4
                End If
            Else
                Return My.Resources.add_rec_green3
            End If
        Catch ex As Exception
            LogData("GetAudioIcon", ex)
        End Try
    End Function

    ''' <summary>
    ''' used remote desktop images 16x16: remote_desktop.png, remote_desktop_o.png, remote_desktop_play.png, 
    ''' </summary>
    ''' <param name="mousehover"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRDIcon(Optional ByVal mousehover As Boolean = False) As Image

        ' Maps the remote-desktop tag to a picture using the same "", "R", "RE" and "G" states as
        ' the video icon. "R" does not depend on CALLREQUEST here.
        Try

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then
                Return My.Resources.remote_desktop_grey
            End If

            ' String.Equals is used here instead of =, so an unset tag is not treated as empty.
            ' Any tag outside the four known values returns Nothing.
            If xArg.remotedesktopTag.Equals("G") Then
                Return My.Resources.remote_desktop_stop

            ElseIf xArg.remotedesktopTag.Equals("RE") Then
                Return My.Resources.remote_desktop_play

            ElseIf xArg.remotedesktopTag.Equals("R") Then
                Return My.Resources.remote_desktop_o

            ElseIf xArg.remotedesktopTag.Equals("") Then
                If mousehover Then
                    Return My.Resources.remote_desktop_blue
                Else
                    Return My.Resources.remote_desktop_grey
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="mousehover"></param>
    ''' <returns></returns>
    ''' <remarks>16x16: voice_chat.png,voice_chat_o.png,voicechat_play.png,voice_chat_stop.png</remarks>
    Private Function GetVoiceIcon(Optional ByVal mousehover As Boolean = False) As Image

        ' Same mapping as GetVideoIcon, applied to VoiceChatTag. "R" gives the request picture
        ' only while CALLREQUEST is set.
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then
                Return My.Resources.voice_chat_stop
            End If

            If xArg.VoiceChatTag = "" Then
                If mousehover Then
                    Return My.Resources.voice_chat_blue
                Else
                    Return My.Resources.voice_chat
                End If
            ElseIf xArg.VoiceChatTag = "R" And CALLREQUEST Then
                Return My.Resources.voice_chat_o
            ElseIf xArg.VoiceChatTag = "RE" Then
                Return My.Resources.voicechat_play
            ElseIf xArg.VoiceChatTag = "G" Then
                Return My.Resources.voice_chat_stop
            End If
        Catch ex As Exception
            LogData("GetVoiceIcon", ex)
        End Try
    End Function

    ''' <summary>
    ''' IsOTRStarter is written first, but it is forced back to False when the seal is turned off.
    ''' This keeps the rule that a tab can only be the starter while it is sealed.
    ''' </summary>
    Public Sub SetSeal(ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, otrStarter As Boolean)
        Try
            xArg.IsOTRStarter = otrStarter
            xArg.IsSeal = val

            If Not xArg.IsSeal Then
                xArg.IsOTRStarter = False
            End If

            ' The seal picture is redrawn before the toolbars, so both toolbars are laid out with
            ' the new seal state already applied.
            Me.ChangeSealImage(xArg)
            Me.DisplayChatToolIcons(xArg, False)
            Me.DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggle seal status after receiving acknowledgement response (from seal or acknowledgement) message from admin/client
    ''' </summary>
    ''' <param name="fJid">Jid of client/admin using when asigning and receiving acknowledgement</param>
    ''' <remarks></remarks>
    Public Sub ToggleSeal(fJid As Jid)
        ' When a JID is given, that contact's tab is toggled. The starter flag is True only when
        ' the JID's user id equals the logged-in client's user id, so an acknowledgement sent by
        ' this user marks it as the starter. With no JID, the current tab is toggled and the
        ' starter flag is True.
        Try
            If fJid IsNot Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(fJid.Bare)
                ToggleSeal(xArg, UserID(fJid).Equals(ExClient.Client.UserId))
            Else
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                ToggleSeal(xArg, True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggle seal status
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ToggleSeal(ByVal xArg As ExtendsChatArgs, Optional otrStarter As Boolean = True)
        ' Inverts IsSeal and passes the change through SetSeal, so the starter rule and the
        ' toolbar refresh are applied.
        Try
            SetSeal(xArg, Not xArg.IsSeal, otrStarter)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get acknowledgement icon
    ''' </summary>
    ''' <param name="mousehover">feedback when mouse hover or leave</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAcknowledgementImage(ByVal xArg As ExtendsChatArgs, Optional ByVal mousehover As Boolean = False) As Image
        ' Blue on hover and grey when inactive; green whenever acknowledgement is active, whatever
        ' the hover state.
        Try
            If Not xArg.IsActiveAcknowledgement Then
                If mousehover Then
                    Return My.Resources.ack_20_blue
                Else
                    Return My.Resources.ack_20_grey
                End If
            Else
                Return My.Resources.ack_20_green
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the acknowledgement picture passed through ChangeOpacity with a factor of 0.7, so
    ''' the button looks slightly faded even when active.
    ''' </summary>
    Private Function GetAcknowledgementOpacityImage(ByVal xArg As ExtendsChatArgs) As Image
        Dim img As Image = GetAcknowledgementImage(xArg)
        img = ChangeOpacity(img, 0.7)

        Return img
    End Function

    ''' <summary>
    ''' Only redraws the acknowledgement picture from the flag already stored on xArg. The Boolean
    ''' overload below stores the flag and also refreshes the toolbars.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(ByVal xArg As ExtendsChatArgs)
        Try
            picAcknowledgment.Image = GetAcknowledgementOpacityImage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always acts on the current tab's args, not on a tab chosen by the caller.
    ''' </summary>
    Public Sub SetAcknowledgementMessage(ByVal val As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            xArg.IsActiveAcknowledgement = val
            Me.SetAcknowledgementMessage(xArg)
            Me.DisplayChatToolIcons(xArg, False)
            Me.DisplayChatToolMoreIcons(xArg)
            picSeal.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggle acknowledgement status
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ToggleAcknowledgementMessage()
        ' Reads the current flag and passes its inverse, so repeated calls switch between active
        ' and inactive.
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            SetAcknowledgementMessage(Not xArg.IsActiveAcknowledgement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' pictag is the new state ("", "R", "RE" or "G") and vvideo picks the feature: "RD" remote
    ''' desktop, "V" voice, "E" video. The first branch handles the call states that need extra
    ''' checks. Any other pictag, including "", is passed straight to the matching Change...Image
    ''' method.
    ''' </summary>
    Public Sub Togglevideobuttons(ByVal xArg As ExtendsChatArgs, ByVal pictag As String, ByVal vvideo As String)

        'CHANGE PICTURES OF EACH BUTTONS FOR VIDEO CHAT AND VOICE CHAT

        Try

            ' Or evaluates all three comparisons. The result is True only for the three call
            ' states.
            If pictag.Equals("R") Or pictag.Equals("G") Or pictag.Equals("RE") Then

                ' In group chats and chat rooms the "V" and "E" paths return early. That skips the
                ' toolbar refresh at the end of the method.
                Select Case vvideo

                    ' Both paths pass the same tag value to ChangeRemoteDesktopImage.
                    Case "RD"
                        ' DISPLAY REMOTE DESKTOP SCREEN ICONS
                        If pictag.Equals("RE") Then
                            ChangeRemoteDesktopImage(xArg, "RE", False)
                        Else
                            ChangeRemoteDesktopImage(xArg, pictag, False)
                        End If

                        If pictag.Equals("") Then
                            REMOTEDESK = False
                        End If

                    ' This case tests the stored VoiceChatTag rather than pictag, so it acts on
                    ' the voice state already set on the tab.
                    Case "V"
                        'DISPLAY AUDIO CHAT STRIP IMAGES
                        If xArg.VoiceChatTag.Equals("G") Then
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                'DISPLAY AUDIO CHAT STRIP IMAGES
                                'AUDIO CHAT ON
                                If xArg.RDVC Is Nothing Then
                                    ' With no voice session object, the button goes back to idle
                                    ' and VIDEOCALL is cleared.
                                    Me.ChangeVoicechatImage(xArg, "", False)
                                    VIDEOCALL = False

                                Else
                                    If xArg.VoiceChatTag.Equals("RE") Then
                                        Me.ChangeVoicechatImage(xArg, "RE", True)
                                    Else
                                        Me.ChangeVoicechatImage(xArg, "R", False)
                                    End If
                                End If
                                Return
                            End If
                        End If

                    ' In a group chat or chat room, a "G" tag shows the running picture only when
                    ' CheckUsersInChannel(False) reports users in the channel. Otherwise the
                    ' button returns to idle.
                    Case "E"
                        'DISPLAY VIDEO CHAT STRIP IMAGES
                        If pictag.Equals("G") Then
                            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                                'DISPLAY VIDEO CHAT STRIP IMAGES
                                If xArg.RDV Is Nothing Then
                                    Me.ChangeVideochatImage(xArg, "", False)
                                    VIDEOCALL = False
                                Else
                                    'VIDEO CHAT ON
                                    If xArg.RDV.CheckUsersInChannel(False) Then
                                        Me.ChangeVideochatImage(xArg, "RE", True)
                                    Else
                                        Me.ChangeVideochatImage(xArg, "", False)
                                    End If
                                End If
                                Return
                            End If
                        End If

                        ' Reached for one-to-one chats, or for tags other than "G". With no video
                        ' session yet, a pending incoming request keeps the request picture, and
                        ' otherwise the button resets and VIDEOCALL is cleared.
                        If pictag.Equals("R") OrElse pictag.Equals("G") Then
                            If xArg.RDV Is Nothing Then
                                'check for accept call request, 
                                If CALLREQUEST Then
                                    Me.ChangeVideochatImage(xArg, "R", False)
                                Else
                                    Me.ChangeVideochatImage(xArg, "", False)
                                    VIDEOCALL = False
                                End If
                            End If
                        End If

                End Select

            Else
                ' Tags outside "R", "G" and "RE" need no session checks. An empty tag also clears
                ' REMOTEDESK for remote desktop.
                Select Case vvideo

                    Case "RD"
                        ' DISPLAY REMOTE DESKTOP SCREEN ICONS
                        Me.ChangeRemoteDesktopImage(xArg, pictag, False)

                        If pictag.Equals("") Then
                            REMOTEDESK = False
                        End If

                    Case "V"
                        'DISPLAY AUDIO CHAT STRIP IMAGES
                        Me.ChangeVoicechatImage(xArg, pictag, False)

                    Case "E"
                        'DISPLAY VIDEO CHAT STRIP IMAGES
                        Me.ChangeVideochatImage(xArg, pictag, False)
                End Select
            End If

            ' Both toolbars are rebuilt after any picture change so their layout matches the new
            ' icons. This is skipped by the group-chat returns above.
            Me.DisplayChatToolIcons(xArg, False)
            Me.DisplayChatToolMoreIcons(xArg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the panel width to the sum of its child control widths, for example three 24-pixel
    ''' icons give 72. The total is held in an Int16.
    ''' </summary>
    Private Sub AdjustMorePanelWidth()
        Try

            Dim nextX As Int16 = 0
            For Each ctrl As Control In Me.pnlMoreIcons.Controls
                nextX = nextX + ctrl.Width
            Next
            Me.pnlMoreIcons.Width = nextX

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only manager accounts send this. The message has no body and carries the seal state in the
    ''' "se" attribute as "1" or "0". It is addressed to this window's _sendKey and given a fresh
    ''' id.
    ''' </summary>
    Public Sub SendSealedChatNotification(ByVal xArg As ExtendsChatArgs)
        Try
            If Not ExClient.Client.IsManager Then
                Return
            End If
            Dim x As New protocol.client.Message
            ' Group chats need the groupchat message type. Every other chat uses the chat type.
            If xArg.IsGroupChat Then
                x.Type = protocol.client.MessageType.groupchat
            Else
                x.Type = protocol.client.MessageType.chat
            End If

            x.To = Me._sendKey
            x.Id = GetUniqueAlphaNumericID()
            x.SetAttribute("se", IIf(xArg.IsSeal, "1", "0"))

            ExClient.Client.Send(x)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region "Chatroom History"

    ''' <summary>
    ''' Loads earlier chat-room history for the current tab when the menu item is clicked.
    ''' </summary>
    Private Sub mnuEarlierMessage_Click(sender As Object, e As EventArgs) Handles mnuEarlierMessage.Click
        LoadChatRoomHistoryLogs(GetExtendsArg(), False)
    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' Start a timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartScrollTimer()
        ' No timer is started while the window is minimized. Any existing timer is ended first, so
        ' at most one scroll timer exists at a time.
        Try
            If WinMod.IsWindowMinimized(Me.WindowState) Then
                Return
            End If
            EndScrollTimer()
            ' The timer fires after 1000 ms. ScrollTimerElapsed disposes it on the first tick, so
            ' it acts as a one-shot delay that ends by setting _isScrollTimerEnd.
            _tmrScroll = New Timers.Timer
            _tmrScroll.Enabled = True
            _tmrScroll.Interval = 1000

            AddHandler _tmrScroll.Elapsed, AddressOf Me.ThreadScrollTimerElapsed
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Call end timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ThreadScrollTimerElapsed()
        ' System.Timers.Timer raises Elapsed on a thread-pool thread. The form is therefore only
        ' touched through BeginInvoke, and only while its handle exists and it is not disposed.
        Try
            If Not Me.Created OrElse Me.IsDisposed Then
                Return
            End If
            Me.BeginInvoke(New MethodInvoker(AddressOf ScrollTimerElapsed))
        Catch ex As Exception
            ' do nothing when handle creates
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It records that the delay has passed and then releases the timer.
    ''' </summary>
    Private Sub ScrollTimerElapsed()
        Try
            If (Not Me.Created) Then
                Return
            End If
            _isScrollTimerEnd = True
            EndScrollTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' End this timer 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EndScrollTimer()
        ' Safe to call repeatedly. After the first call the field is Nothing and later calls
        ' return at once.
        Try
            If _tmrScroll Is Nothing Then
                Return
            End If
            _tmrScroll.Enabled = False
            _tmrScroll.Dispose()
            _tmrScroll = Nothing
        Catch ex As Exception
            ' do nothing when handle doesn't creat yet
        End Try
    End Sub

#End Region



#Region "Event Handling"


    ''' <summary>
    ''' Outside the default view, each time the window becomes visible and is not minimized, its
    ''' position is checked again.
    ''' </summary>
    Private Sub ChatMaster_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try
            If Not DEFAULTVIEW AndAlso Me.Visible AndAlso Not WindowState = FormWindowState.Minimized Then
                Me.CheckWindowLocation()
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Reassign User"


    ''' <summary>
    ''' Replaces the stored recipient with the instance held in UserCollection for the same user id.
    ''' Later reads then see that collection's current user data. The method does nothing when there
    ''' is no recipient.
    ''' </summary>
    Public Sub ReassignUser()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg.ToUser Is Nothing Then Return
            xArg.ToUser = OM.User.UserCollection.GetUser(xArg.ToUser.UserId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "TxtSend"

    ''' <summary>
    ''' Clearing the watermark first means the user never types into the placeholder text.
    ''' </summary>
    Private Sub txtSend_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSend.GotFocus
        Try

            Me.ClearWaterMarkText()
            If Me._sendLostfocus Then
                Me._sendLostfocus = False
                If txtSend.SelectionStart = txtSend.TextLength Then
                    txtSend.SelectionStart = txtSend.TextLength
                End If
            End If
            ' Pending messages are checked only while the client is not idle.
            If Not ExClient.IsIdle Then CheckNewMessageExists()

            Try
                ' In popup view, a title tag of "M" on a window that is not maximized is cleared
                ' and resizing is enabled again. The inner Try lets a failure here be logged under
                ' its own label without stopping the rest of the handler.
                If (WINDOW_VIEW = WindowViewType.Popup) AndAlso (Me.lblTitle.Tag = "M") AndAlso Not (Me.lblMax.Tag = "Max") Then
                    Me.lblTitle.Tag = String.Empty
                    ENABLE_RESIZE = True
                End If
                ' Records this window's bare key as the chat that currently has input focus.
                CHAT_KEY = Me._sendKey.Bare
            Catch ex As Exception
                LogData("webSend_GotFocus1", ex)
            End Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A right-click rebuilds the context menu state before showing it. Any other button only sets
    ''' sendmousedown.
    ''' </summary>
    Private Sub txtSend_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSend.MouseDown
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' Display context menu
                If Clipboard.ContainsImage AndAlso Not FILE_BLOCK Then
                    mnuSendClipboard.Visible = True
                Else
                    mnuSendClipboard.Visible = False
                End If


                If ALLOW_ENTER Then
                    mnuAllowEnter.CheckState = CheckState.Checked
                Else
                    mnuAllowEnter.CheckState = CheckState.Unchecked
                End If

                EnableCopyPaste()

                ' The menu opens at the click point, relative to txtSend.
                mnuChatSend.Show(txtSend, New Point(e.X, e.Y))
            Else
                sendmousedown = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Measures the text wrapped to the box width with unlimited height. A vertical scrollbar is
    ''' shown once that height plus 10 pixels exceeds the box, for example text 34 pixels high in a
    ''' 40-pixel box gives 44 &gt; 40.
    ''' </summary>
    Public Sub CheckLength()

        Dim siz As Size = TextRenderer.MeasureText(txtSend.Text, txtSend.Font, _
        New Size(txtSend.Width, Integer.MaxValue), TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)

        Try
            If (siz.Height + 10) > txtSend.Height Then
                ' The caret position is saved before the scrollbar change and DeselectAll, then
                ' restored, so typing continues at the same place.
                Dim currPos As Integer = txtSend.SelectionStart
                txtSend.ScrollBars = ScrollBars.Vertical
                txtSend.DeselectAll()
                txtSend.SelectionStart = currPos
            Else
                txtSend.ScrollBars = ScrollBars.None
            End If
            ' Scrolls so the caret stays visible after the scrollbar state changes.
            txtSend.ScrollToCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Check Length"
    Private isCheckingLength As Boolean
    ''' <summary>
    ''' A GDI+ variant of CheckLength. It measures with FitBlackBox and, when that fits, measures
    ''' again with trailing spaces counted.
    ''' </summary>
    Public Sub CheckLength2()
        isCheckingLength = False
        If isCheckingLength Then
            Return
        End If
        isCheckingLength = True
        Try
            ' Empty text never needs a scrollbar.
            If txtSend.Text = "" Then
                txtSend.ScrollBars = ScrollBars.None
                Return
            End If
            Dim g As Graphics
            Dim rect As SizeF
            With txtSend
                Dim stringFormat As New StringFormat()
                stringFormat.FormatFlags = StringFormatFlags.FitBlackBox

                Dim stringFormat2 As New StringFormat()
                stringFormat2.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

                g = .CreateGraphics()
                rect = g.MeasureString(.Text, txtSend.Font, g.ClipBounds.Width, stringFormat)

                Dim hh As Boolean
                Dim ww As Boolean

                ' hh means the measured height exceeds the client height minus 10. For example, a
                ' client height of 50 and text 45 pixels high gives 40 < 45, so the scrollbar is
                ' shown.
                hh = (.ClientSize.Height - 10) < rect.Height
                ww = .ClientSize.Width < rect.Width
                If Not hh Then
                    'CHECK WITH WORDWRAP OFF
                    rect = g.MeasureString(.Text, txtSend.Font, g.ClipBounds.Width, stringFormat2)
                    hh = (.ClientSize.Height - 10) < rect.Width / rect.Height
                    hh = (.ClientSize.Height - 20) < rect.Height
                End If

                If hh Then
                    Dim currPos As Integer = txtSend.SelectionStart
                    .ScrollBars = ScrollBars.Vertical
                    txtSend.DeselectAll()
                    txtSend.SelectionStart = currPos

                Else
                    .ScrollBars = ScrollBars.None
                End If

                txtSend.ScrollToCaret()
                ' The Graphics object and both StringFormat objects are disposed here after use.
                g.Dispose()
                stringFormat.Dispose()
                stringFormat2.Dispose()
            End With
            isCheckingLength = False
        Catch ex As Exception
            LogData("CheckLength", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The Ctrl branch requires Alt to be up, so Ctrl+Alt combinations go to the Alt branch. Shift
    ''' is handled only when neither Ctrl nor Alt is held.
    ''' </summary>
    Private Sub txtSend_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles txtSend.PreviewKeyDown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If e.Control AndAlso Not e.Alt Then

                ' Select Case takes the first matching case. Ctrl+A, F, W and X keep their own
                ' actions, and every other letter falls into the A To Z range and sends a preset.
                ' Ctrl+F4 closes the chat before the F2 To F12 range is reached.
                Select Case e.KeyCode
                    Case Keys.Tab
                        ' Ctrl+Tab is not treated as text input. It switches to the next chat tab.
                        e.IsInputKey = False
                        ICHAT_TABS.MoveToNextTab(Me, xArg)

                    Case Keys.A
                        txtSend.SelectAll()

                    Case Keys.F
                        SearchChat(True)

                    Case Keys.W
                        CloseChat(xArg, False)

                    Case Keys.X
                        txtSend.Cut()

                    Case Keys.A To Keys.Z
                        ' Letter key codes equal their uppercase character codes, so Ctrl+K sends
                        ' the preset "Ctrl+K".
                        Me.SendPresetMessage("Ctrl+" + Chr(e.KeyCode))

                    Case Keys.F4
                        CloseChat(xArg, False)

                    Case Keys.F2 To Keys.F12
                        ' KeyCode.ToString gives names such as "F5", so this sends "Ctrl+F5".
                        SendPresetMessage("Ctrl+" & e.KeyCode.ToString)
                End Select

            ElseIf e.Alt Then
                Select Case e.KeyCode
                    Case Keys.Back
                        SendPresetMessage("Alt+Bksp")
                    Case Keys.F4
                        CloseChat(xArg, False)
                End Select
            ElseIf e.Shift Then
                Select Case e.KeyCode
                    Case Keys.F2 To Keys.F12
                        SendPresetMessage("Shift+" & e.KeyCode.ToString)
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Tab
                        ' A plain Tab is marked as input so the text box receives it and focus
                        ' does not move.
                        e.IsInputKey = True
                    Case Keys.Delete
                        ' While a message is being edited, Delete on an empty box cancels the
                        ' edit.
                        If xArg._editmsgid.Equals("") = False Then
                            If txtSend.Text = "" Then
                                Me.CancelEditMessage()
                            End If
                        End If
                    Case Keys.F2 To Keys.F12
                        ' Unmodified function keys get their preset name from BuildFunctionKey.
                        Me.SendPresetMessage(Me.BuildFunctionKey(e.KeyCode))
                End Select
            End If
            If e.Alt AndAlso e.KeyCode = Keys.Z Then
                'altkey+z (may alt+z use for preset key)
                Dim cursorPos As Integer = txtSend.SelectionStart
                ' Alt+Z inserts the character at the caret and places the caret right after it.
                ' With the caret at position 3, the text grows by one and the caret moves to 4.
                txtSend.Text = txtSend.Text.Insert(txtSend.SelectionStart, "ż")
                txtSend.Select(cursorPos + 1, 0)
                e.IsInputKey = False
            ElseIf e.Control AndAlso e.KeyCode = Keys.Z Then
                ' Ctrl+Z also matched the A To Z range above, so it sends the "Ctrl+Z" preset as
                ' well as undoing.
                txtSend.Undo()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSend_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSend.MouseClick
        Try
            ' In the default view, a click on a chat whose background still has the highlight
            ' colour makes its tab active and resets the background to white.
            If webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            End If
            ' While the watermark is shown (tag "W" and the text equal to the watermark), the
            ' caret is moved to position 0.
            If Me.txtSend.Tag = "W" AndAlso (Me.txtSend.TextLength > 0) AndAlso Me.txtSend.Text = Me._waterMarkText Then
                Me.txtSend.Select(0, 0)
                Me.txtSend.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both TextChanged and Resize. The length check is queued with BeginInvoke so it runs
    ''' after the current event finishes, and only once the window handle exists.
    ''' </summary>
    Private Sub txtSend_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtSend.TextChanged, txtSend.Resize
        Try
            ClearWaterMarkText()
            If Me.IsHandleCreated Then Me.BeginInvoke(New MethodInvoker(AddressOf Me.CheckLength))
            ' Whitespace-only text has its line breaks removed.
            If Not txtSend.Text.Trim.Equals("") Then
                Dim Text As String = txtSend.Text
                ' Text that contains TEXT_SEPARATOR skips the group-name and right-to-left checks.
                If Text.Contains(TEXT_SEPARATOR) Then Exit Sub
                ' InStr is 1-based and returns 0 when "(" is missing. For "ab (x" it returns 4,
                ' giving 2, so the check needs at least two characters before the parenthesis.
                Dim lenText As Integer = InStr(Text, "(") - 2
                If Text.Contains("(") AndAlso lenText > 0 Then
                    Dim txtGrpName As String = ConvertToGroupName(Text)
                    ' If the text up to the parenthesis resolves to an existing group name, the
                    ' box is cleared. In this branch the right-to-left check is not run.
                    If GroupCollection.GetGroup(txtGrpName) IsNot Nothing Then txtSend.Text = String.Empty
                Else
                    ' Reached when there is no qualifying parenthesis. The box's text direction is
                    ' then checked.
                    CheckSendBoxRTL(False)
                End If
            Else
                txtSend.Text = txtSend.Text.Replace(vbCrLf, "")
            End If
        Catch ex As Exception
            LogData("txtsend_TextChanged Exception = " & ex.Message)
        End Try
    End Sub

#End Region


End Class
