' A popup form that announces an incoming voice or video call inside a hosted browser control, and
' is made topmost as soon as it is constructed. On load it writes a blank page holding the call
' markup, injects a style sheet and a script, and sets a helper object as ObjectForScripting for
' the page's script. The markup's buttons call voicevideoaccept and voicevideodecline.
' ShowVoipNotification fills the page by invoking showvoipnotification, or calls
' ShowPlainNotification when there is no document. HideVoipNotification runs hidevoipnotification
' and then closes and disposes the form.
Imports OM.Common.Func

Public Class VoipNotification

    ''' <summary>
    ''' Built with this form as its argument and assigned to ObjectForScripting only while that
    ''' property is still empty.
    ''' </summary>
    Private _notificationScript As New ChatScriptHelper(Me)
    Const SWP_NOSIZE As UInteger = &H1
    Const SWP_NOMOVE As UInteger = &H2
    ''' <summary>
    ''' Combining no-move and no-size makes SetWindowPos change only the z-order, so the zero
    ''' position and size passed in the constructor are ignored.
    ''' </summary>
    Const TOPMOST_FLAGS As UInteger = SWP_NOMOVE Or SWP_NOSIZE
    Declare Function SetWindowPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    ''' <summary>
    ''' Passed as hWndInsertAfter, so the window is placed in the topmost band.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    ''' <summary>
    ''' Reading Me.Handle after InitializeComponent makes the window handle exist, so SetWindowPos
    ''' can pin the form on top before it is shown.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, TOPMOST_FLAGS)

    End Sub
    Private Sub VoipNotification_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Errors are logged rather than raised, so a failed page write never stops the form
            ' from loading.
            BrowserControlDocumentWrite()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub BrowserControlDocumentWrite()
        Try
            ' The page is built only while there is no document. A repeat call skips the write,
            ' but AssignStyleSheet still runs and appends another style sheet and script.
            If Me.webNotification.Document Is Nothing Then
                Dim htmlText = String.Format("<html><body>{0}</body></html>", GetVoipNotificationHtml())
                ' The blank navigation gives the control a document, which OpenNew(True) then
                ' replaces with htmlText.
                Me.webNotification.Navigate("about:blank")
                Me.webNotification.Document.OpenNew(True).Write(htmlText)
            End If
            AssignStyleSheet()
            If Me.webNotification.ObjectForScripting Is Nothing Then
                Me.webNotification.ObjectForScripting = _notificationScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AssignStyleSheet()
        Try
            Dim MySheet As Object

            ' The sheet is created through the MSHTML document interface and stored as Object, so
            ' setting cssText is late bound.
            MySheet = CType(CType(Me.webNotification.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            MySheet.cssText = HtmlHelper.GetVoipNotificationCSS()

            ' Indexing the first head element throws if there is none, and that error is caught
            ' and logged below.
            Dim head = Me.webNotification.Document.GetElementsByTagName("head")(0)
            Dim s = Me.webNotification.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = s.DomElement
            ' The common script is placed before the notification script, joined by a newline, in
            ' one script element.
            element.text = HtmlHelper.GetCommonJs() & vbNewLine & HtmlHelper.GetVoipNotificationJS()
            head.AppendChild(s)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The markup is built as CData pieces with each image's source string in between, and Value
    ''' then joins all text unescaped. The XML wrapper never parses the HTML. For example, the piece
    ''' ending in src=", then voiceAcceptImg, then the piece starting with a quote yield one
    ''' complete src attribute.
    ''' </summary>
    Private Function GetVoipNotificationHtml() As String
        ' If anything throws, result stays Nothing, and String.Format in the caller then puts
        ' nothing between the body tags.
        Dim result As String
        Try

            Dim voiceAcceptImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_accept_32_green, "voice_call_accept_32_green.png")
            Dim videoAcceptImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_call_accept_32_green, "video_call_accept_32_green.png")
            Dim declineImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_close_32, "voice_call_close_32.png")
            ' The tooltips pass through ChangeLanguageForText, while the markup itself is fixed
            ' text.
            Dim acceptTooltip = ChangeLanguageForText("Accept")
            Dim declineTooltip = ChangeLanguageForText("Decline")

            Dim mainEle = New XElement("html")

            ' The photo src, the name, the group name and the status elements start empty, and the
            ' group block starts with the hide class.
            mainEle.Add(New XCData(vbLf &
                                   "<div id=""voip-notification"">" & vbLf &
                                   vbTab + "<div class=""uphoto""><img class=""photo middle"" src=""""></div>" & vbLf &
                                   vbTab + "<div class=""uname""><span class=""name""></span>" & vbLf &
                                   vbTab + "<div class=""group-name hide"">" & vbLf &
                                   vbTab & vbTab + "<img class='gphoto' />" & vbLf &
                                   vbTab & vbTab + "<span class='gname'></span>" & vbLf &
                                   vbTab + "</div>" & vbLf &
                                   vbTab & vbTab + "<span class=""call-status""></span></div>" & vbLf &
                                   vbTab + "<div class=""call-buttons"">" & vbLf &
                                   vbTab & vbTab + "<img id='voice-accept' src=""")) 'Voice button
            mainEle.Add(voiceAcceptImg)
            mainEle.Add(New XCData(""" onclick=""voicevideoaccept('voice');"" title=""" + acceptTooltip + """ />" & vbLf &
                                   vbTab & vbTab + "<img id='video-accept' src="""))
            mainEle.Add(videoAcceptImg)
            mainEle.Add(New XCData(""" onclick=""voicevideoaccept('video');"" title=""" + acceptTooltip + """ />" & vbLf &
                                   vbTab & vbTab + "<img src=""")) 'Decline button
            mainEle.Add(declineImg)
            mainEle.Add(New XCData(""" onclick='voicevideodecline();' title=""" + declineTooltip + """ />" & vbLf &
                                   vbTab + "</div>" & vbLf &
                                   "</div>" & vbLf))
            ' Value joins the text of every added node in the order they were added.
            result = mainEle.Value
        Catch ex As Exception
            LogData(ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Needs the page loaded with a showvoipnotification function (without a page the plain popup
    ''' is shown). The nine arguments are positional and must match its parameter order.
    ''' </summary>
    Public Sub ShowVoipNotification(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal isVoice As Boolean)
        Try

            ' The user's photo path is looked up by display name, not by key.
            Dim path = HtmlHelper.GetUserImagePathOnly(UserCollection.GetUserByName(name), name, True)
            ' IIf evaluates both translations and returns Object, which is then converted to
            ' String.
            Dim msg As String = IIf(isVoice, ChangeLanguageForText("Incoming voice call..."), ChangeLanguageForText("Incoming video call..."))
            ' Fixed at 1 and passed as the seventh value.
            Dim imageType As Int16 = 1
            Dim groupPhotoPath As String = String.Empty
            Dim groupTitle As String = String.Empty
            ' xArg is fetched for every key but used only when the key marks a group call.
            Dim xArg = ICHAT_TABS.GetExtendsArg(key)

            ' Only keys containing "conference." get a group title and photo. For any other key
            ' both stay empty strings and are sent that way.
            If key.Contains("conference.") Then
                groupTitle = GetGroupTitle(xArg)
                groupPhotoPath = GetGroupPhotoPath(xArg, True)
            End If
            ' Without a document, the plain popup is shown and the script call is skipped.
            If webNotification.Document Is Nothing Then ShowPlainNotification(key, name, channel, isVoice, msg) : Exit Sub
            ' Every value is stored in a String array. imageType is converted implicitly, and
            ' isVoice goes through CBit first.
            webNotification.Document.InvokeScript("showvoipnotification", New String() {name, path, msg, CBit(isVoice), key, channel, imageType, groupTitle, groupPhotoPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub HideVoipNotification()
        Try
            ' The hide script runs only when a document exists, while Close and Dispose run either
            ' way.
            If webNotification.Document IsNot Nothing Then webNotification.Document.InvokeScript("hidevoipnotification")
            Close()
            ' After Dispose the instance cannot be shown again, so each call needs a new form.
            Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
