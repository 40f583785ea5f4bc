' Reads and writes the client's XML settings file through late-bound MSXML DOM objects, locating
' it with GetPath each time and expecting a ConfigOpt root element. Read resolves the link server,
' user name and password, falling back from an explicit argument to the file, the registry, saved
' settings and a built-in list, then splits the first server entry into host and port. ReadAll
' copies each known element into a ConfigOpt as text, while Save and DeleteNodes edit the same
' file in place. The Convert functions translate between stored codes and display labels.
Imports OM
Imports System.IO
Imports System.Windows.Forms
Imports OM.Common
Friend NotInheritable Class ConfigHelper
    Inherits ConfigMaster
    ''' <summary>
    ''' Starts from the given credentials, but a Username or Passw element in the file replaces
    ''' them. Any exception, such as an unreadable file, is logged and the ConfigOpt is returned
    ''' with none of its address or credential fields set, because they are only assigned after all
    ''' parsing succeeds.
    ''' </summary>
    Public Shared Function Read(ByVal uName As String, ByVal passw As String,ByVal serverIP As String) As ConfigOpt
        Dim opt As New ConfigOpt
        Dim svr As String = String.Empty
        Dim ip As String = String.Empty
        ' Fallback port, kept when the first server entry has no port of its own, or has several
        ' colons and no bracket.
        Dim port As Integer = 14121
        Try
            If System.IO.File.Exists(GetPath) Then
                ' The file is loaded fresh on every call, so changes made by Save or DeleteNodes
                ' are seen at once.
                Dim doc = CreateObject("Msxml2.DOMDocument")
                doc.Load(GetPath)
                Dim root = doc.selectSingleNode("ConfigOpt")
                If root IsNot Nothing Then
                    Dim sel = root.selectSingleNode("Linkserver")
                    If sel IsNot Nothing Then
                        svr = sel.Text
                    End If
                    sel = root.selectSingleNode("Username")
                    If sel IsNot Nothing Then
                        uName = sel.text
                    End If
                    sel = root.selectSingleNode("Passw")
                    If sel IsNot Nothing Then
                        passw = sel.text
                    End If
                End If
            End If
            ' An explicit server string wins over the file, and a non-empty file value is kept. An
            ' empty one falls back to the registry and then ReadSettings when HaveProductName is
            ' true, and otherwise to the built-in list.
            If Not String.IsNullOrEmpty(serverIP) Then
                svr = serverIP
            ElseIf String.IsNullOrEmpty(svr) Then
                If HaveProductName() Then
                    svr = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, svr).ToString
                    If String.IsNullOrEmpty(svr) Then
                        ' Consulted only when the registry value is empty; a Nothing result or a
                        ' blank ServerIP leaves svr empty, which later gives an empty host and the
                        ' default port.
                        Dim result = frmMain.ReadSettings(True)
                        If result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.ServerIP) Then
                            svr = result.ServerIP
                        End If
                    End If
                Else 'main site server info
                    svr = "chatserver.example:14117;chatserver.example"
                End If
            End If

            ' Entries are separated by semicolons and only the first is parsed: "a:5000;b" gives
            ' ip "a" and port 5000.
            Dim arrSvr() As String = svr.Split(";")
            Dim arrIP() As String = arrSvr(0).Split(":")
            ip = arrIP(0)
            If arrIP.Length = 2 Then
                ' CInt throws on a non-numeric port. The Catch then returns opt without any
                ' address fields set.
                port = CInt(arrIP(1))
            ElseIf arrIP.Length > 2 Then
                ' More than two colon parts is read as an IPv6 form. "[fe80::1]:5000" splits into
                ' four parts, so the last becomes port 5000 and the rest rejoins to "[fe80::1]".
                ' Without a "]" in svr, as in "fe80::1", the whole entry becomes the host and the
                ' default port remains.
                If svr.Contains("]") Then
                    port = CInt(arrIP(arrIP.Length - 1))
                    ip = String.Join(":", arrIP, 0, arrIP.Length - 1)
                Else
                    ip = arrSvr(0)
                End If
            End If

            ' LinkserverIPs keeps the full list, while LinkserverIP and LinkserverPort describe
            ' only the first entry.
            opt.LinkserverIPs = svr
            opt.LinkserverIP = ip
            opt.LinkserverPort = port
            opt.UserName = uName
            opt.Password = passw

        Catch ex As Exception
            LogData("ConfigHelper-Read", ex)
        End Try
        Return opt
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing, and an empty ConfigOpt when it has no ConfigOpt
    ''' root. After an exception it returns whatever was filled in so far. Missing elements come
    ''' back as empty strings through ReadNode.
    ''' </summary>
    Public Shared Function ReadAll() As ConfigOpt
        Dim opt As ConfigOpt = Nothing
        Try
            Dim svr As String = String.Empty
            Dim port As String = String.Empty
            If Not System.IO.File.Exists(GetPath) Then Return Nothing
            opt = New ConfigOpt
            Dim doc = CreateObject("Msxml2.DOMDocument")
            doc.Load(GetPath)
            Dim root = doc.selectSingleNode("ConfigOpt")
            If root IsNot Nothing Then
                ' The Linkserver text is stored unparsed here, unlike Read, which splits it into
                ' host and port.
                opt.LinkserverIP = ReadNode(root, "Linkserver")
                opt.UserName = ReadNode(root, "Username")
                opt.Password = ReadNode(root, "Passw")

                opt.ProfilePicture = ReadNode(root, "ProfilePicture")
                opt.FavoritesTab = ReadNode(root, "FavoritesTab")
                opt.RecentTab = ReadNode(root, "RecentTab")

                opt.WindowView = ReadNode(root, "WindowView")
                opt.ChatView = ReadNode(root, "ChatView")
                opt.ConfirmExit = ReadNode(root, "ConfirmExit")
                opt.WindowsStartup = ReadNode(root, "WindowsStartup")
                opt.SpellChecker = ReadNode(root, "SpellChecker")
                opt.SingleClickChat = ReadNode(root, "SingleClickChat")

                opt.ShowIdle = ReadNode(root, "ShowIdle")
                opt.IdleInterval = ReadNode(root, "IdleInterval")

                opt.StatusNotification = ReadNode(root, "StatusNotification")
                opt.OfflineUsersGroup = ReadNode(root, "OfflineUsersGroup")

                opt.SignOutAll = ReadNode(root, "SignOutAll")

                opt.DefaultLanguage = ReadNode(root, "DefaultLanguage")

                opt.MinimizeIdle = ReadNode(root, "MinimizeIdle")

                opt.HistoryDefault = ReadNode(root, "HistoryDefault")

                opt.NewChatPopup = ReadNode(root, "NewChatPopup")
                opt.NewMessagePopup = ReadNode(root, "NewChatPopup") 'new messagepopup config has been removed so use new chatpopup config to replace

                opt.AutoCopyText = ReadNode(root, "AutoCopyText")
                opt.ConvertNetworkPath = ReadNode(root, "ConvertNetworkPath")
                opt.LeaveGroupChat = ReadNode(root, "LeaveGroupChat")
                opt.IncludeOfflineUsersGroup = ReadNode(root, "IncludeOfflineUsersGroup")
                opt.AutoSwitchNewTab = ReadNode(root, "AutoSwitchNewTab")

                opt.RDColor = ReadNode(root, "RDColor")
                opt.RDInterval = ReadNode(root, "RDInterval")
                opt.RDShareCursor = ReadNode(root, "RDShareCursor")
                opt.RDAllowControl = ReadNode(root, "RDAllowControl")

                opt.DuplexMode = ReadNode(root, "DuplexMode")
                opt.EchoCancellation = ReadNode(root, "EchoCancellation")

                opt.SoundLogin = ReadNode(root, "SoundLogin")
                opt.SoundLogout = ReadNode(root, "SoundLogout")
                opt.SoundMessage = ReadNode(root, "SoundMessage")
                opt.SoundRing = ReadNode(root, "SoundRing")
                opt.SoundBuzz = ReadNode(root, "SoundBuzz")

                opt.ShowToolbar = ReadNode(root, "ShowToolbar")

                opt.ShowUserPopupMessage = ReadNode(root, "ShowUserPopupMessage")

                ' The element is named Debug in the file but fills IsDebug.
                opt.IsDebug = ReadNode(root, "Debug")
                opt.MultipleClient = ReadNode(root, "MultipleClient")
            End If
        Catch ex As Exception
            LogData("ConfigHelper-ReadAll", ex)
        End Try
        Return opt
    End Function

    ''' <summary>
    ''' Looks up a child element by name on a late-bound DOM node and returns its text, so an absent
    ''' element yields an empty string rather than Nothing.
    ''' </summary>
    Private Shared Function ReadNode(ByVal Lroot As Object, ByVal [text] As String) As String
        Dim val As String = String.Empty
        Dim obj As Object
        obj = Lroot.selectSingleNode([text])
        If obj IsNot Nothing Then
            val = obj.text
        End If
        Return val
    End Function

    ''' <summary>
    ''' Takes the stored user name and password from the registry's Security section and unprotects
    ''' the password only when one is stored. It passes an empty server string, so the file and the
    ''' fallback chain pick the server.
    ''' </summary>
    Public Shared Function Read() As ConfigOpt
        Dim enc As String = String.Empty
        Dim uName As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverUsername)
        Dim passw As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
        If Not String.IsNullOrEmpty(passw) Then enc = UnprotectForUser(passw, "ENCRYPTION_KEY_PLACEHOLDER")
        Return ConfigHelper.Read(uName, enc,"")
    End Function

    ''' <summary>
    ''' Changes only an existing Linkserver element and writes the file only when the text differs.
    ''' A missing file, root or element leaves everything unchanged, and errors are logged, not
    ''' raised.
    ''' </summary>
    Public Shared Sub Save(ByVal serverIP As String)
        Try
            Dim path = GetPath()
            If Not System.IO.File.Exists(path) Then Return
            Dim doc = CreateObject("Msxml2.DOMDocument")
            doc.Load(GetPath)
            Dim root = doc.selectSingleNode("ConfigOpt")
            If root IsNot Nothing Then
                Dim sel = root.selectSingleNode("Linkserver")
                If sel IsNot Nothing Then
                    If sel.Text <> serverIP Then
                        sel.Text = serverIP
                        doc.Save(path)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes each named direct child of the root that exists and skips names that don't. The file
    ''' is saved whenever the root exists, even if nothing was removed.
    ''' </summary>
    Public Shared Sub DeleteNodes(ByVal nodes() As String)
        Try
            Dim path = GetPath()
            If Not System.IO.File.Exists(path) Then Return
            Dim doc = CreateObject("Msxml2.DOMDocument")
            doc.Load(GetPath)
            Dim root = doc.selectSingleNode("ConfigOpt")
            If root IsNot Nothing Then
                Dim obj As Object
                For Each s In nodes
                    obj = root.selectSingleNode(s)
                    If obj IsNot Nothing Then
                        root.removeChild(obj)
                    End If
                Next
                doc.Save(path)
            End If
        Catch ex As Exception
            LogData("ConfigHelper-DeleteNodes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matching ignores case, so "compact" gives True and any other value gives False. The Boolean
    ''' is returned in its string form, "True" or "False".
    ''' </summary>
    Public Shared Function ConvertChatViewToDisplay(ByVal val As String) As String
        Dim res As Boolean
        Select Case val.ToUpper
            Case "COMPACT"
                res = True
            Case Else
                res = False
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match of a stored history code to its label, the reverse of
    ''' ConvertChatHistoryToConfigSave; any other code returns Nothing.
    ''' </summary>
    Public Shared Function ConvertChatHistoryToDisplay(ByVal val As String) As String
        Dim res As String
        Select Case val
            Case "NONE"
                res = "None"
            Case "TODAY"
                res = "Today"
            Case "YESTERDAY"
                res = "From Yesterday"
            Case "3"
                res = "Last 3 Days"
            Case "7"
                res = "Last 7 Days"
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Maps labels back to the codes read by ConvertChatHistoryToDisplay, for example "Last 3 Days"
    ''' to "3". Unknown labels give Nothing.
    ''' </summary>
    Public Shared Function ConvertChatHistoryToConfigSave(ByVal val As String) As String
        Dim res As String
        Select Case val
            Case "None"
                res = "NONE"
            Case "Today"
                res = "TODAY"
            Case "From Yesterday"
                res = "YESTERDAY"
            Case "Last 3 Days"
                res = "3"
            Case "Last 7 Days"
                res = "7"
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Codes are upper-cased before matching, so "top" gives "Always on Top"; other codes give
    ''' Nothing.
    ''' </summary>
    Public Shared Function ConvertChatPopupToDisplay(ByVal val As String) As String
        Dim res As String
        Select Case val.ToUpper
            Case "TOP"
                res = "Always on Top"
            Case "MINIMIZE"
                res = "In Minimized State"
            Case "NON-DISTURB"
                res = "Non-Disturb Display"
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Case-sensitive reverse of ConvertChatPopupToDisplay: labels must match exactly, or Nothing
    ''' is returned.
    ''' </summary>
    Public Shared Function ConvertChatPopupToConfigSave(ByVal val As String) As String
        Dim res As String
        Select Case val
            Case "Always on Top"
                res = "TOP"
            Case "In Minimized State"
                res = "MINIMIZE"
            Case "Non-Disturb Display"
                res = "NON-DISTURB"
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Turns a stored colour depth into a list index, so "24" parses to 24 and becomes 1. Text that
    ''' fails to parse leaves 0, returned as index 0, and numbers other than 16, 24 and 32 pass
    ''' through unchanged.
    ''' </summary>
    Public Shared Function ConvertRDColorToDisplay(ByVal val As String) As Short
        Dim res As Short
        Short.TryParse(val, res)
        Select Case res
            Case 16
                res = 0
            Case 24
                res = 1
            Case 32
                res = 2
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Reverse of ConvertRDColorToDisplay, so index "2" becomes 32. Unparsable text also yields 0
    ''' and so becomes 16, while other numbers pass through unchanged.
    ''' </summary>
    Public Shared Function ConvertRDColorToConfigSave(ByVal val As String) As Short
        Dim res As Short
        Short.TryParse(val, res)
        Select Case res
            Case 0
                res = 16
            Case 1
                res = 24
            Case 2
                res = 32
        End Select
        Return res
    End Function

End Class
