' Decides how a chat window reacts to an incoming message: pop up, stay minimized, take focus, or
' only flash. The choice depends on the popup preference, the user's status, the idle count, and
' whether the message mentions the current user's display name. ChangeChatWindowState is the entry
' point. It acts on frmMain when DEFAULTVIEW is set and on this form otherwise, and finishes
' through the FlashBeginChat helpers. Smaller helpers add a "Today" date header to the chat HTML
' and turn a CSS style string into a pipe-separated font descriptor.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Timers
Imports System.Media
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Collections.Concurrent
Imports Newtonsoft
Imports OM
Imports OM.Common.ImageFileFormats
Imports OM.Common
Imports OM.Common.Drawing
Imports OM.Common.Imaging
Imports OM.Controls
Imports OM.DragDrop
Imports OM.Host
Imports OM.Spell
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Messenger
Imports OM.Messenger.Account
Imports OM.Messenger.Contact
Imports OM.OMDB
Imports OM.Process
Imports OM.Web
Imports OM.RD
Imports OM.User
Imports OM.File
Imports TortaTro.Modcommon
Imports TortaTro.SharedModule
Imports OM.Plugin
Partial Public Class ChatMaster
    Inherits Details

    ''' <summary>
    ''' The message is filtered before any window work. An API notification goes on only if it is
    ''' also an API alert. Any other message goes on only if xArg is a notification or the body
    ''' contains the display name, ignoring case. A plain message that mentions nobody therefore
    ''' changes nothing.
    ''' </summary>
    Public Sub ChangeChatWindowState(ByVal xArg As ExtendsChatArgs, Optional ByVal clientMessage As protocol.client.Message = Nothing)
        Try
            Dim Message As String = String.Empty
            Dim isApiNotify As Boolean = Actions.IsAPINotify(clientMessage)
            Dim isApiAlert As Boolean = Actions.IsAPIAlert(clientMessage)
            ' Read once here and used only by the "Non-Disturb Display" branches.
            Dim isInNonDisturb As Boolean = UserServices.GetCurrentUser().UserStatus = UserStatus.NonDisturb
            If (clientMessage IsNot Nothing) Then
                Message = clientMessage.Body
            End If
            ' A message object can carry a Nothing body, so it is turned into an empty string
            ' before Contains and CheckEscapeMessage see it.
            If (Message Is Nothing) Then
                Message = String.Empty
            End If

            If isApiNotify Then
                If Not isApiAlert Then Exit Sub
            Else
                If Not xArg.IsNotification Then
                    If Not Modcommon.Contains(Message, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase) Then Exit Sub
                End If

            End If
            If DEFAULTVIEW Then
                If (Not frmMain.Visible) Then
                    ' A hidden main window at a negative X or Y goes through SetWindowSize first,
                    ' so a later branch does not make it visible off screen.
                    If (frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0) Then
                        frmMain.SetWindowSize()
                    End If
                End If

                Try
                    ' When chat idle is on and the user is Available, the window is made visible
                    ' but minimized and sent back, then flashed, bypassing the popup preference.
                    ' Exceptions here are swallowed so the preference logic below still runs.
                    If CHAT_IDLE AndAlso UserServices.GetCurrentUser().UserStatus = UserStatus.Available Then
                        HIDE_MIN = True
                        If Not frmMain.Visible Then
                            frmMain.Visible = True
                        End If
                        If frmMain.WindowState <> FormWindowState.Minimized Then
                            frmMain.SendToBack()
                            frmMain.WindowState = FormWindowState.Minimized
                        End If
                        FlashBeginChat(xArg, CLng(frmMain.Handle), Message)
                        Exit Sub
                    End If

                Catch ex As Exception
                End Try

                If Not xArg.IsSeal Then
                    ' The preference is upper-cased on both sides, so matching ignores case. A
                    ' value matching no Case changes no window state, but the flash step below
                    ' still runs.
                    Select Case CHAT_POPUP.ToUpper

                        Case "Always on Top".ToUpper
                            ' An already active window returns without flashing.
                            If frmMain.CheckWindowActive() Then Exit Sub

                            If Not frmMain.Visible Then
                                frmMain.Visible = True
                            End If

                            If frmMain.WindowState = FormWindowState.Minimized Then
                                ' A Tag of "M" means the window was maximized before it was
                                ' minimized, so it is restored to that state instead of Normal.
                                If frmMain.Tag = "M" Then
                                    frmMain.WindowState = FormWindowState.Maximized
                                Else
                                    frmMain.WindowState = FormWindowState.Normal
                                End If

                            End If

                            xArg.Open = True
                            frmMain.Activate()
                            frmMain.BringToFront()
                            MakeWindowTop(CLng(frmMain.Handle))
                            SetSendFocus()

                        Case "Non-Disturb Display".ToUpper

                            If Not frmMain.Visible Then
                                ' A hidden window is first set minimized without focus, unless the
                                ' idle count lies inside the inclusive non-disturb range, in which
                                ' case it is simply made visible.
                                If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                    SetMinimizedNoFocusWindow(CLng(frmMain.Handle))
                                End If
                                frmMain.Visible = True

                            End If

                            If isInNonDisturb Then
                                ' In non-disturb status, an inactive window is raised only for
                                ' notifications while the idle count is within range. An active
                                ' window instead records the sender's bare JID as the active key
                                ' when the message is a notification or mentions the user.
                                If Not frmMain.CheckWindowActive() Then
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                        If xArg.IsNotification Then
                                            frmMain.ChangeMinimizedWindowState()
                                            frmMain.Activate()
                                            frmMain.BringToFront()
                                            MakeWindowTop(CLng(frmMain.Handle))
                                            SetSendFocus()

                                        End If
                                    End If
                                Else
                                    If xArg.IsNotification OrElse Modcommon.Contains(Message, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase) Then
                                        ActiveChatHelper.SetActiveKey(_sendKey.BareJid.ToString())
                                    End If

                                End If

                            End If

                        Case "In Minimized State".ToUpper
                            ChatwindowStateForMinimizedState(xArg, Message)
                    End Select
                Else

                    ' Sealed args always take the minimized-state handling, whatever the
                    ' preference.
                    ChatwindowStateForMinimizedState(xArg, Message)
                End If

                ' Flashing happens after positioning. API alerts flash unconditionally; other
                ' messages flash only when CheckEscapeMessage returns False, and then through the
                ' chat-room filter in FlashBeginChat.
                If isApiNotify Then
                    If isApiAlert Then FlashBeginChatAlways(CLng(frmMain.Handle))

                Else
                    If Not CheckEscapeMessage(Message) Then
                        FlashBeginChat(xArg, CLng(frmMain.Handle), Message)
                    End If

                End If
            Else
                If Not DEFAULTVIEW Then
                    ' This idle path uses the one-argument FlashBeginChat, which flashes only when
                    ' the form's current arg is a notification.
                    If CHAT_IDLE AndAlso UserServices.GetCurrentUser().UserStatus = UserStatus.Available Then
                        If WindowState <> FormWindowState.Minimized Then
                            SendToBack()
                            WindowState = FormWindowState.Minimized
                        End If
                        FlashBeginChat(CLng(Handle))
                        Exit Sub
                    End If

                    ' If this form is already the foreground window, nothing happens, not even a
                    ' flash.
                    If GetForegroundwindowHandle() = Handle Then Exit Sub

                    If Not xArg.IsSeal Then

                        Select Case CHAT_POPUP.ToUpper
                            Case "Always on Top".ToUpper
                                ' If the main form reports this chat key as active, the window
                                ' only flashes and is not raised.
                                If frmMain.CheckWindowActive(xArg.Key) Then
                                    FlashBeginChatAlways(CLng(Handle))
                                    Exit Sub
                                End If

                                xArg.Open = True
                                ChangeMinimizedWindowState()
                                Activate()
                                BringToFront()
                                MakeWindowTop(CLng(Handle))
                                SetSendFocus()
                            Case "Non-Disturb Display".ToUpper
                                If isInNonDisturb Then
                                    If frmMain.CheckWindowActive(xArg.Key) Then
                                        FlashBeginChatAlways(CLng(Handle))
                                        Exit Sub
                                    End If
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                        If xArg.IsNotification Then
                                            If WindowState = FormWindowState.Minimized Then
                                                ' A minimized window is restored without focus
                                                ' before it is activated and put on top.
                                                ExShowWindow(CLng(Handle), AppWinStyle.NormalNoFocus)

                                            End If

                                            Activate()
                                            BringToFront()
                                            MakeWindowTop(CLng(Handle))
                                            SetSendFocus()

                                        End If
                                    End If

                                End If

                            ' In minimized-state mode this form's window is left alone; only the
                            ' flash below applies.
                            Case "In Minimized State".ToUpper

                        End Select


                    End If


                    If isApiNotify Then
                        If isApiAlert Then
                            FlashBeginChatAlways(CLng(Handle))
                        End If
                    Else
                        If Not CheckEscapeMessage(Message) Then
                            FlashBeginChat(xArg, CLng(Handle), Message)
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Restores to Normal only when the window is minimized and ChatPanel.Tag is not "Max". If
    ''' MAIN_CLOSE is set and DEFAULTVIEW is off, the flag is consumed and the window stays
    ''' minimized for this one call.
    ''' </summary>
    Private Sub ChangeMinimizedWindowState()
        Try
            If WindowState = FormWindowState.Minimized AndAlso Not ChatPanel.Tag = "Max" Then
                If MAIN_CLOSE Then
                    If Not DEFAULTVIEW Then
                        MAIN_CLOSE = False
                        Exit Sub
                    End If
                End If
                WindowState = FormWindowState.Normal
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Public Sub FlashBeginChat(xArg As ExtendsChatArgs, hwnd As Long, message As String)

        Try
            ' Only non-notification chat-room messages with non-empty text that do not mention the
            ' display name are skipped. Everything else flashes, including an empty message.
            If (Not xArg.IsNotification) AndAlso xArg.IsChatRoom AndAlso (Not String.IsNullOrEmpty(message)) _
                   AndAlso (Not Modcommon.Contains(message, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase)) Then Exit Sub

            FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            LogData("FlashBeginChat", ex)
        End Try


    End Sub

    Public Sub FlashBeginChat(hwnd As Long)

        Try
            ' Uses the form's current arg rather than one passed in, so it flashes for
            ' notifications only.
            If Not GetExtendsArg.IsNotification Then Exit Sub

            FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            LogData("FlashBeginChat", ex)
        End Try


    End Sub
    Public Sub CheckForTodayBox()
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub
            Dim xArg = GetExtendsArg()
            ' Passes the browser's current body HTML and the current chat key to the overload.
            CheckForTodayBox(xArg.Key, webChat.Document.Body.OuterHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CheckForTodayBox(cKey As String, html As String)
        Try

            If IsWebBrowserDisposed(True) Then Exit Sub
            Dim strToday = String.Empty

            ' A page with no date header at all gets nothing appended.
            If Not IsExistsDateHeader(html) Then Exit Sub

            ' A header for today is appended only when date headers exist but none reads "Today".
            ' For example, a page whose only header is for yesterday gets today's header box
            ' appended.
            If Not IsExistsDateHeaderTodayYesterday(html, "Today") Then

                strToday = ICHAT_DESIGN.GetDateHeaderBox(Now)
                AppendHtml(cKey, strToday)

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses semicolon-separated CSS declarations into "name|size|color|flags". Property names are
    ''' matched case-sensitively in upper case, while values are checked in lower case. Anything not
    ''' found keeps the defaults of Segoe UI, size 10 and the design's default color. Any exception
    ''' returns Nothing.
    ''' </summary>
    Private Function ConvertTextFormat(str As String) As String
        Try

            Dim strSplit As String() = Split(str, ";")
            Dim fName As String = "Segoe UI"
            Dim fSize As String = "10"
            Dim fStyle As String = String.Empty
            Dim fUnderline As String = String.Empty
            Dim fItalic As String = String.Empty
            Dim fColor As String = ICHAT_DESIGN.GetDefaultFontColor()
            Dim fAlign = String.Empty
            Dim fullStyle As String = String.Empty

            For i As Integer = 0 To strSplit.Length - 1 Step 1

                ' Select Case True runs only the first Case whose Contains test succeeds, so the
                ' order of the Cases decides which property a segment counts as.
                Select Case True

                    Case strSplit(i).Contains("COLOR:")
                        ' Only the text between the first and second colon is kept.
                        fColor = strSplit(i).Split(":"c)(1).Trim()

                    Case strSplit(i).Contains("FONT-FAMILY:")
                        fName = strSplit(i).Split(":"c)(1).Trim()

                    Case strSplit(i).Contains("FONT-SIZE:")
                        ' For example, " 12pt" becomes "12".
                        fSize = strSplit(i).Split(":"c)(1).Trim().Replace("pt", "")

                    Case strSplit(i).Contains("FONT-STYLE:")
                        If (strSplit(i).ToLower.Contains("italic")) Then
                            fItalic = "I"
                        End If

                    Case strSplit(i).Contains("FONT-WEIGHT:")
                        If (strSplit(i).ToLower.Contains("bold")) Then
                            fStyle = "B"
                        End If

                    Case strSplit(i).Contains("TEXT-DECORATION:")
                        If (strSplit(i).ToLower.Contains("underline")) Then
                            fUnderline = "U"
                        End If

                    Case strSplit(i).Contains("TEXT-ALIGN:")
                        ' Any TEXT-ALIGN value sets the R flag, whatever the alignment.
                        fAlign = "R"
                End Select
            Next
            fColor = ConvertTemplateForeColor(fColor)

            ' Flags are concatenated in the order B, I, U, R. For example, "FONT-FAMILY:
            ' Arial;FONT-SIZE: 12pt;FONT-WEIGHT: bold" gives "Arial|12|<converted color>|B".
            fullStyle = fName & "|" & fSize & "|" & fColor & "|" & fStyle & fItalic & fUnderline & fAlign

            ' A style equal to the default collapses to an empty string, so callers receive empty
            ' for default formatting.
            If IsDefaultFontStyle(fullStyle) Then
                fullStyle = String.Empty
            End If

            Return fullStyle

        Catch ex As Exception

        End Try
    End Function
End Class
