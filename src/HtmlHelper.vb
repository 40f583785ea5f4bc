' HTML pieces of the chat and log pages: embedded images, user/room photos, file and audio markup, reply quotes,
' the page styles/scripts of the current chat design, and opening/moving received files.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports OM.Common
Imports OM.User

Public Module HtmlHelper
    Private ReadOnly FileLinkRegex As New Regex("window\.external\.(OpenReceivedFile|OpenOrDownloadFile)\('(?<uri>[^']*)'", RegexOptions.IgnoreCase)

#Region "Images"
    ''' <summary>Writes the image once into TEMP_PATH under fileName and returns its file URI for a src attribute.</summary>
    Public Function EmbedImageToSourcePath(img As Image, fileName As String) As String
        Try
            ' No image or no name gives an empty string, which ImageTag puts into src as is.
            If img Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return String.Empty
            Dim path As String = IO.Path.Combine(TEMP_PATH, fileName)
            ' An existing file of that name is reused without saving, so a name must belong to one
            ' image only: a different image under the same name keeps showing the first.
            If Not IO.File.Exists(path) Then
                IO.Directory.CreateDirectory(TEMP_PATH)
                img.Save(path)
            End If
            Return New Uri(path).AbsoluteUri
        Catch ex As Exception
            Func.LogData(ex)
            Return String.Empty
        End Try
    End Function

    Public Function EmbedImageToHtmlImage(img As Image, fileName As String, Optional title As String = "", Optional cssClass As String = "", Optional attributes As String = "") As String
        Return ImageTag(EmbedImageToSourcePath(img, fileName), title, cssClass, attributes, 0, 0)
    End Function

    Public Function EmbedImageToHtmlImage(imagePath As String, Optional title As String = "", Optional cssClass As String = "", Optional attributes As String = "", Optional width As Integer = 0, Optional height As Integer = 0) As String
        Dim src As String = imagePath
        ' Only paths of existing files become file URIs; anything else, such as a URI already,
        ' goes into src unchanged.
        If Not String.IsNullOrEmpty(imagePath) AndAlso IO.File.Exists(imagePath) Then src = New Uri(imagePath).AbsoluteUri
        Return ImageTag(src, title, cssClass, attributes, width, height)
    End Function

    Private Function ImageTag(src As String, title As String, cssClass As String, attributes As String, width As Integer, height As Integer) As String
        ' Only title is HTML-encoded; src, class and attributes go in as given, so callers pass
        ' them ready for markup. A width or height of 0 leaves that attribute out.
        Dim sb As New StringBuilder("<img src=""" & src & """")
        If Not String.IsNullOrEmpty(title) Then sb.Append(" title=""" & Net.WebUtility.HtmlEncode(title) & """")
        If Not String.IsNullOrEmpty(cssClass) Then sb.Append(" class=""" & cssClass & """")
        If width > 0 Then sb.Append(" width=""" & width & """")
        If height > 0 Then sb.Append(" height=""" & height & """")
        If Not String.IsNullOrEmpty(attributes) Then sb.Append(" " & attributes)
        Return sb.Append(" />").ToString()
    End Function

    Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String
        Return ICHAT_DESIGN.GetBulletImage(title, cssClass)
    End Function

    Public Function GetStarredImage(Optional cssClass As String = "") As String
        ' Returns a file URI for a src attribute, not a whole img tag.
        Return EmbedImageToSourcePath(My.Resources.stary, "stary.png")
    End Function

    Public Function GetSealImage() As String
        Return EmbedImageToSourcePath(My.Resources.lock_20, "lock_20.png")
    End Function

    ''' <summary>The icon of a call notice: missed/declined calls get the closed-call icon, the others the accepted one.</summary>
    Public Function GetCallImage(content As String) As String
        ' Matching is on lower-cased substrings, so Missed call and Call cancelled both get the
        ' closed icon; any other text, Nothing included, gets the accepted one.
        Dim lower As String = If(content, String.Empty).ToLower()
        If lower.Contains("missed") OrElse lower.Contains("declined") OrElse lower.Contains("cancel") Then
            Return EmbedImageToHtmlImage(My.Resources.voice_call_close_25, "voice_call_close_25.png", "", "call_image")
        End If
        Return EmbedImageToHtmlImage(My.Resources.voice_call_accept_green_25, "voice_call_accept_green_25.png", "", "call_image")
    End Function

    ''' <summary>Path of the user's photo (its letter image when there is no photo file).</summary>
    Public Function GetUserImagePathOnly(u As LUser, displayName As String, isBig As Boolean) As String
        Try
            If u IsNot Nothing Then
                If Not String.IsNullOrEmpty(u.PhotoKey) Then
                    ' The photo key is a file name inside the big or small profile folder; a key
                    ' without a file falls back to the letter image built from the user ID.
                    Dim photo As String = IO.Path.Combine(If(isBig, PROFILE_PATH, PROFILE_SMALL_PATH), u.PhotoKey)
                    If IO.File.Exists(photo) Then Return photo
                End If
                Return LetterImage.GetUserImagePath(CInt(u.UserId), isBig)
            End If
            ' With no user the letter image is built from the display name.
            Return LetterImage.GetUserImagePathByName(displayName, isBig)
        Catch ex As Exception
            Func.LogData(ex)
            Return String.Empty
        End Try
    End Function

    Public Function GetUserImage(u As LUser, Optional cssClass As String = "middle", Optional attributes As String = "", Optional displayName As String = "") As String
        ' The display name serves as the tooltip; an explicitly passed name overrides the user's
        ' own.
        If String.IsNullOrEmpty(displayName) AndAlso u IsNot Nothing Then displayName = u.Name
        ' Always the small photo here, since isBig is False.
        Return EmbedImageToHtmlImage(GetUserImagePathOnly(u, displayName, False), displayName, cssClass, attributes, 0, 0)
    End Function

    ''' <summary>Path of a room photo in the small room photo folder; the room icon when there is none.</summary>
    Public Function GetChatRoomImagePath(photoKey As String) As String
        If Not String.IsNullOrEmpty(photoKey) Then
            Dim path As String = IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)
            If IO.File.Exists(path) Then Return path
        End If
        ' The room icon is written to TEMP_PATH and its URI turned back into a local path, so both
        ' branches return a file path rather than a URI.
        Dim icon As String = EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png")
        Return If(String.IsNullOrEmpty(icon), String.Empty, New Uri(icon).LocalPath)
    End Function

    Public Function GetChatRoomImage(photoPath As String, Optional cssClass As String = "middle", Optional attributes As String = "", Optional title As String = "") As String
        ' A missing path or file falls back to the embedded room icon; an existing path becomes a
        ' file URI through the path overload.
        If String.IsNullOrEmpty(photoPath) OrElse Not IO.File.Exists(photoPath) Then
            Return EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", title, cssClass, attributes)
        End If
        Return EmbedImageToHtmlImage(photoPath, title, cssClass, attributes, 0, 0)
    End Function
