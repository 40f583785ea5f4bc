' Runs the chat window's toolbar: click handlers for preset messages, file sending and the screen
' clipper; hover and leave handlers that switch each icon between a blue image and a 70% opacity
' image; and the routines that split the icons between the main tool panel and the overflow panel.
' The screen clipper works in a cycle. ScreenClipper hides the window, captures the screen,
' creates an ImageEditor and wires three of its events. The On* handlers post those events back to
' this form with BeginInvoke. RemoveScreenClipperHander unwires and disposes the editor, both
' before a new capture and after a send. Each file send, from the dialog or the clipper, updates
' the recent-tab grid through frmUsers, initialises a FileTransfer and hands it to a new
' FileWorker. The code shares state through _snipImageEditor, _sendKey and the current tab's
' ExtendsChatArgs.
Imports System.Threading
Imports System.IO

Imports OM.Common
Imports OM.Packet
Imports OM.Packet.Jid
Imports OM.Packet.protocol.client
Imports OM.File
Imports OM.Drawing
Imports OM.User

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Imports OM.RD
Imports OM.Plugin

Imports OM.Client

Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Web.Script.Serialization

Imports OM.Snip

Imports OM.ChatCommands

Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Variables"

#End Region

#Region "New tool icon panel"

#Region "Icon event handlers"


    ''' <summary>
    ''' The preset menu belongs to frmUsers, not to this window. So frmUsers.ActiveChat is set to
    ''' this tab's key before the menu is shown, which ties the shared menu to the chat that was
    ''' clicked.
    ''' </summary>
    Private Sub picPresetMessage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles picPresetMessage.Click
        Try
            'reset AutoSwitch New Chat Tab Key
            ClearAutoSwitchNewTabKey()

            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            frmUsers.ActiveChat = xArg.Key

            Dim menu As Control = Me.picPresetMessage
            ' The menu opens at offset (0, 20) from the icon's top-left corner, which places it 20
            ' pixels below the icon's top edge.
            frmUsers.mnuPresetMsg.Show(menu, New Point(0, 20))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a new Emoji window for this form and replaces the reference held in emo.
    ''' The window is then shown and raised.
    ''' </summary>
    Public Sub ShowSmiley()
        Try
            emo = New Emoji(Me)
            emo.Show()
            emo.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Lets the user pick several files and sends each one. Cancelling the dialog does nothing. In
    ''' a group chat the destination is the bare form of _sendKey, and the grid line is prefixed
    ''' with your own display name, for example "&lt;name&gt;:    report.pdf". In other chats the
    ''' full _sendKey is used, only the file name is shown, and the secure-chat flag comes from
    ''' IsSecureChat.
    ''' </summary>
    Private Sub picFileSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles picFileSend.Click
        Try
            'reset AutoSwitch New Chat Tab Key
            ClearAutoSwitchNewTabKey()

            Dim destination As Jid

            Dim d As New OpenFileDialog
            d.Multiselect = True

            If (d.ShowDialog = DialogResult.OK) Then
                Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
                If (xArg.MessageType = protocol.client.MessageType.groupchat) Then
                    ' The bare Jid drops the resource part, so every file goes to the group
                    ' address rather than to one connected resource.
                    destination = New Jid(_sendKey.Bare)
                    For Each s As String In d.FileNames
                        frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, String.Format("{0}:    {1}", ExClient.Client.Displayname, IO.Path.GetFileName(s)), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
                        Dim ft As FileTransfer = New FileTransfer
                        ' In the group branch the chat-room and remote-server flags come from
                        ' xArg, and the secure-chat position is False. The one-to-one branch does
                        ' the opposite: it passes False for those two flags and IsSecureChat for
                        ' the secure position.
                        ft.Init(destination, s, "", False, "", xArg.IsChatRoom, "", "", 1, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, xArg.IsRemoteServer)
                        ' The FileWorker gets this form, the tab arguments and the prepared
                        ' transfer. No reference to it is kept here.
                        Dim fw As New FileWorker(Me, xArg, ft, "", False, #1/1/1900#)
                        ' Messages are pumped after each file so the window keeps painting while
                        ' many files are queued.
                        System.Windows.Forms.Application.DoEvents()
                    Next s
                Else
                    destination = _sendKey

                    For Each s As String In d.FileNames
                        ' Here the grid is keyed by _sendKey.Bare, whereas the group branch and
                        ' lblFileSendClick use xArg.Key.
                        frmUsers.ChangeRecentTabUserGrid(_sendKey.Bare, True, IO.Path.GetFileName(s), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
                        Dim ft As FileTransfer = New FileTransfer
                        ft.Init(destination, s, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                        Dim fw As New FileWorker(Me, xArg, ft, "", False, #1/1/1900#)
                        System.Windows.Forms.Application.DoEvents()
                    Next s
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same per-file work as the one-to-one branch of picFileSend_Click, but returns at
    ''' once for group chats. Once at least one file is chosen it also opens the tab's detail form
    ''' through ICHAT_TABS, passing the frm argument. The destination is always the full _sendKey.
    ''' </summary>
    Public Sub lblFileSendClick(ByVal frm As ChatMaster)
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            If (xArg.MessageType = protocol.client.MessageType.groupchat) Then Exit Sub
            Dim destination As Jid = _sendKey

            Dim d As New OpenFileDialog

            d.Multiselect = True

            If (d.ShowDialog = DialogResult.OK) Then
                ' The detail form is opened once for the whole selection, before the loop, not
                ' once per file.
                If d.FileNames.Length > 0 Then
                    ICHAT_TABS.ShowDetailForm(frm, xArg)
                End If

                For Each s As String In d.FileNames
                    frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, IO.Path.GetFileName(s), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
                    Dim ft As FileTransfer = New FileTransfer
                    ft.Init(destination, s, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                    Dim fw As New FileWorker(Me, xArg, ft, "", False, #1/1/1900#)
                    System.Windows.Forms.Application.DoEvents()
                Next s
            Else
                If Me.Visible = False Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The preset message items are rebuilt by ShowPresetMsgInMenu every time the dropdown is about
    ''' to open.
    ''' </summary>
    Private Sub mnuPresetMessages_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPresetMessages.DropDownOpening
        Me.ShowPresetMsgInMenu()
    End Sub
    ''' <summary>
    ''' When the toolbar is not permanently shown, moving the mouse over the "more" icon swaps it
    ''' for the overflow panel. DisplayChatToolIcons sets the starting visibility of both.
    ''' </summary>
    Private Sub picMore_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picMore.MouseMove
        Try
            If Not SHOW_TOOLBAR Then
                Me.pnlMoreIcons.Visible = True
                Me.picMore.Visible = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Every hover and leave pair in this file follows the same pattern. Hovering shows a blue
    ''' image. Leaving shows the normal image passed through ChangeOpacity at 0.7, so idle icons
    ''' look dimmed.
    ''' </summary>
    Private Sub picJitsi_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picVideoconference.MouseHover
        Me.picVideoconference.Image = My.Resources.video_con_blue_n
    End Sub
    Private Sub picJitsi_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picVideoconference.MouseLeave
        Me.picVideoconference.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_con_n, 0.7)
    End Sub
    Private Sub picSmiley_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picSmiley.MouseHover
        Me.picSmiley.Image = My.Resources.Emotion2_blue
    End Sub
    Private Sub picSmiley_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picSmiley.MouseLeave
        Me.picSmiley.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.Emotion2, 0.7)
    End Sub
#End Region

#Region "snipIt Screen Clipper"

    ''' <summary>
    ''' In the default view the window state of frmMain is changed; otherwise this form's.
    ''' Minimising happens when showWindow is False. Restoring sets Normal but never un-maximises
    ''' this form: a maximised chat window stays maximised.
    ''' </summary>
    Private Sub WindowstateChangeOnScreenClipper(Optional ByVal showWindow As Boolean = False)
        Try
            If Not showWindow Then
                If Modcommon.DEFAULTVIEW Then
                    frmMain.WindowState = FormWindowState.Minimized
                Else
                    Me.WindowState = FormWindowState.Minimized
                End If
            Else
                If Modcommon.DEFAULTVIEW Then
                    frmMain.WindowState = FormWindowState.Normal
                Else
                    If Me.WindowState <> FormWindowState.Maximized Then
                        Me.WindowState = FormWindowState.Normal
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the window that owns the chat, chosen the same way as in
    ''' WindowstateChangeOnScreenClipper.
    ''' </summary>
    Private Sub WindowShow(ByVal isShow As Boolean)
        Try
            If isShow Then
                If Modcommon.DEFAULTVIEW Then
                    frmMain.Show()
                Else
                    Me.Show()
                End If
            Else
                If Modcommon.DEFAULTVIEW Then
                    frmMain.Hide()
                Else
                    Me.Hide()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no editor exists. Otherwise it detaches the three handlers, then closes,
    ''' disposes and clears the editor. Detaching first means the disposed editor keeps no delegates
    ''' into this form. Clearing the field lets ScreenClipper and SendImageFromSnip call this more
    ''' than once.
    ''' </summary>
    Private Sub RemoveScreenClipperHander()
        Try
            If _snipImageEditor IsNot Nothing Then
                RemoveHandler _snipImageEditor.SendImage, AddressOf OnSendImageFromSnip
                RemoveHandler _snipImageEditor.NewScreenClipper, AddressOf OnNewScreenClipper
                RemoveHandler _snipImageEditor.SaveFontColor, AddressOf OnSaveFontColor
                _snipImageEditor.Close()
                _snipImageEditor.Dispose()
                _snipImageEditor = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If an editor is open and not already closing, its formclose flag is set before the user is
    ''' asked to confirm. Answering No resets the flag and returns, leaving the current editor
    ''' untouched. Otherwise the old editor is torn down, the window hidden and the screen that
    ''' contains this form captured. A new editor is created only when an image comes back, and the
    ''' window is shown again in every case.
    ''' </summary>
    Private Sub ScreenClipper(ByVal uKey As String)
        Try
            If _snipImageEditor IsNot Nothing AndAlso Not _snipImageEditor.formclose Then
                _snipImageEditor.formclose = True
                If MsgBox(ChangeLanguageForText("Are you sure to exit Screen Clipper?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, PRODUCT_NAME) = MsgBoxResult.No Then
                    _snipImageEditor.formclose = False
                    Exit Sub
                End If
            End If

            RemoveScreenClipperHander()

            'hide live chat main window.
            Me.WindowShow(False)

            ' A 200 ms pause gives the hidden window time to leave the screen before the capture
            ' starts.
            Thread.Sleep(200)
            Dim cliperImage As Image = OM.Snip.ScreenClipper.Snip(Screen.FromControl(Me))
            If cliperImage IsNot Nothing Then
                ' The editor is owned by frmMain. It receives uKey and hands that chat key back in
                ' its SendImage and NewScreenClipper events.
                _snipImageEditor = New ImageEditor(frmMain, uKey)
                AddHandler _snipImageEditor.SendImage, AddressOf OnSendImageFromSnip
                AddHandler _snipImageEditor.NewScreenClipper, AddressOf OnNewScreenClipper
                AddHandler _snipImageEditor.SaveFontColor, AddressOf OnSaveFontColor
                _snipImageEditor.LoadImage(cliperImage, Modcommon.SCREENSHOT_PATH)
            End If
            Me.WindowShow(True)
            If Not Modcommon.DEFAULTVIEW Then
                ' This form is raised only outside the default view. The editor is raised last so
                ' that it ends up above the chat window.
                WinMod.MakeWindowTop(Me.Handle)
            End If
            If _snipImageEditor IsNot Nothing Then
                WinMod.MakeWindowTop(_snipImageEditor.Handle)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Ignored when FILE_BLOCK is set. Otherwise the auto-switch key is cleared and
    ''' SendImageFromSnip is posted to this form's UI thread with BeginInvoke, so the editor's event
    ''' call returns without waiting for the send.
    ''' </summary>
    Sub OnSendImageFromSnip(ByVal filename As String, ByVal chatkey As String, ByVal send As Boolean)
        Try
            If FILE_BLOCK Then
                Exit Sub
            End If
            'reset AutoSwitch New Chat Tab Key
            ClearAutoSwitchNewTabKey()

            Me.BeginInvoke(New MethodInvoker(
                           Sub()
                               Me.SendImageFromSnip(filename, chatkey, send)
                           End Sub))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Also ignored under FILE_BLOCK. It starts a new capture cycle for the chat key supplied by
    ''' the editor, posted through BeginInvoke like the other editor events.
    ''' </summary>
    Private Sub OnNewScreenClipper(ByVal chatkey As String)
        Try
            If FILE_BLOCK Then
                Exit Sub
            End If
            Me.BeginInvoke(New MethodInvoker(
                           Sub()
                               Me.ScreenClipper(chatkey)
                           End Sub))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the two handlers above, this one is not blocked by FILE_BLOCK, so drawing preferences
    ''' are still saved when file sending is blocked.
    ''' </summary>
    Private Sub OnSaveFontColor(ByVal linewidth As String, ByVal forecolor As String, ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean, ByVal selectedlabel As String)
        Try
            Me.BeginInvoke(New MethodInvoker(
                           Sub()
                               Me.SaveFontColorInScreenClipper(linewidth, forecolor, fillcolor, textcolor, fontname, fontsize, fontbold, fontitalic, fontunderline, selectedlabel)
                           End Sub))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Copies the editor's drawing settings into a ScreenClipperOptions object and stores it
    ''' through UserSettings. Line width, colours and font size are kept as the strings the editor
    ''' supplied.
    ''' </summary>
    Private Sub SaveFontColorInScreenClipper(ByVal linewidth As String, ByVal forecolor As String, ByVal fillcolor As String, ByVal textcolor As String, ByVal fontname As String, ByVal fontsize As String, ByVal fontbold As Boolean, ByVal fontitalic As Boolean, ByVal fontunderline As Boolean, ByVal selectedlabel As String)
        Try
            Dim item As New ScreenClipperOptions
            item.Linewidth = linewidth
            item.Forecolor = forecolor
            item.Fillcolor = fillcolor
            item.Textcolor = textcolor
            item.FontName = fontname
            item.FontSize = fontsize
            item.FontItalic = fontitalic
            item.FontBold = fontbold
            item.FontUnderline = fontunderline
            item.snipcontrol = selectedlabel
            UserSettings.SetScreenClipperOptions(item)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' First the window is restored. In the default view the chat tab for chatkey is selected
    ''' through the page script if it is not already active; otherwise this form is raised. When
    ''' send is False the image goes to WaitFileWithCaptionAndSend. When it is True the image is
    ''' sent at once as a file transfer, built from the ExtendsChatArgs that ICHAT_TABS holds for
    ''' chatkey, not from the current tab.
    ''' </summary>
    Private Sub SendImageFromSnip(ByVal filename As String, ByVal chatkey As String, ByVal send As Boolean)
        Try
            Me.WindowstateChangeOnScreenClipper(True)
            If Modcommon.DEFAULTVIEW Then
                If Not IsActiveChatTab(chatkey) Then
                    webChat.Document.InvokeScript("selectchattab", New String() {chatkey})
                End If
            Else
                Me.BringToFront()
            End If

            If Not send Then
                Me.WaitFileWithCaptionAndSend(filename)
                Me.RemoveScreenClipperHander()
            Else
                ' This starting value is replaced a few lines later by xArg.SendKey, so the image
                ' goes to the tab the editor named, not to this form's _sendKey.
                Dim destination As Jid = _sendKey
                Dim ft As New FileTransfer

                Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(chatkey)

                destination = xArg.SendKey
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, Path.GetFileName(filename), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)

                ' Both branches pass IsSecureChat. Only the chat-room branch also passes the
                ' chat-room and remote-server flags from xArg.
                If Not xArg.IsChatRoom Then
                    ft.Init(destination, filename, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, Me.IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                Else
                    ft.Init(destination, filename, "", False, "", xArg.IsChatRoom, "", "", 1, "", False, "", False, "", "", "", "", False, IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, xArg.IsRemoteServer)
                End If

                Dim fw As New FileWorker(Me, xArg, ft, "", False, #1/1/1900#)

                ' The editor is torn down after the transfer is queued, so a new capture needs a
                ' fresh ScreenClipper call.
                Me.RemoveScreenClipperHander()
                Me.SetSendFocus(False)
                If Not Modcommon.DEFAULTVIEW Then
                    Me.BringToFront()
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
   
#End Region

    ''' <summary>
    ''' The mute, video, audio, remote desktop and voice icons below get their images from helper
    ''' functions. Those images reflect the tab's current state rather than a single fixed resource.
    ''' </summary>
    Private Sub picFileSend_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picFileSend.MouseHover
        Me.picFileSend.Image = My.Resources.file_send_blue
    End Sub
    Private Sub picFileSend_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picFileSend.MouseLeave
        Me.picFileSend.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.file_send_s, 0.7)
    End Sub

    Private Sub picMicMute_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picMicMute.MouseHover
        Me.picMicMute.Image = GetmuteImage(True)
    End Sub
    
    Private Sub picMicMute_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picMicMute.MouseLeave
        Me.picMicMute.Image = OM.Common.Modcommon.ChangeOpacity(GetmuteImage(False), 0.7)
    End Sub

    Private Sub picBuzz_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picBuzz.MouseHover
        Me.picBuzz.Image = My.Resources.buzz4_blue
    End Sub

    Private Sub picBuzz_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picBuzz.MouseLeave
        Me.picBuzz.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.buzz4, 0.7)
    End Sub

    Private Sub picScreenClipper_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picScreenClipper.MouseHover
        Me.picScreenClipper.Image = My.Resources.snip2_blue
    End Sub

    Private Sub picScreenClipper_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picScreenClipper.MouseLeave
        Me.picScreenClipper.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.snip2, 0.7)
    End Sub

    Private Sub picPresetMessage_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picPresetMessage.MouseHover
        Me.picPresetMessage.Image = My.Resources.preset2_blue
    End Sub

    Private Sub picPresetMessage_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picPresetMessage.MouseLeave
        Me.picPresetMessage.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.preset2, 0.7)
    End Sub


    ''' <summary>
    ''' When the tab is sealed, GetSealImage returns the green lock whether or not the mouse is over
    ''' the icon.
    ''' </summary>
    Private Sub picSeal_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picSeal.MouseHover
        Me.picSeal.Image = GetSealImage(True)
    End Sub

    ''' <summary>
    ''' The acknowledgement images depend on this tab's ExtendsChatArgs. Errors from fetching them
    ''' are logged rather than raised.
    ''' </summary>
    Private Sub picAcknowledgment_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picAcknowledgment.MouseHover
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            Me.picAcknowledgment.Image = GetAcknowledgementImage(xArg, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picAcknowledgment_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picAcknowledgment.MouseLeave
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg
            Me.picAcknowledgment.Image = GetAcknowledgementOpacityImage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picSeal_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picSeal.MouseLeave
        Me.picSeal.Image = GetSealOpacityImage()
    End Sub

    Private Sub picText_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picText.MouseHover
        Me.picText.Image = My.Resources.text1_blue
    End Sub

    ''' <summary>
    ''' This leave handler restores the plain image without the 0.7 opacity the other icons use.
    ''' </summary>
    Private Sub picText_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picText.MouseLeave
        Me.picText.Image = My.Resources.text1
    End Sub

    Private Sub picVideoChat_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picVideoChat.MouseHover
        Me.picVideoChat.Image = GetVideoIcon(True)
    End Sub
    Private Sub picVideoChat_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picVideoChat.MouseLeave
        Me.picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(GetVideoIcon(False), 0.7)
    End Sub

    Private Sub picAudioRec_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picAudioRec.MouseHover
        Me.picAudioRec.Image = GetAudioIcon(True)
    End Sub
    Private Sub picAudioRec_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picAudioRec.MouseLeave
        Me.picAudioRec.Image = OM.Common.Modcommon.ChangeOpacity(GetAudioIcon(False), 0.7)
    End Sub

    Private Sub picViewDesktop_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picViewDesktop.MouseHover
        Me.picViewDesktop.Image = GetRDIcon(True)
    End Sub
    Private Sub picViewDesktop_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picViewDesktop.MouseLeave
        Me.picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(GetRDIcon(False), 0.7)
    End Sub

    Private Sub picVoiceChat_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles picVoiceChat.MouseHover
        Me.picVoiceChat.Image = GetVoiceIcon(True)
    End Sub
    Private Sub picVoiceChat_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles picVoiceChat.MouseLeave
        Me.picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(GetVoiceIcon(False), 0.7)
    End Sub

#End Region

#Region "Display Icons"
    ''' <summary>
    ''' Rebuilds the main tool panel in a fixed order, and controls appear in the order they are
    ''' added. Icons for features already active in the chat go here; DisplayChatToolMoreIcons uses
    ''' the opposite checks to place inactive ones in the overflow panel. A WinForms control can
    ''' have only one parent, so adding picSeal here takes it out of pnlMoreIcons. Whichever method
    ''' runs last decides where a shared icon ends up.
    ''' </summary>
    Public Sub DisplayChatToolIcons(ByVal xArg As ExtendsChatArgs, Optional ByVal addmuteicon As Boolean = False)
        Try
            ' With no chat arguments the panel is left exactly as it was.
            If xArg Is Nothing Then
                Exit Sub
            End If
            Me.pnlChatToolContainer.Controls.Clear()
            Me.pnlChatToolContainer.SuspendLayout()
            Me.pnlChatToolContainer.Controls.Add(Me.reqPanel)
            Me.pnlChatToolContainer.Controls.Add(Me.picSmiley)
            Me.pnlChatToolContainer.Controls.Add(Me.lblChatStatus)
            If PluginServices.IsVideoConferencePluginEnabled() Then
                Me.pnlChatToolContainer.Controls.Add(Me.picVideoconference)
            End If
            ' A sealed tab shows the seal icon here. An unsealed one-to-one tab with a manager
            ' user gets it in the overflow panel instead.
            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso xArg.IsSeal Then
                Me.pnlChatToolContainer.Controls.Add(Me.picSeal)
            End If
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso xArg.IsActiveAcknowledgement Then
                Me.pnlChatToolContainer.Controls.Add(Me.picAcknowledgment)
            End If
            ' Only the tag values "R", "RE" and "G" put the remote desktop icon here.
            ' DisplayChatToolMoreIcons adds it only for an empty tag, so any other value, for
            ' example "X", leaves the icon in neither panel. The video chat check on the next
            ' condition works the same way.
            If ENABLE_REMOTE_DESKTOP AndAlso (xArg.remotedesktopTag.Equals("R") OrElse xArg.remotedesktopTag.Equals("RE") OrElse xArg.remotedesktopTag.Equals("G")) Then
                Me.pnlChatToolContainer.Controls.Add(Me.picViewDesktop)
            End If
            If ENABLE_VIDEO_CHAT AndAlso (xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("RE") OrElse xArg.VideoChatTag.Equals("G")) Then
                Me.pnlChatToolContainer.Controls.Add(Me.picVideoChat)
            End If

            If ENABLE_AUDIO_RECORD AndAlso xArg.audiorec Then
                Me.pnlChatToolContainer.Controls.Add(Me.picAudioRec)
            End If

            ' The mute icon is shown when the caller asks for it or when VIDEOCALL is set. It
            ' never goes to the overflow panel.
            If addmuteicon OrElse VIDEOCALL Then
                Me.pnlChatToolContainer.Controls.Add(Me.picMicMute)
            End If
            If ENABLE_VOICE_CHAT Then
                Me.pnlChatToolContainer.Controls.Add(Me.picVoiceChat)
            End If

            ' The "more" button and the overflow panel are always added last. SHOW_TOOLBAR decides
            ' which of the two is visible: the expanded panel, or the button that reveals it on
            ' mouse move.
            Me.pnlChatToolContainer.Controls.Add(Me.picMore)
            Me.pnlChatToolContainer.Controls.Add(Me.pnlMoreIcons)

            If Modcommon.SHOW_TOOLBAR Then
                Me.picMore.Visible = False
                Me.pnlMoreIcons.Visible = True
            Else
                Me.pnlMoreIcons.Visible = False
                Me.picMore.Visible = True
            End If
            Me.pnlChatToolContainer.ResumeLayout()

        Catch ex As Exception
            LogData("DisplayChatToolIcons", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the overflow panel with the complementary set of icons. It then refreshes the recent
    ''' icon and recalculates the panel width, both after layout resumes, so the width reflects the
    ''' final set of controls.
    ''' </summary>
    Public Sub DisplayChatToolMoreIcons(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then
                Exit Sub
            End If
            Me.pnlMoreIcons.SuspendLayout()
            Me.pnlMoreIcons.Controls.Clear()

            ' The seal icon is offered only to managers, in unsealed chats that are neither group
            ' chats nor chat rooms.
            If ENABLE_CONFIDENTICAL_MESSAGE AndAlso Not xArg.IsSeal AndAlso ExClient.Client.IsManager AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                Me.pnlMoreIcons.Controls.Add(Me.picSeal)
            End If
            Me.pnlMoreIcons.Controls.Add(Me.picScreenClipper)
            Me.pnlMoreIcons.Controls.Add(Me.picPresetMessage)
            If PluginServices.IsVideoConferencePluginEnabled() Then
                Me.pnlMoreIcons.Controls.Add(Me.picVideoconference)
            End If
            If ENABLE_BUZZ Then
                Me.pnlMoreIcons.Controls.Add(Me.picBuzz)
            End If
            If Modcommon.ICHAT_DESIGN.IsShowFontIconInChatToolbar Then
                Me.pnlMoreIcons.Controls.Add(Me.picText)
            End If
            
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso Not xArg.IsActiveAcknowledgement Then
                Me.pnlMoreIcons.Controls.Add(Me.picAcknowledgment)
            End If
            ' The file send icon is hidden under FILE_BLOCK, which matches the snip handlers that
            ' ignore events while that flag is set.
            If Not FILE_BLOCK Then
                Me.pnlMoreIcons.Controls.Add(Me.picFileSend)
            End If
            If ENABLE_REMOTE_DESKTOP AndAlso String.IsNullOrEmpty(xArg.remotedesktopTag) Then
                Me.pnlMoreIcons.Controls.Add(Me.picViewDesktop)
            End If
            If ENABLE_VIDEO_CHAT AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then
                Me.pnlMoreIcons.Controls.Add(Me.picVideoChat)
            End If

            If ENABLE_AUDIO_RECORD AndAlso Not xArg.audiorec Then
                Me.pnlMoreIcons.Controls.Add(Me.picAudioRec)
            End If

            Me.pnlMoreIcons.ResumeLayout()
            Me.DisplayChatToolRecentIcon(xArg)
            Me.AdjustMorePanelWidth()
        Catch ex As Exception
            LogData("DisplayChatToolMoreIcons", ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' An empty MuteChatTag selects the microphone-on images; any other value selects the
    ''' microphone-off images. The blue variant is used on hover. If an exception occurs, the empty
    ''' Catch falls through and the function returns Nothing.
    ''' </summary>
    Private Function GetmuteImage(Optional ByVal mousehover As Boolean = False) As System.Drawing.Image
        Try
            If Me.GetExtendsArg.MuteChatTag.Equals("") Then
                If mousehover Then
                    Return My.Resources.miconc_blue
                End If
                Return My.Resources.miconc
            Else
                If mousehover Then
                    Return My.Resources.micoffc_blue
                End If
                Return My.Resources.micoffc
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' An unsealed tab gets the lock-settings image, blue on hover. A sealed tab always gets the
    ''' green lock. As in GetmuteImage, an exception leads to a Nothing result.
    ''' </summary>
    Private Function GetSealImage(Optional ByVal mousehover As Boolean = False) As System.Drawing.Image
        Try
            If Me.GetExtendsArg.IsSeal = False Then
                If mousehover Then
                    Return My.Resources.locksettings_blue
                End If
                Return My.Resources.locksettings
            Else
                Return My.Resources.lockgreen
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Uses the non-hover seal image at 0.7 opacity, the same dimming the other leave handlers
    ''' apply.
    ''' </summary>
    Private Function GetSealOpacityImage() As System.Drawing.Image
        Return OM.Common.Modcommon.ChangeOpacity(GetSealImage(), 0.7)
    End Function

End Class
