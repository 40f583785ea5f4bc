' Shows the wall web page inside this form's browser control and connects it to the rest of the
' program. LoadWall looks up the server plugin record, builds a URL that carries a token, and
' navigates to it. The _isLoaded flag stops a second load and keeps RaiseMessage and RaiseOnActive
' from calling page script before a page exists. WallScriptHelper is the object that page script
' calls back into. InvalidToken clears the stored value and the flag so that a fresh load can run.
' Ctrl+letter keys switch the main window's tabs.
Imports OM.Common.Func

Public Class OfficeWall
    Inherits OutputPlugin


    ''' <summary>
    ''' Built with this form as its owner and set as ObjectForScripting in Load, so the page's
    ''' script reaches its public methods.
    ''' </summary>
    Public ChatScript As New WallScriptHelper(Me)
    ''' <summary>
    ''' Set only after LoadURL returns without throwing and cleared only by InvalidToken; the
    ''' credential-post path exits before it is set.
    ''' </summary>
    Private _isLoaded As Boolean
    Public Sub New()
        InitializeComponent()
        Me.Name = "OutputWall"
        ' "OutputWall" is also the string RaiseMessage compares with frmMain.ActivePluginName.
        Me.PluginName = Me.Name
    End Sub

    Private Sub OfficeWall_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Lets the form's KeyDown handler see key presses before focused child controls receive
        ' them.
        Me.KeyPreview = True
        ShowBorder(False)
        Me.webOutputPlugin.ObjectForScripting = Me.ChatScript
    End Sub

    ''' <summary>
    ''' isClearCache clears the cache before navigating; argument is a raw query fragment added
    ''' after the token in the default branch.
    ''' </summary>
    Public Sub LoadWall(Optional isClearCache As Boolean = True, Optional argument As String = "")
        Try
            Dim sPlugin = ServerPluginServices.GetServerPlugin("Output Wall")
            ' A call made while _isLoaded is True does nothing, so a reload must first reset the
            ' flag, as InvalidToken does.
            If sPlugin Is Nothing OrElse _isLoaded Then Exit Sub

            Dim sToken As String = ServerPluginServices.GetPluginToken()
            If isClearCache Then Me.ClearCache()
            Dim tickUrl As String
            If sPlugin.Name = "Output Time" Then
                Dim spluginGivenName As String = ServerPluginServices.TrimPluginName(sPlugin.Name)
                Dim appID As String = Modcommon.OMDB.GetSettingsValue(spluginGivenName, "", False)
                ' With no stored app ID, the code posts the client credentials to the /otoauth
                ' form instead of loading the wall.
                If String.IsNullOrEmpty(appID) Then
                    ' to get access token
                    sToken = ServerPluginServices.GetPluginToken(spluginGivenName)
                    Dim strParam As String =
                        "noheader=1&api_url={0}&client_id={1}&client_secret={2}&token={3}&refresh={4}"
                    ' The refresh parameter is a new GUID on every call, so each post body
                    ' differs.
                    strParam = String.Format(strParam, sPlugin.URL & "/api/", sPlugin.ClientID, sPlugin.ClientSecret, sToken, Guid.NewGuid.ToString)
                    Dim encoding = System.Text.Encoding.UTF8
                    Dim byteData As Byte() = OM.Common.Func.StringToBytes(strParam)
                    tickUrl = sPlugin.URL & "/otoauth"
                    Console.WriteLine(tickUrl)
                    ' Posts the URL-encoded body and returns before LoadURL, so _isLoaded stays
                    ' False on this path.
                    Me.webOutputPlugin.Navigate(tickUrl, "", byteData, "Content-Type: application/x-www-form-urlencoded")
                    Exit Sub
                Else
                    ' to get tickboard list
                    sToken = String.Format("oauth_token={0}", appID)
                    ' Example: a URL ending in "/index.php" becomes
                    ' ".../wall?noheader=1&oauth_token=<appID>".
                    tickUrl = String.Format("{0}?noheader=1&{1}", sPlugin.URL.Replace("/index.php", "/wall"), sToken)
                End If
            Else
                sToken = String.Format("&token={0}", sToken)
                If Not String.IsNullOrEmpty(argument) Then
                    argument = String.Format("&{0}", argument)
                End If
                ' Example: token t with argument "id=5" gives URL?noheader=1&token=t&id=5; an
                ' empty argument leaves only the token.
                tickUrl = String.Format("{0}?noheader=1{1}{2}", sPlugin.URL, sToken, argument)
            End If

            Me.LoadURL(tickUrl)
            _isLoaded = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub RaiseMessage(message As String)
        Try
            If Not Me._isLoaded Then Exit Sub
            ' The second argument is "true" when another plugin is active and "false" when
            ' OutputWall is, lowercased to match script booleans.
            Me.webOutputPlugin.Document.InvokeScript("onmessage", New String() {message, (frmMain.ActivePluginName <> "OutputWall").ToString.ToLower})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub RaiseOnActive()
        Try
            If Not Me._isLoaded OrElse Me.webOutputPlugin.Document Is Nothing Then Exit Sub
            Me.webOutputPlugin.Document.InvokeScript("onActive")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub InvalidToken()
        Try
            Dim sPlugin = ServerPluginServices.GetServerPlugin("Output Wall")
            If sPlugin Is Nothing Then Exit Sub

            ' Blanking the value saved under the trimmed plugin name makes the app-ID check in
            ' LoadWall read an empty value on the next load.
            Modcommon.OMDB.SaveSettingstoDB(ServerPluginServices.TrimPluginName(sPlugin.Name), String.Empty)

            ' The flag must be reset first, or the guard in LoadWall would return at once.
            _isLoaded = False
            Me.LoadWall(True)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub OfficeWall_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            ' Only the six listed Ctrl combinations are consumed; SuppressKeyPress keeps them from
            ' reaching the focused control, and all other keys pass through.
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.M
                        frmMain.ChangeMailListTab()
                        e.SuppressKeyPress = True
                    Case Keys.R
                        frmMain.ChangeReminderListTab()
                        e.SuppressKeyPress = True
                    Case Keys.D
                        frmMain.ChangeDeskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.W
                        frmMain.ChangeWallListTab()
                        e.SuppressKeyPress = True
                    Case Keys.T
                        frmMain.ChangeTaskListTab()
                        e.SuppressKeyPress = True
                    Case Keys.N
                        frmMain.ChangeNotesListTab()
                        e.SuppressKeyPress = True

                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
