' Lets plugins reach the main chat form through IPluginHost, and also holds the start-up
' auto-connect check and a one-time import of a settings.xml file. Nearly every host member wraps
' one call in Try/Catch, logs failures through LogData and then returns the type's default (False,
' 0 or Nothing) instead of throwing back into the plugin. Work that touches the UI or the client
' connection is queued to the form's UI thread with BeginInvoke and returns at once;
' IsActivePluginWindow alone uses the blocking Invoke so it can return a result. DirectConnection
' reads registry flags, config and command-line arguments to decide whether to connect straight
' away, and ReadSettings turns the XML file into a SettingsOption and, unless read-only, applies
' it and deletes the file.
Imports System.ComponentModel
Imports OM
Imports OM.Client
Imports OM.Snip
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports OM.Plugin
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.ChatCommands
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports OM.User
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "IPluginHost"

    ''' <summary>
    ''' Runs on the caller's thread without marshaling, passing False as the second argument of
    ''' SetActiveChatWindow.
    ''' </summary>
    Public Sub SetDetailActiveWindow(key As String) Implements IPluginHost.SetDetailActiveWindow
        Try
            SetActiveChatWindow(key, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetLeftPanelBgColor() As Color Implements IPluginHost.GetLeftPanelBgColor
        Return Template.LEFT_BG_COLOR
    End Function

    Public Function ShowDepartments() As Boolean Implements IPluginHost.ShowDepartments
        Return CanShowDepartments()
    End Function

    ''' <summary>
    ''' The threshold is strictly greater than 200, so 200 users gives False and 201 gives True; if
    ''' the count throws, isMax keeps its default False.
    ''' </summary>
    Public Function IsMaxUsers() As Boolean Implements IPluginHost.IsMaxUsers
        Dim isMax As Boolean
        Try
            isMax = UserCollection.GetUsersCount > 200
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isMax
    End Function

    Public Sub FlashWindow(hwnd As IntPtr) Implements IPluginHost.FlashWindow
        Try
            ' BeginInvoke only queues the lambda, so this Catch sees failures of the queueing
            ' itself; an exception thrown by FlashMe surfaces on the UI thread instead.
            Me.BeginInvoke(Sub()
                               ' HandleRef.ToIntPtr returns the wrapped handle unchanged, so
                               ' FlashMe receives hwnd itself while Me stays referenced for the
                               ' call.
                               FlashWin.FlashMe(System.Runtime.InteropServices.HandleRef.ToIntPtr(New System.Runtime.InteropServices.HandleRef(Me, hwnd)), True)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike FlashWindow, the stop call runs directly on the caller's thread.
    ''' </summary>
    Public Sub StopFlashWindow(hwnd As System.IntPtr) Implements IPluginHost.StopFlashWindow
        Try
            FlashWin.StopWin(hwnd)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing if ImageHandler throws, since extensionFile is never assigned.
    ''' </summary>
    Public Function GetExtensionImgUrl(fileUrl As String) As String Implements IPluginHost.GetExtensionImgUrl
        Dim extensionFile As String
        Try
            extensionFile = ImageHandler.GetExtensionImgString(fileUrl)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return extensionFile
    End Function

    ''' <summary>
    ''' Reads the global setting as is; False is returned only if the read throws.
    ''' </summary>
    Public Function IsCloseInactiveChat() As Boolean Implements IPluginHost.IsCloseInactiveChat
        Dim isClose As Boolean
        Try
            isClose = CLOSE_INACTIVE_CHAT
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isClose
    End Function

    ''' <summary>
    ''' Returns 0 if the read throws.
    ''' </summary>
    Public Function IsCloseInactiveChatMin() As Integer Implements IPluginHost.IsCloseInactiveChatMin
        Dim isCloseMin As Integer
        Try
            isCloseMin = CLOSE_INACTIVE_CHAT_MIN
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isCloseMin
    End Function

    Public Function IsActivePluginInDetail(key As String) _
                                        As Boolean Implements IPluginHost.IsActivePluginInDetail
        Dim isActivePluginKey As Boolean
        Try
            ' Equals here is an ordinal, case-sensitive comparison; if PluginKey yields Nothing
            ' the call throws, is logged, and False is returned.
            isActivePluginKey = PluginKey(ICHAT_TABS.GetActiveChatKey()).Equals(key)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isActivePluginKey
    End Function

    ''' <summary>
    ''' The alert is queued to the UI thread and only key is handed to
    ''' Modcommon.AlertNewPluginMessage.
    ''' </summary>
    Public Sub AlertNewPluginMessage(key As String, message As String) Implements IPluginHost.AlertNewPluginMessage
        Try
            Me.BeginInvoke(Sub()
                               Modcommon.AlertNewPluginMessage(key)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queued so a plugin running on a background thread can open its window through the tray-icon
    ''' path safely on the UI thread.
    ''' </summary>
    Public Sub PluginBeignInvoke(invokeKey As String) Implements IPluginHost.PluginBeignInvoke
        Try
            Me.BeginInvoke(Sub()
                               OpenPluginFromTrayIcon(invokeKey)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsActivePluginWindow(hwnd As System.IntPtr) _
                        As Boolean Implements IPluginHost.IsActivePluginWindow
        Dim ret As Boolean

        Try
            ' Invoke blocks until the UI thread has run the lambda, so ret is set before it is
            ' returned; on failure ret stays False.
            Me.Invoke(Sub()
                          ret = IsActiveWindow(hwnd)
                      End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ret
    End Function

    Public Function IsActiveDirectPluginWindow(hwnd As System.IntPtr) As Boolean Implements IPluginHost.IsActiveDirectPluginWindow
        Dim isActiveWindow As Boolean
        Try
            ' The handle is converted to Long for WinMod and checked on the caller's thread,
            ' without the UI-thread hop used by IsActivePluginWindow.
            isActiveWindow = WinMod.IsActiveWindow(CLng(hwnd))
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isActiveWindow
    End Function

    Public Sub SetValueToRegistry(regSection As String, name As String, value As Object) Implements IPluginHost.SetValueToRegistry
        Try
            RegistryHelper.SetValue(regSection, name, value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If RegistryHelper throws, Nothing is returned rather than defaultValue, so callers should
    ''' not rely on getting their default back on error.
    ''' </summary>
    Public Function GetValueFromRegistry(regSection As String, name As String, defaultValue As Object) As Object Implements IPluginHost.GetValueFromRegistry
        Dim value As Object
        Try
            value = RegistryHelper.GetValue(regSection, name, defaultValue)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return value
    End Function

    ''' <summary>
    ''' These getters read form state on the caller's thread without Invoke.
    ''' </summary>
    Public Function GetMainWindowwidth() As Integer Implements IPluginHost.GetMainWindowwidth
        Return Me.Width
    End Function

    Public Function GetMainWindowLocation() As System.Drawing.Point Implements IPluginHost.GetMainWindowLocation
        Return Me.Location
    End Function

    Public Function GetDefaultView() As Boolean Implements IPluginHost.GetDefaultView
        Return DEFAULTVIEW
    End Function

    Public Function GetCompactChatView() As Boolean Implements IPluginHost.GetCompactChatView
        Return COMPACT_CHAT_VIEW
    End Function

    Public Function IsAbove1_9_17Server() As Boolean Implements IPluginHost.IsAbove1_9_17Server
        Return Is_Above_1_9_17_Server()
    End Function

    Public Function IsAbove1_9_33Server() As Boolean Implements IPluginHost.IsAbove1_9_33Server
        Return Is_Above_1_9_33_Server()
    End Function

    ''' <summary>
    ''' Returns Nothing when the conversion throws.
    ''' </summary>
    Public Function ConvertTextLanguage(text As String) As String Implements IPluginHost.ConvertTextLanguage
        Dim languageText As String
        Try
            languageText = ChangeLanguageForText(text)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return languageText
    End Function

    ''' <summary>
    ''' Returns Nothing when the conversion throws.
    ''' </summary>
    Public Function ConvertEnglishTextLanguage(text As String) As String Implements IPluginHost.ConvertEnglishTextLanguage
        Dim englishText As String
        Try
            englishText = ChangeEnglishText(text)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return englishText
    End Function

    Public Function LanguageCount() As Integer Implements IPluginHost.LanguageCount
        Return Util.LanguageText.Count
    End Function

    Public Function IsRightSidePluginEnabled() As Boolean Implements IPluginHost.IsRightSidePluginEnabled
        Dim isEnabled As Boolean
        Try
            ' The right-side plugin area counts as enabled exactly when the splitter's second
            ' panel is shown.
            isEnabled = Not stcCenter.Panel2Collapsed
        Catch ex As Exception
            LogData(ex)
        End Try

        Return isEnabled
    End Function

    Public Sub AddPluginReplaceMessage(key As String, regex As String, delegatePluginMessage As OpenPluginMessage) _
                                    Implements IPluginHost.AddPluginReplaceMessage
        Try
            ' The regex is registered under key, and RemovePluginReplaceMessage must later be
            ' given that same key to take it away.
            PluginReplaceMessage.AddRegex(key, regex, delegatePluginMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemovePluginReplaceMessage(key As String) Implements IPluginHost.RemovePluginReplaceMessage
        Try
            PluginReplaceMessage.RemoveRegex(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SendMessage(m As OM.Packet.protocol.client.Message) Implements IPluginHost.SendMessage
        Try
            ' The packet is sent later on the UI thread, so send errors are not caught by this
            ' Try.
            Me.BeginInvoke(Sub()
                               ExClient.Client().Send(m)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SendMessage(elements As System.Collections.Generic.Queue(Of OM.Packet.protocol.client.Message)) Implements IPluginHost.SendMessage
        Try
            ' The queue object itself is captured and read only when the delegate runs: items are
            ' not dequeued, and if the caller changes the queue in the meantime, the enumerator
            ' throws InvalidOperationException on the UI thread.
            Me.BeginInvoke(Sub()
                               For Each m In elements
                                   ExClient.Client().Send(m)
                               Next
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowReplyMessage(userID As Long, replyMessageID As String, message As String, messageDate As String) _
                            Implements IPluginHost.ShowReplyMessage
        Try
            Me.BeginInvoke(Sub()
                               ChatMaster.InvokeAppendReplyMessage(userID, replyMessageID, message, messageDate)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUserFromGroupChat(key As String, name As String) Implements IPluginHost.RemoveUserFromGroupChat
        Try
            Me.BeginInvoke(Sub()
                               ChatMaster.InvokeRemoveGroupChatClient(key, name)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AddUsersToGroupChat(groupKey As String, inviteUsers As String) Implements IPluginHost.AddUsersToGroupChat
        Try
            ' Nothing or an empty invite list returns early, so no invite message is appended.
            If String.IsNullOrEmpty(inviteUsers) Then Return

            Me.BeginInvoke(Sub()
                               ChatMaster.AppendInviteMessage(groupKey, inviteUsers)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub RequestDeniedUser(userID As Long, pluginDelegate As PluginArgDelegate) Implements IPluginHost.RequestDeniedUser
        Try
            ' The key joins a fresh unique id with the user id, for example "ab12" and 42 give
            ' "ab12_42", so repeated requests for one user stay apart.
            Dim toDoKey = String.Format("{0}_{1}", GetUniqueAlphaNumericID(), userID)
            ToDoDelegateArgTask.AddPluginDelegate(toDoKey, pluginDelegate)
            ' The address is built as userID@server key of the current client; of the ten flags
            ' that follow, only the sixth is True.
            RequestFilterVCard(String.Format("{0}@{1}", userID, ServerKey(ExClient.Client().UserKey)), _
                               False, False, False, False, False, _
                               True, False, False, False, False, _
                               toDoKey, "", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetNewRecentUserKeys() As String() Implements IPluginHost.GetNewRecentUserKeys
        Return NewRecentUsersHelper.GetRecentUserKeys()
    End Function

    Public Sub UpdateInPluginGroupChat(key As String, type As String, value As String, Optional arg1 As String = "") _
                                    Implements IPluginHost.UpdateInPluginGroupChat
        Try
            ' Nothing is turned into an empty string so that ToUpper below cannot throw.
            If type Is Nothing Then
                type = String.Empty
            End If

            ' Only tabs that carry an extends argument and have a chat form are updated; anything
            ' else returns silently.
            If ICHAT_TABS.GetExtendsArg(key) Is Nothing Then Return

            Dim chatFrm = ICHAT_TABS.GetChatForm(key)

            If chatFrm Is Nothing Then Return

            ' Type matching ignores case, and any type other than ASSIGNEE or STATUS does nothing.
            Select Case type.ToUpper()
                Case "ASSIGNEE"
                    Dim assigneeValue As String = String.Empty
                    Dim assigneeID As Long
                    ' A failed parse leaves assigneeID at 0, so an empty or non-numeric value
                    ' sends an empty assignee and clears the display.
                    Long.TryParse(value, assigneeID)
                    If assigneeID > 0 Then
                        ' CInt narrows the id, so a value above Int32.MaxValue throws
                        ' OverflowException, is logged, and no script runs.
                        Dim assigneeUser = UserCollection.GetUser(CInt(assigneeID))
                        If assigneeUser IsNot Nothing Then
                            Dim img = HtmlHelper.GetUserImagePathOnly(assigneeUser, "", False)
                            ' The image comes before the name, for example name "Ann" and path
                            ' "p.png" give <img src="p.png" /> Ann.
                            assigneeValue = String.Format("<img src=""{1}"" /> {0}", assigneeUser.Name, img)
                        End If
                    End If

                    ' Calls the page script in the chat's embedded browser with the tab key and
                    ' the HTML built above.
                    chatFrm.webChat.Document.InvokeScript("changetaskassignee", {key, assigneeValue})


                Case "STATUS"

                    ' Status and arg1 are passed to the page script unchanged.
                    chatFrm.webChat.Document.InvokeScript("changetaskstatus", {key, value, arg1})

            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    '---end---
#End Region


    ''' <summary>
    ''' Returns True only after Connect has been called; when no credential source applies it
    ''' returns False, and an exception also leaves the default False.
    ''' </summary>
    Private Function DirectConnection() As Boolean

        Try
            Dim linkserverPass As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
            Dim winAuth As Boolean = RegistryHelper.GetValue("Security", RegistryKeyword.WinAuth, False)
            Dim hasUname As Boolean
            ' Arguments are scanned from index 1, so the first element is never checked.
            If _args IsNot Nothing AndAlso _args.Length > 1 Then
                For i = 1 To _args.Length - 1
                    If _args(i).Contains("uname") Then
                        hasUname = True
                    End If
                Next
            End If

            ' Connects directly when Windows auth is on, a uname argument is present, or saving
            ' the password is enabled and a stored link-server password exists.
            If winAuth OrElse hasUname OrElse _
                    (RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) AndAlso _
                    Not String.IsNullOrEmpty(linkserverPass)) Then

                LoadForms(8, True, False)

                ' Config values are applied first so that command-line arguments below can
                ' override the username and password.
                Dim opt = ConfigHelper.Read
                _xClient.ServerIPs = opt.LinkserverIPs
                _xClient.ServerIP = opt.LinkserverIP
                _xClient.ServerPort = opt.LinkserverPort
                _xClient.Username = opt.UserName
                _xClient.IsWinAuth = winAuth
                ' The display name is set from the config username before arguments are read, so a
                ' uname argument does not affect it.
                If String.IsNullOrEmpty(_xClient.Displayname) Then
                    'set display name testing
                    SetCurrentUserName(_xClient.Username)
                End If

                _xClient.Password = opt.Password

                If _args IsNot Nothing AndAlso _args.Length > 1 Then

                    For i = 1 To _args.Length - 1
                        If _args(i).Contains("uname") Then
                            ' Contains matches anywhere, and uname is tested before passw;
                            ' "passw=a=b" yields "a", and an argument without "=" throws
                            ' IndexOutOfRangeException, which skips Connect and returns False.
                            _xClient.Username = _args(i).Split("=")(1).Trim()
                        ElseIf _args(i).Contains("passw") Then
                            _xClient.Password = _args(i).Split("=")(1).Trim()
                        End If
                    Next

                End If

                _xClient.Connect()

                DirectConnection = True

            Else
                DirectConnection = False

            End If

        Catch ex As Exception
            LogData("DirectConnection", ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when settings.xml is absent in the application directory or when any step
    ''' throws.
    ''' </summary>
    Function ReadSettings(ByVal isReadOnly As Boolean) As SettingsOption


        Try
            Dim oXmlDocument As New XmlDataDocument()
            Dim charList As XmlNodeList
            Dim po As New SettingsOption

            Dim configPath = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "settings.xml")
            If IO.File.Exists(configPath) Then
                Dim strValue As String
                Dim x As Integer
                ' Clearing the resolver stops the loader from fetching external resources that the
                ' file refers to.
                oXmlDocument.XmlResolver = Nothing
                oXmlDocument.Load(configPath)
                ' Only the first myXML element is read; if there is none, the indexer yields
                ' Nothing, the next line throws, and Nothing is returned.
                charList = oXmlDocument.GetElementsByTagName("myXML")
                For x = 0 To charList(0).ChildNodes.Count - 1
                    ' Values are trimmed before assignment; if a property needs a conversion that
                    ' fails, the whole read aborts and returns Nothing.
                    strValue = charList(0).ChildNodes.Item(x).InnerText.Trim()

                    ' Tag names match regardless of case, unknown tags are ignored, and a repeated
                    ' tag keeps its last value.
                    Select Case charList(0).ChildNodes.Item(x).Name.ToUpper
                        Case "HIDEPHOTO"
                            po.HidePhoto = strValue
                        Case "WINDOWVIEW"
                            po.WindowView = strValue
                        Case "FAVOURITEUSERS"
                            po.FavouriteUsers = strValue
                        Case "AUTOCOPY"
                            po.AutoCopy = strValue
                        Case "CHATIDLE"
                            po.ChatIdle = strValue
                        Case "BOTTOM"
                            po.Bottom = strValue
                        Case "POPUP"
                            po.Popup = strValue
                        Case "CHATHISTORY"
                            po.ChatHistory = strValue
                        Case "NETWORKPATH"
                            po.NetworkPath = strValue
                        Case "COLORMODE"
                            po.ColorMode = strValue
                        Case "SHARECURSOR"
                            po.ShareCursor = strValue
                        Case "CONTROLDESKTOP"
                            po.ControlDesktop = strValue
                        Case "UPDATEINTERVAL"
                            po.UpdateInterval = strValue
                        Case "DUPLEX"
                            po.Duplex = strValue
                        Case "ECHOCANCEL"
                            po.EchoCancel = strValue
                        Case "GENEXIT"
                            po.ConfirmationExit = strValue
                        Case "SPELLCHECK"
                            po.SpellCheck = strValue
                        Case "CLICKCHAT"
                            po.ClickChat = strValue
                        Case "STATUSPOPUP"
                            po.StatusPopup = strValue
                        Case "STARTUP"
                            po.LoadStartup = strValue
                        ' IDLE and CHATIDLE both set ChatIdle, so whichever appears later in the
                        ' file wins.
                        Case "IDLE"
                            po.ChatIdle = strValue
                        Case "IDLEMINUTE"
                            po.IdleMinute = strValue
                        Case "LANGUAGE"
                            po.Language = strValue
                        Case "OFFLINEUSER"
                            po.OfflineUser = strValue
                        Case "SERVERIP"
                            po.ServerIP = strValue
                    End Select

                Next x

                ' Saving, applying and then deleting happens in that order, so a failure before
                ' DeleteFile leaves the file for the next call, while success makes later calls
                ' find no file and return Nothing.
                If Not isReadOnly Then
                    If Not String.IsNullOrEmpty(po.ServerIP) Then
                        ConfigHelper.Save(po.ServerIP)
                    End If

                    UserSettings.SetSettingsOptions(po)
                    DeleteFile(configPath)
                End If

                Return po
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


End Class