#End Region

#Region "Files"
    Public Function GetAudioHTML(uri As String) As String
        ' preload none keeps the audio from loading before it is played.
        Return String.Format("<audio controls preload=""none"" src=""{0}""></audio>", uri)
    End Function

    ''' <summary>Icon that forwards a file message (starred files show the star too); hidden until the file is downloaded.</summary>
    Public Function GetQuickForwardHtml(messageID As String, isStarred As Boolean, isReadyDownload As Boolean) As String
        Dim sb As New StringBuilder
        ' isReadyDownload only sets the starting display, inline when ready and none otherwise;
        ' the id qf_ plus messageID names the span for later changes, and a click passes messageID
        ' to QuickForward.
        sb.AppendFormat("<span id='qf_{0}' class='quick_forward' style='display:{1};' title='{2}' onclick=""window.external.QuickForward('{0}')"">",
                        messageID, If(isReadyDownload, "inline", "none"), ChangeLanguageForText("Forward"))
        sb.Append(EmbedImageToHtmlImage(My.Resources.file_send_s, "file_send_s.png", "", "middle"))
        sb.Append("</span>")
        ' A starred file also gets the design's starred mark after the icon.
        If isStarred Then sb.Append(ICHAT_DESIGN.GetStarredMessage(messageID))
        Return sb.ToString()
    End Function

    ''' <summary>A plugin file message: one link per file (lines of the body), opened by the page's OpenReceivedFile.</summary>
    Public Function GetPluginFileHTML(body As String, isSent As Boolean) As String
        Dim sb As New StringBuilder("<div class='plugin_file'>")
        ' Each line or |-separated piece is one file, and empty pieces are dropped; example:
        ' C:\a.txt|C:\b.pdf gives two links, a.txt and b.pdf.
        For Each line As String In If(body, String.Empty).Split({vbCrLf, vbLf, "|"}, StringSplitOptions.RemoveEmptyEntries)
            Dim path As String = line.Trim()
            Dim uri As String = path
            Try
                uri = New Uri(path).AbsoluteUri
            Catch ex As UriFormatException
            End Try
            ' The link shows only the HTML-encoded file name, while the page call gets the full
            ' URI.
            sb.AppendFormat("<div class='file_name'><span class='autodownloadfile' onclick=""window.external.OpenReceivedFile('{0}')"">{1}</span></div>",
                            StringHelper.EscapeSingleQuotes(uri), Net.WebUtility.HtmlEncode(IO.Path.GetFileName(path)))
        Next
        Return sb.Append("</div>").ToString()
    End Function

    Public Function IsSentFile(html As String) As Boolean
        ' Markup counts as a file link when it holds either page call; empty or Nothing does not.
        Return Not String.IsNullOrEmpty(html) AndAlso FileLinkRegex.IsMatch(html)
    End Function

    ''' <summary>The file URI of a file link's markup; the markup itself when it holds no file link.</summary>
    Public Function GetSentFileName(html As String) As String
        If String.IsNullOrEmpty(html) Then Return html
        Dim m As Match = FileLinkRegex.Match(html)
        Return If(m.Success, m.Groups("uri").Value, html)
    End Function

    ''' <summary>The markup holding the file link of a received file: the element's own, else the nearest parent's.</summary>
    Public Function GetReceivedFileName(html As String, element As mshtml.IHTMLElement) As String
        Dim current As mshtml.IHTMLElement = element
        Dim level As Integer = 0
        ' Checks the element and at most three ancestors (levels 0 to 3), so a click on a child of
        ' the link still finds it; past that the html passed in is returned.
        Do While current IsNot Nothing AndAlso level < 4
            If IsSentFile(current.outerHTML) Then Return current.outerHTML
            current = current.parentElement
            level += 1
        Loop
        Return html
    End Function

    Private Function LocalPath(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return fileName
        Try
            Dim u As New Uri(fileName)
            If u.IsFile Then Return u.LocalPath
        Catch ex As UriFormatException
        End Try
        Return fileName
    End Function

    ''' <summary>Opens the file, or (showInFolder) its folder with the file selected.</summary>
    Public Sub OpenFile(fileName As String, Optional showInFolder As Boolean = False)
        Try
            Dim path As String = LocalPath(fileName)
            If showInFolder Then
                ' On Windows NT, Explorer's /select switch opens the folder with the file
                ' highlighted; the quotes keep paths with spaces in one argument.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    Process.Start("explorer.exe", "/select,""" & path & """")
                Else
                    Process.Start(IO.Path.GetDirectoryName(path))
                End If
            Else
                ' Starting a document path opens it in the program associated with its type.
                Process.Start(path)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Opens the file whose path a task hands over in the message body (after its download).</summary>
    Public Sub OpenFile(m As OM.Packet.protocol.client.Message)
        If m IsNot Nothing Then OpenFile(m.Body, False)
    End Sub

    ''' <summary>Asks where to and moves the received file there.</summary>
    Public Sub MoveFile(fileName As String)
        Try
            Dim path As String = LocalPath(fileName)
            ' A file already gone makes the move a no-op.
            If Not IO.File.Exists(path) Then Exit Sub
            Using dlg As New SaveFileDialog With {.FileName = IO.Path.GetFileName(path), .InitialDirectory = IO.Path.GetDirectoryName(path)}
                ' Cancelling, or picking the same path in any letter case, does nothing; an
                ' existing target is deleted first because File.Move does not overwrite.
                If dlg.ShowDialog() = DialogResult.OK AndAlso Not String.Equals(dlg.FileName, path, StringComparison.OrdinalIgnoreCase) Then
                    If IO.File.Exists(dlg.FileName) Then IO.File.Delete(dlg.FileName)
                    IO.File.Move(path, dlg.FileName)
                End If
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Reply"
    ''' <summary>The text part of a message body: the Message of a reply JSON body, else the body.</summary>
    Public Function GetChildReplyMessage(body As String, replyMessageID As String) As String
        ' Example: {"Message":"hi","Reply":{}} gives hi; a body that is not reply JSON comes back
        ' unchanged.
        Dim json As JObject = ParseReplyJson(body)
        If json Is Nothing Then Return body
        Return CStr(json("Message"))
    End Function

    Private Function ParseReplyJson(body As String) As JObject
        ' A body counts as a reply only when it starts with { after leading spaces, parses, and
        ' holds a Message key; malformed JSON or JSON without Message yields Nothing.
        If String.IsNullOrEmpty(body) OrElse Not body.TrimStart().StartsWith("{") Then Return Nothing
        Try
            Dim json As JObject = JObject.Parse(body)
            If json("Message") Is Nothing Then Return Nothing
            Return json
        Catch ex As Newtonsoft.Json.JsonReaderException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The quote block of a reply message (class reply_container; rid = quoted message, dt, isfile, pos) built from
    ''' the reply JSON body; jMessage gets the parsed message. Empty when the body is no reply JSON.
    ''' </summary>
    Public Function GetReplyMessage(xArg As ExtendsChatArgs, ByRef jMessage As JsonMessage, body As String, userID As Long,
                                           chatKey As String, replyMessageID As String, gColor As Hashtable, bgColor As String,
                                           chatForm As ChatMaster, viewLog As ViewLog, type As String, files As String, messageID As String) As String
        Dim json As JObject = ParseReplyJson(body)
        If json Is Nothing Then
            jMessage = Nothing
            Return String.Empty
        End If
        ' jMessage is filled from the whole body, and is Nothing when the body is not reply JSON.
        jMessage = json.ToObject(Of JsonMessage)()
        Dim reply As JObject = TryCast(json("Reply"), JObject)
        ' A missing or non-object Reply gives an empty quote (no name, no text) instead of
        ' failing.
        If reply Is Nothing Then reply = New JObject
        Dim name As String = CStr(reply("Displayname"))
        Dim colors As ReplyMessageColorArguments = ICHAT_DESIGN.GetReplyMessageColor()
        Dim nameColor As String = colors.DisplayNameColor
        ' A colour table keyed by display name overrides the design's name colour for that sender.
        If gColor IsNot Nothing AndAlso name IsNot Nothing AndAlso gColor.ContainsKey(name) Then nameColor = CStr(gColor(name))
        ' Only the string 1 marks a file: the quote then shows just the encoded file name, as
        ' a.pdf for C:\docs\a.pdf, while plain text has its newlines turned into line breaks.
        Dim isFile As String = If(CStr(reply("IsFile")) = "1", "1", "0")
        Dim text As String = If(CStr(reply("Message")), String.Empty)
        If isFile = "1" Then text = Net.WebUtility.HtmlEncode(IO.Path.GetFileName(text)) Else text = StringHelper.ReplaceNewlineToBR(text)
        ' rid and the chat key go into FocusToMessage, so a click on the quote jumps to the quoted
        ' message; a given bgColor overrides the design's background, and pos is left empty.
        Return String.Format("<div class=""reply_container"" rid=""{0}"" pos="""" dt=""{1}"" isfile=""{2}"" style=""border-left:3px solid {3};background-color:{4};"" onclick=""window.external.FocusToMessage('{0}','{5}',0)"">" &
                             "<span class=""reply_name"" style=""color:{6};"">{7}</span><div class=""reply_message"" style=""color:{8};"">{9}</div><!--reply_end--></div>",
                             replyMessageID, Net.WebUtility.HtmlEncode(CStr(reply("Date"))), isFile, colors.LeftColor,
                             If(String.IsNullOrEmpty(bgColor), colors.BgColor, bgColor), StringHelper.EscapeSingleQuotes(chatKey),
                             nameColor, Net.WebUtility.HtmlEncode(name), colors.MessageColor, text)
    End Function
#End Region

#Region "Page styles and scripts"
    Public Function GetStyles() As String
        Return ICHAT_DESIGN.GetStyles()
    End Function

    ''' <summary>The design's script and the page functions its message buttons name: acknowledge, and close of a command's answer.</summary>
    Public Function GetJavascript() As String
        ' closechatcommand removes the clicked element's parent from its own parent, so the close
        ' button must sit directly inside the block it closes.
        Return ICHAT_DESIGN.GetJS() & vbCrLf &
               "function sendacknowledgement(key, id, table) { window.external.SendAcknowledgement(key, id, table); }" & vbCrLf &
               "function closechatcommand(el) { var d = el.parentNode; if (d && d.parentNode) d.parentNode.removeChild(d); }"
    End Function

    Public Function GetViewlogStyles() As String
        Return ICHAT_DESIGN.GetViewlogStyles()
    End Function

    ''' <summary>The design's View Log script and the loader of its "previous messages" link (the chat page's).</summary>
    Public Function GetViewlogJavascript() As String
        Return ICHAT_DESIGN.GetJS(True) & vbCrLf & ICHAT_TABS.GetTopLoadImageJS()
    End Function

    Public Function GetAnimationCSS() As String
        ' newmessage fades in once over 0.4 s; buzz shakes 4 px left and right three times, 0.3 s
        ' each.
        Return "@keyframes fadein { from { opacity: 0; } to { opacity: 1; } }" & vbCrLf &
               ".newmessage { animation: fadein 0.4s 1; }" & vbCrLf &
               "@keyframes shake { 0%, 100% { transform: translateX(0); } 25% { transform: translateX(-4px); } 75% { transform: translateX(4px); } }" & vbCrLf &
               ".buzz { animation: shake 0.3s 3; }"
    End Function

    ''' <summary>Helpers shared by the small pages: $(id) and showing/hiding elements.</summary>
    Public Function GetCommonJs() As String
        ' $ is a plain getElementById shortcut; show and hide do nothing for ids not on the page.
        Return "function $(id) { return document.getElementById(id); }" & vbCrLf &
               "function show(id) { var e = $(id); if (e) e.style.display = 'block'; }" & vbCrLf &
               "function hide(id) { var e = $(id); if (e) e.style.display = 'none'; }"
    End Function

    Public Function GetVoipNotificationCSS() As String
        Return "body { margin: 0; font-family: 'Segoe UI'; font-size: 12px; overflow: hidden; }" & vbCrLf &
               "#voip-notification { display: none; padding: 8px; } #voip-notification img.photo { width: 40px; height: 40px; border-radius: 20px; float: left; margin-right: 8px; }" & vbCrLf &
               "#voip-notification .name { font-weight: bold; } #voip-notification .actions { clear: both; text-align: right; padding-top: 6px; } #voip-notification .actions img { cursor: pointer; margin-left: 8px; }"
    End Function

    ''' <summary>showvoipnotification(name, photo, text, isVoice, key, channel, imageType, groupTitle, groupPhoto) and hidevoipnotification().</summary>
    Public Function GetVoipNotificationJS() As String
        ' voip keeps the call shown last, so the accept and decline buttons, which take no call
        ' data, can send its key, name and channel back; isVoice 1 means voice, anything else
        ' video. voipfield returns the first element of the notification whose class list holds
        ' the whole word, so class photo big matches photo.
        Return "var voip = {};" & vbCrLf &
               "function voipfield(c) { var a = $('voip-notification').getElementsByTagName('*'); for (var i = 0; i < a.length; i++) if ((' ' + a[i].className + ' ').indexOf(' ' + c + ' ') >= 0) return a[i]; }" & vbCrLf &
               "function showvoipnotification(name, photo, msg, isVoice, key, channel, imageType, groupTitle, groupPhoto) {" & vbCrLf &
               " voip = { name: name, key: key, channel: channel, type: (isVoice == '1' ? 'voice' : 'video') };" & vbCrLf &
               " voipfield('photo').src = photo; voipfield('name').innerText = name; voipfield('call-status').innerText = msg;" & vbCrLf &
               " if (groupTitle) { voipfield('gphoto').src = groupPhoto; voipfield('gname').innerText = groupTitle; voipfield('group-name').className = 'group-name'; }" & vbCrLf &
               " show('voip-notification'); }" & vbCrLf &
               "function hidevoipnotification() { hide('voip-notification'); }" & vbCrLf &
               "function voicevideoaccept(type) { window.external.AcceptVideoVoiceRequest(voip.key, voip.name, voip.channel, type); }" & vbCrLf &
               "function voicevideodecline() { window.external.CancelVideoVoiceRequest(voip.key, voip.name, voip.type); }"
    End Function

    Public Function GetViewLogUserListCSS() As String
        Return "body { margin: 0; font-family: 'Segoe UI'; font-size: 12px; }" & vbCrLf &
               ".userlist div { padding: 4px 6px; cursor: pointer; white-space: nowrap; overflow: hidden; text-overflow: ellipsis; }" & vbCrLf &
               ".userlist div:hover, .userlist div.selected { background-color: #d5ebfc; }" & vbCrLf &
               ".userlist img { width: 20px; height: 20px; border-radius: 10px; vertical-align: middle; margin-right: 6px; }"
    End Function

    ''' <summary>selectelement(id)/unselectelement(id) mark a row of the search result list; showlog(row, id) selects a
    ''' result row and opens its message in the log (openfirstmessage the first row's); the Load More link (loadmore_ id)
    ''' shows its loader while the next month loads and goes when it is done.</summary>
    Public Function GetViewLogUserListjs() As String
        ' showlog strips selected from every marked element, then marks the clicked row and asks
        ' the host to open message id; openfirstmessage does this for the first .message-row and
        ' does nothing on an empty list, and hideloadmoreloader removes the whole Load More
        ' element.
        Return PageScriptJS.GetSelectJS() & vbCrLf &
               "function showlog(el, id) { var s = document.querySelectorAll('.selected'); for (var i = 0; i < s.length; i++) s[i].className = s[i].className.replace(/\s*selected/g, ''); el.className += ' selected'; window.external.OpenMessage(id); }" & vbCrLf &
               "function openfirstmessage() { var row = document.querySelectorAll('.message-row')[0]; if (row) showlog(row, row.id); }" & vbCrLf &
               "function showloadmoreloader(id) { var e = document.getElementById(id); if (!e) return; e.getElementsByTagName('img')[0].style.display = 'inline'; e.getElementsByTagName('span')[0].style.display = 'none'; }" & vbCrLf &
               "function hideloadmoreloader(id) { var e = document.getElementById(id); if (e) e.parentNode.removeChild(e); }"
    End Function
#End Region
End Module
