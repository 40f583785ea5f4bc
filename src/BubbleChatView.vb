Imports System.Text
Imports mshtml
Imports OM.Common
Imports OM.File

Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Joins the style sheets with newlines in a fixed order. When two rules have the same
    ''' specificity, the later sheet wins, so the big-monitor rules, appended last, override the
    ''' reset, main, file, theme, animation, profile and common rules before them. Moving a sheet in
    ''' this chain changes which rules take effect.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatView.GetStyles
        Return BubbleChatViewCSS.GetResetCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetMainCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetFileCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetThemeCSS() + ControlChars.NewLine + HtmlHelper.GetAnimationCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetGroupChatUserProfileCSS() + ControlChars.NewLine + BrowserHelper.GetCommonCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetBigMonitorCSS
    End Function

    ''' <summary>
    ''' Log-viewer variant of GetStyles. It inserts the view-log sheet right after the main sheet so
    ''' log rules override main rules, and it leaves out the animation and group-chat profile
    ''' sheets. The big-monitor sheet is still last, so it overrides everything else.
    ''' </summary>
    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        Return BubbleChatViewCSS.GetResetCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetMainCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetViewlogCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetFileCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetThemeCSS() + ControlChars.NewLine + BrowserHelper.GetCommonCSS() + ControlChars.NewLine + BubbleChatViewCSS.GetBigMonitorCSS
    End Function

    ''' <summary>
    ''' The page script is the bubble main script followed by the shared page script. The isViewLog
    ''' flag is passed only to the shared part, so the bubble script is the same for live chat and
    ''' for the log viewer.
    ''' </summary>
    Public Function GetJS(Optional isViewLog As Boolean = False) As String Implements IChatView.GetJS
        Return BubbleChatViewJS.GetMainJS() & vbCrLf & PageScriptJS.GetJS(isViewLog)
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS

    End Function

    ''' <summary>
    ''' Returns an img tag for the bullet sprite. The sprite is written from resources into
    ''' TEMP_PATH on the first call, and later calls reuse that file. On any failure the error is
    ''' logged and the function ends without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String Implements IChatView.GetBulletImage
        Try
            Dim imagePath As String = IO.Path.Combine(TEMP_PATH, "bubble_bullets.png")
            ' The check is only whether the file exists, so a file already sitting at that path is
            ' reused and not overwritten by the resource.
            If Not IO.File.Exists(imagePath) Then
                My.Resources.bubble_bullets.Save(imagePath)
            End If

            ' The title attribute is added only when a title is given, so an empty title leaves no
            ' title attribute in the tag.
            If Not String.IsNullOrEmpty(title) Then
                title = String.Format(" title='{0}'", title)
            End If

            Return String.Format("<img src=""{0}"" class='{1}'{2} />", imagePath, cssClass, title)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Star marker placed after a message by GetMessageHTML. The span id 'sr_' plus the message id
    ''' lets the page find it, and a click passes the same id to the host's RemoveStarredMessage.
    ''' The css class adds to 'starred'; GetMessageHTML passes 'starred-s' for the user's own
    ''' messages.
    ''' </summary>
    Public Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String Implements IChatView.GetStarredMessage
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')""><img src=""{0}"" title='Starred Message' /></span>", HtmlHelper.GetStarredImage(""), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage
        Return BrowserHelper.GetAckImg(cssClass)
    End Function

    ''' <summary>
    ''' The default text colour comes from the template foreground colour, converted to a string by
    ''' the common colour helper.
    ''' </summary>
    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        Return OM.Common.Modcommon.FromColor(Template.FORE_COLOR)
    End Function

    ''' <summary>
    ''' The bubble view has fixed text styling, so callers that ask this get False and don't offer
    ''' font editing.
    ''' </summary>
    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        Return False
    End Function

    ''' <summary>
    ''' Also fixed at False: the bubble view asks for no font icon in the chat toolbar.
    ''' </summary>
    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        Return False
    End Function

    ''' <summary>
    ''' Placeholder shown over a sealed message: a lock image whose click calls the page's
    ''' removeseal script with the message id. The tooltip text is passed through the language
    ''' helper. GetSealedStyle pairs with this by hiding the real content.
    ''' </summary>
    Public Function GetSealMessage(messageID As String) As String Implements IChatView.GetSealMessage
        Return String.Format("<div class='sealed' title='{2}'><img src=""{0}"" onclick='javascript:removeseal(this, ""{1}"");' /></div>", HtmlHelper.GetSealImage, messageID, Modcommon.ChangeLanguageForText("Click here to see the message"))
    End Function

    ''' <summary>
    ''' The incoming style is ignored and every sealed body is hidden. Only page script acting on
    ''' the element can show it again.
    ''' </summary>
    Public Function GetSealedStyle(styles As String) As String Implements IChatView.GetSealedStyle
        Return "display:none;"
    End Function

    ''' <summary>
    ''' Group messages start in the 'server-delivered' state. GetHistoryChat also starts group and
    ''' room messages with this bullet before any unread flags change it.
    ''' </summary>
    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        Return "server-delivered"
    End Function

    ''' <summary>
    ''' The bubble view adds no per-chat inline style, whatever style object is passed.
    ''' </summary>
    Public Function GetChatStyles(style As Object) As String Implements IChatView.GetChatStyles
        Return String.Empty
    End Function

    ''' <summary>
    ''' Chooses a date separator by counting whole calendar days from dt to today. Both dates are
    ''' cut to their Date part, so a message at 23:59 yesterday and one at 00:01 today still give a
    ''' difference of 1.
    ''' </summary>
    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        Dim ret As String
        ' The result is 0 for today and 1 for yesterday. Any other value, including a negative one
        ' for a future date, uses the dated box.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                'Today
                ret = "<div Class=""dashedline""><div Class=""todaydateheader""><div Class=""todaydatebox""><span Class=""todaydatefont"">Today</span></div></div></div><div Class='sep'></div>"
            Case 1
                'Yesterday
                ret = "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
            ' A date three days back, such as the 3rd of March when today is the 6th, gives a
            ' difference of 3 and renders "03" over "Mar". Invariant culture keeps the month
            ' abbreviation in English whatever the user's locale is.
            Case Else
                'Default date format
                ret = "<div class=""dashedline""><div class=""dateheader""><div class=""datebox""><span class=""datefont"">" +
                   dt.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) +
                   "<br></span><span class=""monthfont"">" + dt.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) + "</span></div></div></div><div class='sep'></div>"

        End Select

        Return ret
    End Function

    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatView.GetDeleteMessage

    End Function

    Public Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String Implements IChatView.GetEditMessage

    End Function

    'File Log
    Public Function GetFileLogHtml(chatForm As ChatMaster, xArg As ExtendsChatArgs, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "") As String Implements IChatView.GetFileLogHtml
        ' Builds the block for one file transfer in the live chat. It first works out the local
        ' path (taking it from the offline store when no usable path is given), the two URI forms,
        ' whether the file is an image or audio, the thumbnail size and whether the file exists on
        ' disk. It then picks markup by side (fileType "S" or not) and by fileMode. A pending mode
        ' becomes "failed" when no live transfer window matches the hash. Errors are logged and
        ' the function then returns Nothing.
        Dim sb As New StringBuilder()

        Try
            ' Writes the open-file icon into the source path before any markup is built; the
            ' returned path isn't needed here.
            EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            'NOTE: default value of image size
            Dim maxWidth As Integer = 200
            Dim maxHeight As Integer = 200
            Dim filePathEx As String = String.Empty
            Dim fileLog As Boolean = True
            Dim fileUri As String
            Dim jsfileuri As String
            Dim imagemode As Boolean
            Dim audiomode As Boolean
            Dim fileEx As String
            Dim fileExName As String
            Dim calculatingWords As String
            Dim size As SizeF
            ' Chat key passed to every window.external callback below so the host knows which
            ' conversation the click belongs to. The form's key is used unless xArg supplies its
            ' own.
            Dim targetid As String = chatForm.Key
            Dim resultwidth As Integer
            ' A non-empty fileID means a server download record exists. In the sent image/audio
            ' branch this widens the filename block by 25px.
            Dim isFileDownloading As Boolean = Not String.IsNullOrEmpty(fileID)
            Dim filesmx As Short = 0
            Dim fileForm As FileTransfer = Nothing

            If xArg IsNot Nothing Then targetid = xArg.Key

            ' Nulls become empty strings so the Contains, GetFileName and GetDirectoryName calls
            ' below get a string.
            If filePath Is Nothing Then filePath = String.Empty
            If fileName Is Nothing Then fileName = String.Empty

            ' A path that is empty or is only a bare name, such as "report.pdf" where
            ' GetDirectoryName gives "", is looked up in the offline-file store by hash. When a
            ' stored path is found it replaces both path and name, and the entry is removed. A
            ' second render of the same hash therefore no longer finds it there.
            If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(IO.Path.GetDirectoryName(filePath)) Then
                If OfflineFileActions.CheckOfflineFileExists(fileHash) Then
                    Dim lastFilePath As String = OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(lastFilePath) Then
                        filePath = lastFilePath
                        fileName = IO.Path.GetFileName(filePath)

                        OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(filePath) Then
                ' fileUri is the fully escaped file URI used inside onclick strings. jsfileuri is
                ' built with the don't-escape flag set and is used as the img or audio source.
                ' Both stay Nothing when there is no path.
                fileUri = New Uri(filePath).AbsoluteUri
                jsfileuri = New Uri(filePath, True).AbsoluteUri
                ' Image is tested first and audio only when the file isn't an image, so at most
                ' one of the two modes is set.
                imagemode = ImageHandler.IsValidImageExtension(filePath)
                If Not imagemode Then
                    audiomode = ImageHandler.IsAudioFile(filePath)
                End If
            End If

            ' An apostrophe would end the single-quoted JavaScript strings in the onclick
            ' attributes. When the URI holds a plain apostrophe, a right single quote, or that
            ' quote percent-encoded, jsfileuri goes through the HTML character helper. In fileUri
            ' the plain apostrophe becomes \' and both quote forms become the &#8217; entity.
            If fileUri IsNot Nothing AndAlso (fileUri.Contains("'") OrElse fileUri.Contains("%E2%80%99") OrElse fileUri.Contains("’")) Then
                jsfileuri = ConvertCharacterToHTML(jsfileuri)
                fileUri = fileUri.Replace("'", "\'")
                fileUri = fileUri.Replace("’", "&#8217;")
                fileUri = fileUri.Replace("%E2%80%99", "&#8217;")
            End If

            ' Only the leaf name is shown, so "C:\in\a.png" displays as "a.png". With an empty
            ' fileName the value stays Nothing and is then measured by GetTextSize for the width
            ' sums below.
            If Not String.IsNullOrEmpty(fileName) Then
                fileExName = IO.Path.GetFileName(fileName)
            End If

            size = GetTextSize(fileExName)

            ' The caller's stored dimensions are used when both are positive; otherwise the image
            ' file itself is read. Whatever maxWidth and maxHeight hold after this call become the
            ' width and height attributes of the thumbnail.
            If imagemode Then

                If xArg IsNot Nothing AndAlso xArg.GalleryView Then
                    maxWidth = 250
                    maxHeight = 250
                End If

                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(imageWidth, imageHeight, maxWidth, maxHeight)
                Else
                    ImageHelper.GetAvgSize(filePath, maxWidth, maxHeight)
                End If
            End If

            Try
                ' filePathEx is the real on-disk form of the path. An entity-encoded apostrophe is
                ' turned back into a character for the existence check, and the image preview is
                ' switched off for such names, so they render with the extension icon.
                If filePath.Contains("&#39;") Then
                    filePathEx = filePath.Replace("&#39;", "'")
                    imagemode = False
                Else
                    filePathEx = filePath
                End If

                If filePathEx.Contains("&#8217;") Then
                    filePathEx = filePathEx.Replace("&#8217;", "’")
                    imagemode = False
                End If

                ' With no path at all, the bare file name still gives the extension-icon lookup an
                ' extension, so "a.zip" still gets the archive icon.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = fileExName
                End If

                ' fileEx is the icon image for the extension. Its file name alone is handed to the
                ' page's errorimage handler, which is called when a thumbnail fails to load.
                fileEx = ImageHandler.GetExtensionImgString(filePath)
                calculatingWords = IO.Path.GetFileName(fileEx)

                ' When the file isn't on disk, no preview or player is shown, and fileLog False
                ' swaps the Open, Open Folder and Move links for a Download link in the branches
                ' below.
                If Not IO.File.Exists(filePathEx) Then
                    imagemode = False
                    fileLog = False
                    audiomode = False
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            ' Lower-casing makes every mode comparison below independent of how the stored mode
            ' was capitalised.
            fileMode = fileMode.ToLower

            ' A pending block needs a live transfer window to drive its progress bar. The window
            ' is looked up by hash key first, then by scanning every window for a matching
            ' SaveHash. When neither finds one, the mode drops to "failed", so the block shows a
            ' status and Retry instead of a progress bar that would never move.
            If fileMode = "pending" Then
                Dim itemfound As Boolean

                If Util.FileForms.ContainsKey(fileHash) Then
                    fileForm = Util.FileForms(fileHash)
                    itemfound = True
                ElseIf Util.FileForms.Count > 0 Then
                    For Each item As String In Util.FileForms.Keys
                        fileForm = Util.FileForms(item)

                        If fileForm IsNot Nothing Then
                            If fileForm.SaveHash = fileHash Then
                                itemfound = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                If Not itemfound Then
                    fileMode = "failed"
                End If
            End If

            ' A file whose sender is the current user always renders with sender markup, and a
            ' stored "file received" becomes "file sent", whatever type the caller passed.
            If fromName = ExClient.Client().Displayname Then
                'Change file Type
                fileType = "S"

                If fileMode = "file received" Then fileMode = "file sent"
            End If

            ' Sender side handles sent/offline, the error states, pending and received. A mode not
            ' named in either Select (for example "file sent" on the receiving side) emits no
            ' block, and only the quick-forward markup is appended.
            If fileType = "S" Then
                Select Case fileMode
                    Case "file sent", "offline"
                        ' The container id is the file hash, which the page uses to find this
                        ' block. The two attribute helpers add attributes built from the sender
                        ' name and creation time, and the mouse handlers show and hide the file
                        ' name.
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If imagemode Then
                            ' The thumbnail uses the unescaped jsfileuri as its source. Its click
                            ' hands the host ten arguments: escaped URI, chat key, creation time,
                            ' hash, name, sender, an empty slot, message id, file id and parent
                            ' key. Name and sender have their single quotes escaped so the
                            ' JavaScript string stays closed.
                            sb.Append("<div class='small_file' style='display:inline;'><img src=""" & jsfileuri & """ onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                        ElseIf audiomode Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(jsfileuri))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & fileEx & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                        End If

                        ' Image and audio blocks get a positioned box for the hidden filename. Its
                        ' width is the measured name width plus 5, plus 25 when a server file id
                        ' exists. Example: an 80px name gives width 85 and left -120; with a file
                        ' id it gives 110 and left -145.
                        If imagemode OrElse audiomode Then

                            If audiomode Then
                                maxWidth += 60
                            End If

                            If isFileDownloading Then
                                filesmx += 25
                            End If

                            ' size.Width is a Single and is rounded on conversion to the Integer
                            ' width, so 80.4 + 5 becomes 85.
                            resultwidth = size.Width + 5 + filesmx
                            sb.AppendFormat("<div class='s_file_block_size' style='width:{0}px;height:{1}px;left:-{2}px'>", resultwidth, size.Height, resultwidth + 35)
                        End If

                        ' The filename is hidden inline for image and audio blocks, which show a
                        ' preview instead; plain files show the name.
                        Dim displayFilenameStyle As String = IIf(imagemode OrElse audiomode, "display:none;", "")
                        sb.AppendFormat("<div class='filename' style='{0}'>", displayFilenameStyle).Append(fileExName).Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                        ' Closes the size box opened above only when it was opened, keeping the
                        ' div nesting balanced for the parent walks in the menu code.
                        If imagemode OrElse audiomode Then
                            sb.Append("</div>")
                        End If

                        ' A Download link appears only when the file is not on disk and files are
                        ' kept on the server. Otherwise a sent file gets no action link here.
                        If Not fileLog AndAlso SAVE_FILE_ON_SERVER Then
                            sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If

                        sb.Append("</div>")

                    ' Failed, cancelled and timed-out transfers have no hover handlers. The 's_'
                    ' plus hash id on the image lets page script find the thumbnail.
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received"
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imagemode Then
                            sb.Append("<div class='small_file' style='display:inline;'><img id='s_" & fileHash & "' src=""" & jsfileuri & """  onerror=""javascript:errorimage(this, '" & calculatingWords & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & fileEx & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                        End If

                        Dim actStatus As String

                        ' Status label by mode: "timeout" gives Timeout, "nodevices" No Device
                        ' Found, "failed" Failed, and both cancelled modes fall to Cancelled. The
                        ' label is localised when written out.
                        Select Case fileMode
                            Case "timeout"
                                actStatus = "Timeout"
                            Case "nodevices"
                                actStatus = "No Device Found"
                            Case "failed"
                                actStatus = "Failed"
                            Case Else
                                actStatus = "Cancelled"
                        End Select

                        sb.Append("<div class='filename'>")
                        sb.Append(fileExName)
                        sb.AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(actStatus))
                        sb.Append("</div>")

                        ' A missing local file with server storage offers Download. In every other
                        ' case a Retry link calls the host's RetryFile with key, time, hash and
                        ' URI. That onclick attribute is single-quoted, so apostrophes in the URI
                        ' are turned into &#39;.
                        If Not fileLog AndAlso SAVE_FILE_ON_SERVER Then
                            sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        Else
                            sb.Append("<div class='retryfile' style='display:inline;'>")
                            sb.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" & targetid & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & Replace(fileUri, "'", "&#39;") & """) '>").Append(ChangeLanguageForText("Retry")).Append("</span>")
                            sb.Append("</div>")
                        End If
                        sb.Append("</div>")

                    ' A live outgoing transfer is wrapped in an outer div 'c_' plus fileHash,
                    ' while the inner container and the meter use the live window's own Hash.
                    ' These two can differ when the window was found by SaveHash. Progress updates
                    ' find the bar through the 'meter-ex_' id.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, fileForm, "", True, #1/1/1900#)
                        ' Cancel image is written to the source path, and the returned path
                        ' becomes its src.
                        Dim currentCancel As String = EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        sb.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileForm.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imagemode Then
                            ' While sending, the preview uses the escaped fileUri as src, and a
                            ' click only opens the file, because the transfer record isn't final
                            ' yet.
                            sb.Append("<div class='small_file' style='display:inline;'><img id='s_" & fileForm.Hash & "' src=""" & fileUri & """ " &
                                      " onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" " &
                                      " width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileForm.Hash & "' src=""" & fileEx & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                        End If

                        Dim _str As String = String.Empty

                        ' For media, the measured filename width goes into a custom 'w' attribute
                        ' for the page script to read.
                        If imagemode OrElse audiomode Then
                            _str = String.Format(" w='{0}' ", size.Width)
                        End If

                        sb.AppendFormat("<div class='single_inline_block' {0}>", _str)
                        sb.Append("<div class='filename'>").Append(fileExName).Append("</div>").Append(vbCrLf)
                        sb.Append("<div class='status'>" + ChangeLanguageForText("Sending...") + "</div><br />").Append(vbCrLf)
                        sb.Append("<div class='sending'>")

                        ' The meter starts at 0%; only the text and width inside 'meter-ex_' plus
                        ' the hash need changing to show progress.
                        sb.Append("<div class='meter-container'>").Append(vbCrLf)
                        sb.Append("<div class='meter-wrap' id='meter-ex_" & fileForm.Hash & "' >").Append(vbCrLf)
                        sb.Append("<div class='meter-value'>").Append(vbCrLf)
                        sb.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                        sb.Append("<div class='cancel_file' >").Append(vbCrLf)
                        ' One click tells the host to cancel the transfer first, then runs the
                        ' page's cancelsendingfile with the same hash to update the block.
                        sb.Append("<img src=""" + currentCancel + """ " +
                                  " onclick=""javascript:window.external.CancelSendingFile('" & fileForm.Hash & "');" +
                                  "cancelsendingfile('" + fileForm.Hash + "');"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)

                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>")

                        ' Retry is rendered hidden, keyed by the window's SaveHash, ready to be
                        ' shown if the send fails.
                        sb.Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        sb.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" + targetid + """,""" + ToStandardDateString(createdTime) + """, """ & fileForm.SaveHash & """, """ & Replace(fileUri, "'", "&#39;") & """) '>").Append(ChangeLanguageForText("Retry")).Append("</span>").Append(vbCrLf)
                        sb.Append("</div>")
                        ' Closes single_inline_block; the next two close file_container and the
                        ' 'c_' wrapper, in that order.
                        sb.Append("</div>")

                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                    ' Received-file view on the sender side, reached when the user's own file was
                    ' logged as received. Hovering shows the open-folder links.
                    Case "file received"
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imagemode Then
                            sb.Append("<div class='small_file' style='display:inline;'><img id='s_" & fileHash & "' src=""" & jsfileuri & """  onerror=""javascript:errorimage(this, '" & calculatingWords & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                        ElseIf audiomode Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(jsfileuri))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & fileEx & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                        End If

                        Dim _str As String = String.Empty

                        ' Media blocks are sized from the thumbnail and the name width together.
                        ' If GetMaxSize returns 200 for a 200px thumbnail and an 80px name, the
                        ' block is 225px wide, placed at left -220px.
                        If imagemode OrElse audiomode Then
                            filesmx = 0
                            resultwidth = GetMaxSize(maxWidth, size.Width) + 25 + filesmx
                            _str = String.Format(" style='left:-{0}px;width:{1}px' ", resultwidth - 5, resultwidth)
                        End If

                        sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(imagemode OrElse audiomode, "r_file_block_size", ""), _str)
                        Dim displayFilenameStyle As String = IIf(imagemode OrElse audiomode, "display:none;", "")
                        sb.AppendFormat("<div class='filename' style='{0}'>", displayFilenameStyle).Append(fileExName).Append("</div><br />")

                        ' A file on disk gets Open, Open Folder and Move links. Without it the
                        ' Download link is shown instead.
                        If fileLog Then
                            ' Plain files force the action row to a block of its own; media leave
                            ' it to the stylesheet.
                            Dim pointerState As String = IIf(imagemode OrElse audiomode, "", "display:block;")
                            sb.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0};'>", pointerState).Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"">").Append(ChangeLanguageForText("Open")).Append("</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">").Append(ChangeLanguageForText("Open Folder")).Append("</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Move")).Append("</span>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                        Else
                            sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If
                        sb.Append("</div>")
                        sb.Append("</div>")
                End Select
            Else

                ' Receiving side. Error states always show the extension icon and a Download link,
                ' with no preview and no check of fileLog.
                Select Case fileMode
                    Case "cancelled received", "timeout", "failed"
                        Dim actStatus As String

                        Select Case fileMode

                            Case "timeout"
                                actStatus = "Timeout"
                            Case "failed"
                                actStatus = "Failed"
                            Case Else
                                actStatus = "Cancelled"
                        End Select

                        ' Container keeps the file hash as id, so the menu code climbs from the
                        ' icon to the message in the same number of steps as for sent files.
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                        sb.Append("<div class='file_format'><img src=""" & fileEx & """ /></div>")
                        sb.Append("<div class='filename'>")
                        sb.Append(fileExName)
                        sb.AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(actStatus))
                        sb.Append("</div>")

                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                        sb.Append("</div>").Append(vbCrLf)

                        sb.Append("</div>")

                    ' A live incoming transfer. It emits both the extension icon and an empty
                    ' small_file image, 's_' plus hash, with no src, plus hidden panels for each
                    ' end state. The outer 'c_' wrapper and the 'meter-ex_' id work as in the
                    ' sending branch.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, fileForm, "", True, #1/1/1900#)
                        Dim currentCancel As String = EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        sb.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileForm.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        sb.Append("<div class='file_format'><img src=""" + fileEx + """ onclick='window.external.OpenReceivedFile(""" + fileUri + """)' /></div>")

                        sb.Append("<div class='small_file'><img id='s_" & fileForm.Hash &
                                  "' onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" onclick='window.external.OpenReceivedFile(""" &
                                  fileUri & """)' />").Append("</div>")

                        ' Only images get the received-block size class while receiving; audio
                        ' does not.
                        sb.AppendFormat("<div class='single_inline_block {0}'>", IIf(imagemode, "r_file_block_size", ""))

                        sb.Append("<div class='filename'>").Append(fileExName + "</div>").Append(vbCrLf)
                        sb.Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)
                        sb.Append("<div class='receiving'>")

                        sb.Append("<div class='meter-container'>").Append(vbCrLf)
                        sb.Append("<div class='meter-wrap' id='meter-ex_" & fileForm.Hash & "'>").Append(vbCrLf)
                        sb.Append("<div class='meter-value'>").Append(vbCrLf)
                        sb.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                        sb.Append("<div class='cancel_file'>").Append(vbCrLf)
                        ' Cancel runs the page's cancelreceivingfile first and then the host's
                        ' CancelReceivingFile. This is the reverse of the order used for sending.
                        sb.Append("<img src=""" + currentCancel + """ onclick=""javascript:cancelreceivingfile('" & fileForm.Hash & "');" +
                                  "window.external.CancelReceivingFile('" & fileForm.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                        sb.Append("</div>")
                        sb.Append("</div>")

                        ' Received, open-actions, cancelled and download panels all start hidden
                        ' with display:none, and no code here shows any of them.
                        sb.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                        sb.Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)

                        ' The action row is placed with a left/top style worked out from the
                        ' thumbnail box.
                        sb.AppendFormat("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible;{0}'>", GetOpenFileLeftTopStyle(maxWidth, maxHeight)).Append(vbCrLf)
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Open")).Append("</span>")
                        sb.Append("<span class='fsep'>.</span>")
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">").Append(ChangeLanguageForText("Open Folder")).Append("</span>")
                        sb.Append("<span class='fsep'>.</span>")
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Move")).Append("</span>")
                        sb.Append("</div>")

                        sb.Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                        sb.Append("<div class='rc_status'>" + ChangeLanguageForText("Cancelled") + "</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                        sb.Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        ' Unlike the other DownloadFile calls, this one passes the transfer's
                        ' session id in the sixth slot and leaves message id, file id and parent
                        ' key empty.
                        sb.Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileExName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "', '" & StringHelper.EscapeSingleQuotes(fileForm.SessionID) & "','','','') "">").Append(ChangeLanguageForText("Download")).Append("</span>").Append(vbCrLf)
                        sb.Append("</div>")
                        sb.Append("</div>")
                        sb.Append("</div>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)

                    ' A finished incoming file. Its markup matches the sender-side received block
                    ' except that no width style is set on the inner block.
                    Case "file received"
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imagemode Then
                            sb.Append("<div class='small_file' style='display:inline;'><img id='s_" & fileHash & "' src=""" & jsfileuri & """  onerror=""javascript:errorimage(this, '" & calculatingWords & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" />").Append("</div>")
                        ElseIf audiomode Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(jsfileuri))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & fileEx & """ onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"" /></div>")
                        End If

                        Dim myStyle As String = String.Empty

                        sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(imagemode OrElse audiomode, "r_file_block_size", ""), myStyle)
                        Dim displayFilenameStyle As String = IIf(imagemode OrElse audiomode, "display:none;", "")
                        sb.AppendFormat("<div class='filename' style='{0}'>", displayFilenameStyle).Append(fileExName).Append("</div><br />")

                        If fileLog Then
                            Dim pointerState As String = IIf(imagemode OrElse audiomode, "", "display:block;")
                            Dim audioClass As String = IIf(audiomode, "audio-open", "")
                            ' Audio adds the 'audio-open' class to the action row, and the row is
                            ' positioned from the thumbnail box.
                            sb.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", pointerState, GetOpenFileLeftTopStyle(maxWidth, maxHeight), audioClass).Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileUri & "','" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "')"">").Append(ChangeLanguageForText("Open")).Append("</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">").Append(ChangeLanguageForText("Open Folder")).Append("</span>").Append(vbCrLf)
                            sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Move")).Append("</span>").Append(vbCrLf)
                            sb.Append("</div>").Append(vbCrLf)
                        Else
                            sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & targetid & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & StringHelper.EscapeSingleQuotes(fileName) & "', '" & StringHelper.EscapeSingleQuotes(fromName) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbCrLf)
                        End If
                        sb.Append("</div>")
                        sb.Append("</div>")

                End Select
            End If
            ' Every block ends with the quick-forward markup, flagged with whether the hash is
            ' starred and whether the file is on disk. This holds even when no mode matched above.
            sb.Append(GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), fileLog))
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Clearing the builder in Finally does not touch the string already produced for
            ' Return.
            sb.Clear()

        End Try
    End Function

    ''' <summary>
    ''' Wraps file HTML, usually from GetFileLogHtml, in an own-message bubble with id 'c_' plus the
    ''' hash, so the menu code treats it like any message. Consecutive messages from the same user
    ''' hide the bubble arrow and skip the name header. The bullet gets the 'filebullet' class and
    ''' the optional description follows it.
    ''' </summary>
    Public Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String, sameUser As Boolean, fileDescription As String) As String Implements IChatView.AppendFile
        Dim sb As New StringBuilder()
        Dim bullet As String

        With sb
            bullet = GetBubbleBulletMessage(hash, "filebullet", "", readImg)
            .AppendFormat("<div id='c_{0}' class='message my-message {1}'>", hash, IIf(sameUser, "hide_message_arrow", ""))
            If Not sameUser Then
                .Append(GetDisplaynameHTML(ExClient.Client().Displayname, sentDate))
            End If

            .Append(fileHTML).Append(bullet).Append(GetFileDescriptionHtml(fileDescription))
            .Append("</div>").Append(vbCrLf)
        End With

        Return sb.ToString()
    End Function

    '//Group Chat
    Public Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetGroupchatIncomingMessage
        Dim nameHtml As String
        Dim profileHtml As String = String.Empty
        If Not sameUser Then
            ' When sameUser is True, nameHtml stays Nothing and String.Format inside
            ' GetMessageHTML prints it as nothing.
            nameHtml = GetNameHtml(displayName, receivedDate, xArg.Gcolor(displayName))
            Dim U As LUser = UserCollection.GetUserByName(displayName)
            profileHtml = GetUserProfileHtml(U, displayName)
        End If

        nameHtml = GetMessageHTML(xArg, displayName, replyMessage + content, messageID, "bullet", bulletStyle, readImg, sameUser, receivedDate, ackMessage, True, "", False, "", "", fileDescription, nameHtml, customCss, profileHtml)

        Return nameHtml
    End Function

    ''' <summary>
    ''' Same as the incoming group builder. The result is placed on the left or right by
    ''' GetMessageHTML, which compares the display name with the current user.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        Dim mainHtml As String
        Dim profileHtml As String = String.Empty
        If Not sameUser Then
            mainHtml = GetNameHtml(displayName, sentDate, xArg.Gcolor(displayName))
            Dim U As LUser = UserCollection.GetUserByName(displayName)
            profileHtml = GetUserProfileHtml(U, displayName)
        End If

        mainHtml = GetMessageHTML(xArg, displayName, replyMessage + content, messageID, "bullet", bulletStyle, readImg, sameUser, sentDate, ackMessage, True, "", False, "", "", fileDescription, mainHtml, customCss, profileHtml)

        Return mainHtml
    End Function

    ''' <summary>
    ''' Renders one stored message while history loads, in this order: reply preview, starred flag,
    ''' read bullet, acknowledgement bullet, edit bullet, date header if the day changed, then the
    ''' text pipeline. The result is one of five shapes: API notification, right-side notice, group
    ''' subject, call entry or normal bubble. It also writes xArg.ChatTime, which other code may
    ''' read. Errors are logged and then give Nothing.
    ''' </summary>
    Public Function GetHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As DateTime, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False) As String Implements IChatView.GetHistoryChat
        Dim chatlog As String = String.Empty
        Dim bulletClass As String = String.Empty
        Dim ChatMessage As String
        Dim fileClass As String = String.Empty
        Dim bulletstyle As String = String.Empty
        Dim readImg As String
        Dim ackMessage As String = String.Empty
        Dim ackImg As String = String.Empty
        Dim isStarredMessage As Boolean = False
        Dim profileHtml As String = String.Empty
        Dim isRTLLanguage As Boolean

        Try

            ' The reply preview is built first because it may replace msg and jMessage. When
            ' replyMessageID is the value "1", the returned HTML is used as an acknowledgement
            ' block appended after the body instead of a preview before it.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                bulletstyle = CStr(HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID))

                If replyMessageID = "1" Then
                    ackMessage = bulletstyle
                    bulletstyle = String.Empty
                End If

                ' When jMessage holds a value after the reply lookup, its text replaces the raw
                ' msg for the rest of the method.
                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            isStarredMessage = StarredMessagesHelper.CheckMessageExists(msgID)

            ' Empty nullable flags become False so the Boolean tests below don't meet Nothing.
            If Not isDelivered.HasValue Then isDelivered = False
            If Not isServerDelivered.HasValue Then isServerDelivered = False

            ' Starting bullet before unread state is applied: group and room messages start as
            ' server-delivered, private ones as read.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then
                readImg = HtmlHelper.GetBulletImage(, "server-delivered")
            Else
                readImg = HtmlHelper.GetBulletImage(, "read")
            End If

            Dim ackStatus As String

            ' Private chats take the state from isAcknowledged and the direction ("S" is sent).
            ' Groups and rooms override it from ackUsers. A sender is active when anyone has
            ' acknowledged; a receiver is active only when its own name appears.
            If isAcknowledgement Then
                If Not isAcknowledged Then
                    If type.Equals("S") Then
                        ackStatus = "s-inactive"
                    Else
                        ackStatus = "r-inactive"
                    End If
                ElseIf type.Equals("S") Then
                    ackStatus = "s-active"
                Else
                    ackStatus = "r-active"
                End If

                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            ackStatus = "s-inactive"
                        Else
                            ackStatus = "s-active"
                        End If
                    Else

                        ' Wrapping the list in semicolons lets the first entry match, and the
                        ' trailing "||" stops partial names matching. With ackUsers
                        ' "alice||t1;bob||t2", bob finds ";bob||" and becomes r-active, while "bo"
                        ' finds nothing.
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            ackStatus = "r-inactive"
                        Else
                            ackStatus = "r-active"
                        End If
                    End If
                End If

                ackImg = GetAcknowledgementBulletImage(ackStatus)
            End If

            ' Unread sent messages: groups show server-delivered if either flag is set, otherwise
            ' non-delivered. Private chats prefer delivered, then server-delivered, then
            ' non-delivered. Unread received messages show unread.
            If isUnread Then

                If type.Equals("S") Then

                    If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then
                        If isDelivered OrElse isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    Else

                        If isDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "delivered")
                        ElseIf isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    End If

                Else
                    readImg = HtmlHelper.GetBulletImage(, "unread")
                End If
            Else
                ' A received message already marked read still shows unread while it sits in the
                ' unread-acknowledgement collection for this chat.
                If type.Equals("R") Then
                    If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                        readImg = HtmlHelper.GetBulletImage(, "unread")
                    End If
                End If
            End If

            If Not isEdit.HasValue Then isEdit = False
            If apiColor Is Nothing Then apiColor = String.Empty

            ' Edited messages with no text render nothing at all. Otherwise the bullet takes an
            ' edit variant, which GetMessageHTML later splits into a read bullet plus a separate
            ' edit marker.
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then Return String.Empty

                readImg = HtmlHelper.GetBulletImage(, "edit")

                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "edit-delivered")
                        ElseIf isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                        End If
                    Else
                        readImg = HtmlHelper.GetBulletImage(, "o_edit")
                    End If
                Else
                    If type.Equals("R") Then
                        If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                            readImg = HtmlHelper.GetBulletImage(, "o_edit")
                        End If
                    End If
                End If

                bulletClass = " edit_bullet"
            End If

            ' Stores this message's time on the shared chat arguments.
            xArg.ChatTime = chattime

            ' The sender's colour is registered before GetNameHtml reads it from the colour table
            ' below.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then

                If Not sameUser Then
                    BrowserHelper.AddUserColor(xArg, Nothing, fromName)
                End If
            End If

            ' A header is added when no previous date is set (year 1900 marks that) or the day
            ' changed, unless today's log was clicked. Forcing sameUser to False makes the first
            ' message under a header show its sender name.
            If xArg.PreviousDate.Year = 1900 OrElse Not (DateDiff(DateInterval.Day, xArg.PreviousDate.Date, chattime.Date) = 0) Then
                If Not xArg.TodayLogClick Then
                    sameUser = False

                    If chattime.Date.Equals(Now.Date) Then

                        ' A group chat with no previous date gets no Today header when the message
                        ' is from today.
                        If xArg.IsGroupChat AndAlso xArg.PreviousDate.Year = 1900 Then
                        Else
                            chatlog += "<div class=""dashedline""><div class=""todaydateheader""><div class=""todaydatebox""> <span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>"
                        End If
                    ElseIf chattime.Date.Equals(Date.Today.AddDays(-1).Date) Then
                        chatlog += "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""> <span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
                    Else
                        chatlog += "<div class=""dashedline""><div class='dateheader'><div class=""datebox""><span class=""datefont"">" + chattime.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) + "<br></span><span class=""monthfont"">" + chattime.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) + "</span></div></div></div><div class='sep'></div>"
                    End If
                End If
            End If

            ' A plugin file renders from its own HTML. Calls keep the raw text. Text goes through
            ' emoji images and PRE wrapping with the chat's text style, and file messages use the
            ' prepared file HTML.
            If isPluginFile Then
                ChatMessage = HtmlHelper.GetPluginFileHTML(msg, False)
            ElseIf Not isVoicecall = True Then
                If String.IsNullOrEmpty(filestr) Then
                    'filemode
                    msg = ReplaceEmojiSymbolToImage(msg)
                    ChatMessage = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", isRTLLanguage), isRTLLanguage)

                    ' Ordinary messages escape ampersands first, then turn URLs and local paths
                    ' into links, apply plugin replacements, and in groups link member names. API
                    ' notifications only get plain URL conversion.
                    If Not isApiNotify = True Then
                        ChatMessage = StringHelper.ReplaceAMP(ChatMessage)
                        ChatMessage = Pathing.ConvertUrlsToLinks(ChatMessage)
                        ChatMessage = Pathing.ConvertLocalPath(ChatMessage)
                        ChatMessage = PluginReplaceMessage.ReplaceMessage(ChatMessage)

                        If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then
                            ChatMessage = Pathing.ConvertNameToLink(ChatMessage)
                        End If
                    Else
                        ChatMessage = Pathing.ConvertUrl(ChatMessage)
                    End If
                    ChatMessage = StringHelper.ReplaceRegisteredSign(ChatMessage)
                Else
                    ' The prepared file HTML is used as the body, and the bullet gets the
                    ' 'filebullet' class.
                    ChatMessage = filestr
                    fileClass = " filebullet"
                End If
            Else
                ChatMessage = msg
            End If

            Dim sender As Boolean = type.Equals("S")

            ' API notifications use the sender as title when none is given, take 'c_' plus the
            ' message id as their element id, and clear fromName.
            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If

                chatlog += ApiNotification.GetNotificationMessage(apiTitle, chattime, ChatMessage, apiColor, String.Format("c_{0}", msgID), True, msgID)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                chatlog += BrowserHelper.GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")

            ElseIf isGroupChatSubject Then
                ' The subject is assigned, not appended, so any date header built above is not
                ' part of this result. Newlines become breaks and URLs become links.
                chatlog = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", ChatMessage, xArg.Key)
                chatlog = StringHelper.ReplaceNewlineToBR(chatlog)
                chatlog = Pathing.ConvertUrl(chatlog)
                Dim avatarFile As String = IO.Path.Combine(TEMP_PATH, fileName)

                ' If the group avatar file exists in TEMP_PATH, a task keyed by chat changes the
                ' tab title and image.
                If IO.File.Exists(avatarFile) Then
                    ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, {xArg.Key, chatForm.Text, avatarFile})
                End If
            ElseIf isVoicecall Then
                chatlog += GetVoiceMessage(ChatMessage, chattime)
            Else
                ' The normal bubble, built in order: reply preview, body, acknowledgement block.
                ' An edited file, for example, gets the class "bullet  edit_bullet filebullet".
                Dim nameHtml As String = String.Empty

                If Not sameUser Then
                    nameHtml = GetNameHtml(fromName, chattime, xArg.Gcolor(fromName))

                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        Dim U As LUser = UserCollection.GetUserByName(fromName)
                        profileHtml = GetUserProfileHtml(U, fromName)
                    End If
                End If

                chatlog += GetMessageHTML(xArg, fromName, bulletstyle + ChatMessage + ackMessage, msgID, "bullet " + bulletClass + fileClass, , readImg, sameUser, chattime, ackImg, xArg.IsChatRoom OrElse xArg.IsGroupChat, ackUsers, isStarredMessage, , , fileDescription, nameHtml, , profileHtml)
            End If

            Return chatlog
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Clearing locals in Finally doesn't change the value already chosen by Return.
            chatlog = String.Empty
            readImg = String.Empty
        End Try

    End Function

    'Gallery Chat
    Public Function GetGalleryHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs, sameUser As Boolean, chattime As DateTime, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "", Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "", Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing, Optional isPluginFile As Boolean = False, Optional fileDescription As String = "", Optional isHtml As Boolean = False) As String Implements IChatView.GetGalleryHistoryChat
        ' Gallery version of GetHistoryChat with the same bullet, acknowledgement and text steps.
        ' It writes GalleryChatTime instead of ChatTime and adds no date headers.
        Dim chatlog As String = String.Empty
        Dim bulletClass As String = String.Empty
        Dim ChatMessage As String
        Dim fileClass As String = String.Empty
        Dim bulletstyle As String = String.Empty
        Dim readImg As String
        Dim ackMessage As String = String.Empty
        Dim ackImg As String = String.Empty
        Dim isStarredMessage As Boolean = False
        Dim isRTLLanguage As Boolean

        Dim profileHtml As String = String.Empty

        Try

            If Not String.IsNullOrEmpty(replyMessageID) Then
                bulletstyle = CStr(HtmlHelper.GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID))

                If replyMessageID = "1" Then
                    ackMessage = bulletstyle
                    bulletstyle = String.Empty
                End If

                If jMessage IsNot Nothing Then
                    msg = jMessage.Message
                End If
            End If

            isStarredMessage = StarredMessagesHelper.CheckMessageExists(msgID)

            If Not isDelivered.HasValue Then isDelivered = False
            If Not isServerDelivered.HasValue Then isServerDelivered = False

            If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then
                readImg = HtmlHelper.GetBulletImage(, "server-delivered")
            Else
                readImg = HtmlHelper.GetBulletImage(, "read")
            End If

            Dim ackStatus As String

            If isAcknowledgement Then
                If Not isAcknowledged Then
                    If type.Equals("S") Then
                        ackStatus = "s-inactive"
                    Else
                        ackStatus = "r-inactive"
                    End If
                ElseIf type.Equals("S") Then
                    ackStatus = "s-active"
                Else
                    ackStatus = "r-active"
                End If

                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            ackStatus = "s-inactive"
                        Else
                            ackStatus = "s-active"
                        End If
                    Else

                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client().Displayname)) Then
                            ackStatus = "r-inactive"
                        Else
                            ackStatus = "r-active"
                        End If
                    End If
                End If

                ackImg = GetAcknowledgementBulletImage(ackStatus)
            End If

            If isUnread Then

                If type.Equals("S") Then

                    If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then

                        If isDelivered OrElse isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    Else

                        If isDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "delivered")
                        ElseIf isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "non-delivered")
                        End If
                    End If

                Else
                    readImg = HtmlHelper.GetBulletImage(, "unread")
                End If
            Else
                If type.Equals("R") Then
                    If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                        readImg = HtmlHelper.GetBulletImage(, "unread")
                    End If
                End If
            End If

            If Not isEdit.HasValue Then isEdit = False
            If apiColor Is Nothing Then apiColor = String.Empty

            If isEdit Then
                ' As in the chat view, an edited message with no text produces an empty string.
                If String.IsNullOrEmpty(msg) Then Return ""

                readImg = HtmlHelper.GetBulletImage(, "edit")

                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "edit-delivered")
                        ElseIf isServerDelivered Then
                            readImg = HtmlHelper.GetBulletImage(, "edit-server-delivered")
                        Else
                            readImg = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                        End If
                    Else
                        readImg = HtmlHelper.GetBulletImage(, "o_edit")
                    End If
                Else
                    If type.Equals("R") Then
                        If AckUnreadMessageCollection.CheckMessageExists(xArg.Key, msgID) Then
                            readImg = HtmlHelper.GetBulletImage(, "o_edit")
                        End If
                    End If
                End If

                bulletClass = " edit_bullet"
            End If

            ' Gallery keeps its own time value, so loading the gallery doesn't move the main
            ' chat's ChatTime.
            xArg.GalleryChatTime = chattime

            If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then

                If Not sameUser Then
                    BrowserHelper.AddUserColor(xArg, Nothing, fromName)
                End If
            End If

            ' Body steps match the chat history path exactly: plugin HTML, text pipeline, file
            ' HTML or raw call text.
            If isPluginFile Then
                ChatMessage = HtmlHelper.GetPluginFileHTML(msg, False)
            ElseIf Not isVoicecall = True Then
                If String.IsNullOrEmpty(filestr) Then
                    'filemode
                    msg = ReplaceEmojiSymbolToImage(msg)
                    ChatMessage = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", isRTLLanguage), isRTLLanguage)

                    If Not isApiNotify = True Then
                        ChatMessage = StringHelper.ReplaceAMP(ChatMessage)
                        ChatMessage = Pathing.ConvertUrlsToLinks(ChatMessage)
                        ChatMessage = Pathing.ConvertLocalPath(ChatMessage)
                        ChatMessage = PluginReplaceMessage.ReplaceMessage(ChatMessage)

                        If xArg.IsGroupChat OrElse xArg.IsChatRoom = True Then
                            ChatMessage = Pathing.ConvertNameToLink(ChatMessage)
                        End If
                    Else
                        ChatMessage = Pathing.ConvertUrl(ChatMessage)
                    End If
                    ChatMessage = StringHelper.ReplaceRegisteredSign(ChatMessage)
                Else
                    ChatMessage = filestr
                    fileClass = " filebullet"
                End If
            Else
                ChatMessage = msg
            End If

            Dim sender As Boolean = type.Equals("S")

            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If

                chatlog += ApiNotification.GetNotificationMessage(apiTitle, chattime, ChatMessage, apiColor, String.Format("c_{0}", msgID), True, msgID)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                chatlog += BrowserHelper.GetRightSideHtml(msg, IsTaskMsg(msg), chattime, fromName, "")

            ElseIf isGroupChatSubject Then
                chatlog = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", ChatMessage, xArg.Key)
                chatlog = StringHelper.ReplaceNewlineToBR(chatlog)
                chatlog = Pathing.ConvertUrl(chatlog)
                Dim avatarFile As String = IO.Path.Combine(TEMP_PATH, fileName)

                If IO.File.Exists(avatarFile) Then
                    ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, {xArg.Key, chatForm.Text, avatarFile})
                End If
            ElseIf isVoicecall Then
                chatlog += GetVoiceMessage(ChatMessage, chattime)
            Else
                Dim nameHtml As String = String.Empty

                If Not sameUser Then
                    nameHtml = GetNameHtml(fromName, chattime, xArg.Gcolor(fromName))

                    If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                        Dim U As LUser = UserCollection.GetUserByName(fromName)
                        profileHtml = GetUserProfileHtml(U, fromName)
                    End If
                End If
                ' Same bubble assembly as history: reply preview, body, acknowledgement block,
                ' with group-style rendering for rooms and groups.
                chatlog += GetMessageHTML(xArg, fromName, bulletstyle + ChatMessage + ackMessage, msgID, "bullet " + bulletClass + fileClass, , readImg, sameUser, chattime, ackImg, xArg.IsChatRoom OrElse xArg.IsGroupChat, ackUsers, isStarredMessage, , , fileDescription, nameHtml, , profileHtml)
            End If

            Return chatlog
        Catch ex As Exception
            LogData(ex)
        Finally
            chatlog = String.Empty
            readImg = String.Empty
        End Try

    End Function

    'Private Chat
    Public Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetIncomingMessage
        ' Private incoming message: reply preview, content and forward block are joined, and the
        ' name header is added only when the sender changes. The sealed placeholder and inline
        ' text style pass through to GetMessageHTML, and the message is never treated as a group
        ' message.
        Dim nameHtml As String

        If Not sameUser Then
            nameHtml = GetNameHtml(displayName, receivedDate, xArg.Gcolor(displayName))
        End If

        nameHtml = GetMessageHTML(xArg, displayName, replyMessage + content + forwardMessage, messageID, bulletClass, bulletStyle, readImg, sameUser, receivedDate, ackMessage, False, , False, sealMsg, textStyle, fileDescription, nameHtml, customCss)

        Return nameHtml
    End Function

    ''' <summary>
    ''' Private outgoing message. It differs from the incoming one only in passing no sealed
    ''' placeholder and no text style.
    ''' </summary>
    Public Function GetOutgoingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "") As String Implements IChatView.GetOutgoingMessage
        Dim outgoingHtml As String

        If Not sameUser Then
            outgoingHtml = GetNameHtml(displayName, sentDate, xArg.Gcolor(displayName))
        End If
        outgoingHtml = GetMessageHTML(xArg, displayName, replyMessage + content + forwardMessage, messageID, bulletClass, bulletStyle, readImg, sameUser, sentDate, ackMessage, False, , False, , , fileDescription, outgoingHtml, customCss)

        Return outgoingHtml
    End Function

    ''' <summary>
    ''' Thin wrapper: GetNameHtml compares the name with the current user to choose the layout.
    ''' </summary>
    Public Function GetDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetDisplaynameHTML
        Return GetNameHtml(displayName, dt, userColor)
    End Function

    Public Function GetToUserDisplaynameHTML(displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return GetNameHtml(displayName, dt, userColor)
    End Function

    ''' <summary>
    ''' This overload compares displayName against the given myName instead of the current user.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(myName As String, displayName As String, dt As DateTime, Optional userColor As String = "") As String Implements IChatView.GetToUserDisplaynameHTML
        Return GetNameHtml(myName, displayName, dt, userColor)
    End Function

    ''' <summary>
    ''' Call log entry: an icon chosen from the text, the text itself, and the full date-time under
    ''' it.
    ''' </summary>
    Public Function GetVoiceMessage(content As String, receivedDate As DateTime) As String Implements IChatView.GetVoiceMessage
        Return "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""message-data-time alert_time"">" & ToFullDateTimeFormat(receivedDate) & "</div></div>"
    End Function

    Public Function GetNotificationMessage(bgID As String, content As String, receivedDate As DateTime) As String Implements IChatView.GetNotificationMessage
        ' The id attribute is written only when an id is given, so a blank id leaves no empty id
        ' attribute.
        If Not String.IsNullOrEmpty(bgID) Then bgID = String.Format("id='{0}'", bgID)
        Return String.Format("<div {2} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='message-data-time alert_time'>{1}</div></div>", content, ToFullDateTimeFormat(receivedDate), bgID)
    End Function

    ''' <summary>
    ''' Handles a right-click in the chat page. It moves from the clicked element to the message
    ''' container, gets the message details and opens the matching menu, setting messageID by
    ''' reference. It returns False when another menu was shown or no message applies, and True
    ''' after the edit menu or when nothing matched. Any exception is swallowed and gives False.
    ''' </summary>
    Public Function ShowCURDMenu(chatForm As ChatMaster, pEvtObj As IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowCURDMenu
        Try
            Dim element As IHTMLElement = pEvtObj.srcElement
            Dim msgDetails As MessageDetails
            Dim hasCssName As String = element.tagName.ToUpper
            Dim cssName As String
            Dim isGroupSystemMsg As Boolean
            Dim isNotifyMessage As Boolean

            ' Clicks on message text land on the P or PRE inside the bubble, so the bubble div is
            ' used instead.
            If hasCssName = "P" OrElse hasCssName = "PRE" Then
                element = element.parentElement
            End If

            cssName = element.getAttribute("className")

            If cssName Is Nothing Then
                cssName = String.Empty
            End If

            ' Elements whose class is exactly "middle" get no menu.
            If cssName = "middle" Then
                Return False
            End If

            isGroupSystemMsg = False

            ' A 'lock_bullet' bullet inside the element marks a group system message, which is
            ' passed on to the edit menu.
            If element.innerHTML IsNot Nothing AndAlso element.innerHTML.Contains("bullet bullet lock_bullet") Then
                isGroupSystemMsg = True
            End If

            ' The edit marker sits inside the message div, so a click on it moves to that div and
            ' rereads its class.
            If cssName IsNot Nothing AndAlso cssName.ToString().ToLower().Contains("edit-bubble-emotion") Then
                element = element.parentElement
                cssName = element.getAttribute("className")
            End If

            If Not String.IsNullOrEmpty(cssName) Then
                cssName = cssName.Trim()
            End If

            If cssName Is Nothing Then
                cssName = String.Empty
            End If

            hasCssName = element.tagName.ToLower

            ' Clicks on the name or room id inside a call container count as the container. A link
            ' two levels down moves to its parent, and clearing the tag name keeps it off the
            ' anchor path below.
            If (cssName = "reply_name" OrElse cssName = "room-id") AndAlso element.parentElement.className.Contains("vc_container") Then
                cssName = "vc_container"
            ElseIf cssName = "vc_link" AndAlso element.parentElement.parentElement.className.Contains("vc_container") Then
                element = element.parentElement
                cssName = "vc_container"
                hasCssName = String.Empty
            End If

            ' Notification text, nickname and inner parts are all mapped to their notify_container
            ' ancestor, so one branch below handles them.
            If cssName.Contains("notify-context") Then
                If cssName.Contains("msg_notify") OrElse cssName.Contains("nickname") Then

                    If element.parentElement.parentElement.className.Contains("notify_container") Then
                        element = element.parentElement.parentElement
                        cssName = "notify_container"
                    End If
                Else
                    If cssName.Contains("notify_container") Then
                        cssName = "notify_container"
                    ElseIf cssName.Contains("notify") AndAlso element.parentElement.className.Contains("notify_container") Then
                        element = element.parentElement
                        cssName = "notify_container"
                    End If
                End If
            End If

            ' A link inside PRE inside the bubble: two parents up is the message div. No id means
            ' no menu.
            If hasCssName.Equals("a") Then
                msgDetails = Actions.GetMessageDetails(chatForm, element.parentElement.parentElement)
                messageID = msgDetails.MessageId
                If String.IsNullOrEmpty(messageID) Then Return False
                'Show edit
                If element.parentElement.parentElement.outerHTML.Contains("lock_bullet") Then
                    isGroupSystemMsg = True
                End If

                chatForm.ShowEditMessageMenu(
                            msgDetails.MessageId,
                            msgDetails.MessageTime,
                            msgDetails.DisplayName,
                            msgDetails.ReadClassName, , isGroupSystemMsg)
            Else
                ' ClassContains matches the "message " prefix written by GetMessageHTML, so this
                ' branch handles clicks on the bubble itself or on an emoji.
                If cssName IsNot Nothing AndAlso (ClassContains(cssName.ToString()) OrElse cssName.ToString().Contains("icon-emoji")) Then
                    ' No inner text means an emoji-only bubble. The details are read either from
                    ' the emoji's grandparent or from a document parsed out of the element's own
                    ' HTML.
                    If element.innerText Is Nothing Then
                        If cssName.ToString().Contains("icon-emoji") Then
                            element = element.parentElement
                            msgDetails = Actions.GetMessageDetails(chatForm, element.parentElement)
                        ElseIf element.innerHTML.Contains("class=""icon-emoji") Then
                            msgDetails = Actions.GetMessageDetails(chatForm, chatForm.GetIHtmlDocument(element.outerHTML))
                        End If
                        messageID = msgDetails.MessageId
                        chatForm.ShowEditMessageMenu(msgDetails.MessageId, msgDetails.MessageTime, msgDetails.DisplayName, msgDetails.ReadClassName, , isGroupSystemMsg)
                    Else
                        ' Removed messages get the plain receive menu at the pointer, not the edit
                        ' menu.
                        If element.innerText.Trim().Equals("This message has been removed") OrElse element.innerHTML.Contains("delete-bubble-emotion") Then
                            chatForm.mnuChatReceive.Show(chatForm.webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))
                            Return False
                        End If
                        'Show edit
                        msgDetails = Actions.GetMessageDetails(chatForm, element)
                        If msgDetails.MessageId Is Nothing Then Return False
                        Dim isFile As Boolean = HtmlHelper.IsSentFile(element.outerHTML)
                        messageID = msgDetails.MessageId
                        If element.innerHTML.Contains("lock_bullet") Then
                            isGroupSystemMsg = True
                        End If

                        chatForm.ShowEditMessageMenu(
                            msgDetails.MessageId,
                            msgDetails.MessageTime,
                            msgDetails.DisplayName,
                            msgDetails.ReadClassName, isFile, isGroupSystemMsg)
                    End If
                Else

                    ' Right-clicks on a tab's photo or name store the chat key in the global
                    ' CLOSECHAT_KEY, with the "profile_" or "tab_" id prefix removed, and show the
                    ' close-tabs menu.
                    If cssName.Contains("my-user-photo") Then
                        CLOSECHAT_KEY = CStr(element.parentElement.getAttribute("id")).Replace("profile_", "")
                        chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                        Return False
                    ElseIf cssName.Contains("user-name") Then
                        CLOSECHAT_KEY = CStr(element.parentElement.parentElement.getAttribute("id")).Replace("tab_", "")
                        chatForm.mnuCloseTabs.Show(chatForm.webChat, pEvtObj.x, pEvtObj.y)
                        Return False
                    ElseIf (hasCssName = "img" OrElse cssName = "forward_message" OrElse cssName = "vc_container" OrElse cssName = "notify_container" OrElse hasCssName = "audio") OrElse hasCssName = "td" Then
                        Dim isFile As Boolean = hasCssName.Equals("img")
                        Dim isCallMessage As Boolean = cssName.Equals("vc_container")

                        If hasCssName = "img" Then
                            Dim className As String = element.parentElement.getAttribute("classname")
                            If Not String.IsNullOrEmpty(className) AndAlso className.Contains("vc_container") Then
                                isFile = False
                            End If
                        End If

                        If cssName <> "notify_container" Then
                            element = element.parentElement.parentElement.parentElement
                            cssName = element.getAttribute("classname")
                        Else
                            isNotifyMessage = True
                        End If

                        ' After the first climb, forwarded blocks need three more levels and
                        ' 'mtable' two more. Toolbar icons get no menu.
                        If cssName = "forward_message" Then
                            element = element.parentElement.parentElement.parentElement
                        ElseIf cssName = "mtable" Then
                            element = element.parentElement.parentElement
                        ElseIf cssName = "chat-top-icons" Then
                            Return False
                        End If


                        ' The 'c_' prefix is removed from the id, and an empty id stops here
                        ' before the details are read.
                        messageID = element.getAttribute("id")
                        messageID = messageID.Replace("c_", "")
                        If String.IsNullOrEmpty(messageID) Then Return False
                        msgDetails = Actions.GetMessageDetails(chatForm, element)
                        messageID = msgDetails.MessageId
                        'Show edit

                        If element.innerHTML.Contains("lock_bullet") Then
                            isGroupSystemMsg = True
                        End If

                        chatForm.ShowEditMessageMenu(
                            msgDetails.MessageId,
                            msgDetails.MessageTime,
                            msgDetails.DisplayName,
                            msgDetails.ReadClassName, isFile, isGroupSystemMsg, isCallMessage, isNotifyMessage)
                    ElseIf cssName = "filename" Then
                        Dim messageElement As IHTMLElement

                        If element.parentElement.parentElement.className.Contains("message") Then
                            messageElement = element.parentElement.parentElement
                        Else
                            messageElement = element.parentElement.parentElement.parentElement
                        End If

                        If IsNothing(messageElement) Then
                            Return False
                        End If

                        messageID = messageElement.getAttribute("id")

                        If String.IsNullOrEmpty(messageID) Then Return False

                        messageID = messageID.Replace("c_", "")
                        msgDetails = Actions.GetMessageDetails(chatForm, messageElement)

                        'Show edit menu
                        If element.parentElement.innerHTML.Contains("lock_bullet") Then
                            isGroupSystemMsg = True
                        End If

                        If element.parentElement.parentElement.innerHTML.Contains("lock_bullet") Then
                            isGroupSystemMsg = True
                        End If

                        chatForm.ShowEditMessageMenu(
                            msgDetails.MessageId,
                            msgDetails.MessageTime,
                            msgDetails.DisplayName,
                            msgDetails.ReadClassName, True, isGroupSystemMsg)

                    ElseIf Not element.parentElement Is Nothing AndAlso element.parentElement.getAttribute("classname") = "reply" Then
                        Return False
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Log-viewer version of ShowCURDMenu. It walks to the message the same way, then sets which
    ''' viewer menu items are visible instead of opening an edit menu. Reply-privately is shown only
    ''' for messages the log database marks as group or room, and never for system notices. The file
    ''' items are only ever turned on here.
    ''' </summary>
    Public Function ShowViewLogCURDMenu(vlog As frmViewLog, pEvtObj As IHTMLEventObj, ByRef messageID As String) As Boolean Implements IChatView.ShowViewLogCURDMenu
        Try
            Dim element As IHTMLElement = pEvtObj.srcElement
            Dim msgDetails As MessageDetails
            Dim name As String
            Dim type As String
            Dim isFile As Boolean
            Dim isGroupSystemMsg As Boolean
            name = element.tagName.ToUpper

            If name = "P" OrElse name = "PRE" Then
                element = element.parentElement
            ElseIf name = "HTML" OrElse name = String.Empty Then
                Return False
            End If

            type = element.getAttribute("className")

            ' Elements without a class and the bullet wrappers are replaced by their parent before
            ' the class is read again.
            If type Is Nothing OrElse (type IsNot Nothing AndAlso (type.ToString().ToLower().Contains("edit-bubble-emotion") OrElse type.ToString().ToLower().Contains("bubble-emotion"))) Then
                element = element.parentElement
                type = element.getAttribute("className")
            End If

            name = element.tagName.ToLower

            If type Is Nothing Then
                type = String.Empty
            End If

            type = type.Trim()

            If type.Contains("notify-context") Then
                If type.Contains("msg_notify") OrElse type.Contains("nickname") Then
                    If element.parentElement.parentElement.className.Contains("notify_container") Then
                        element = element.parentElement.parentElement
                        type = "notify_container"
                    End If
                Else
                    If type.Contains("notify_container") Then
                        type = "notify_container"
                    ElseIf type.Contains("notify") AndAlso element.parentElement.className.Contains("notify_container") Then
                        element = element.parentElement
                        type = "notify_container"
                    End If
                End If
            End If

            If name.Equals("a") Then
                msgDetails = Actions.GetViewlogMessageDetails(vlog, element.parentElement.parentElement)
                messageID = msgDetails.MessageId
            Else
                If type IsNot Nothing AndAlso (ClassContains(type.ToString()) OrElse type.ToString().Contains("icon-emoji")) Then
                    If element.innerText Is Nothing Then
                        If type.ToString().Contains("icon-emoji") Then
                            element = element.parentElement
                            msgDetails = Actions.GetViewlogMessageDetails(vlog, element.parentElement.parentElement)
                        ElseIf element.innerHTML.Contains("class=""icon-emoji") Then
                            msgDetails = Actions.GetViewlogMessageDetails(vlog, element.parentElement.parentElement)
                        End If

                        messageID = msgDetails.MessageId
                    Else
                        If element.innerText.Equals("This message has been removed") Then
                            vlog.mnuViewLog1.Show(vlog.webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
                            Return False
                        End If
                        'Show edit
                        msgDetails = Actions.GetViewlogMessageDetails(vlog, element)

                        If msgDetails.MessageId Is Nothing Then Return False
                        messageID = msgDetails.MessageId

                    End If
                Else
                    ' Images, forwards, replies and audio have the message div three levels up.
                    ' Its id is read before the details and must not be empty.
                    If name = "img" OrElse type = "forward_message" OrElse type = "reply_message" OrElse name = "audio" Then
                        isFile = name.Equals("img")
                        messageID = element.parentElement.parentElement.parentElement.getAttribute("id")
                        If String.IsNullOrEmpty(messageID) Then Return False
                        msgDetails = Actions.GetViewlogMessageDetails(vlog, element.parentElement.parentElement.parentElement)
                        messageID = msgDetails.MessageId

                    ElseIf type = "filename" Then
                        isFile = True
                        messageID = element.parentElement.parentElement.getAttribute("id")
                        If String.IsNullOrEmpty(messageID) Then Return False
                        msgDetails = Actions.GetViewlogMessageDetails(vlog, element.parentElement.parentElement)
                        messageID = messageID.Replace("c_", "")
                    ElseIf type = "small_file" Then
                        isFile = True
                        Dim msgElement As IHTMLElement = element.parentElement.parentElement.parentElement.parentElement.parentElement
                        messageID = msgElement.getAttribute("id")

                        If String.IsNullOrEmpty(messageID) Then
                            msgElement = element.parentElement.parentElement
                            messageID = msgElement.getAttribute("id")
                        End If

                        msgDetails = Actions.GetViewlogMessageDetails(vlog, msgElement)
                        messageID = messageID.Replace("c_", "")
                    ElseIf type = "notify_container" Then
                        messageID = element.getAttribute("id")
                        messageID = messageID.Replace("c_", "")
                        isGroupSystemMsg = True
                        msgDetails = Actions.GetViewlogMessageDetails(vlog, element)
                    ElseIf Not element.parentElement Is Nothing AndAlso element.parentElement.getAttribute("classname") = "reply" Then
                        Return False
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(messageID) Then
                vlog.mnustarredmessage.Visible = True
                vlog.mnuSepForward.Visible = True
                vlog.mnuForward.Visible = True

                vlog.mnuReplyMessage.Visible = True
                ' The log table is picked from the message time. With no matching record the
                ' message counts as private, so reply-privately stays hidden.
                Dim uLog As OM.OMDB.DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(CDate(msgDetails.MessageTime)), 0, messageID, "", False, False, False, 0)
                Dim isHasDisplayName As Boolean?
                If uLog Is Nothing Then
                    isHasDisplayName = False
                Else
                    isHasDisplayName = uLog.IsGroupChat OrElse uLog.IsChatRoom
                End If

                If isHasDisplayName AndAlso Not isGroupSystemMsg Then
                    vlog.mnuReplyPrivateMessage.Visible = True
                Else
                    vlog.mnuReplyPrivateMessage.Visible = False
                End If

                If isFile Then
                    vlog.mnuOpenFileFolder.Visible = True
                    vlog.mnuMoveFile.Visible = True
                End If
            End If

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Loads a message into the send box for editing. An edit already in progress is cancelled
    ''' first, and removed messages are skipped. The element may be the bubble, an emoji wrapper or
    ''' a link. The bubble's PRE content is turned back into plain text, the element gets the
    ''' 'select-message' class, and its id is stored in EditMsgID.
    ''' </summary>
    Public Sub EditLastMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, element As HtmlElement) Implements IChatView.EditLastMessage
        Try
            If element Is Nothing Then Exit Sub

            If Not xArg.EditMsgID.Equals("") Then
                chatForm.CancelEditMessage()
            End If

            Dim content = element.InnerHtml
            Dim className As String = element.GetAttribute("classname").ToLower

            If element.InnerText.Contains("This message has been removed") Then Exit Sub

            ' Any reply quoted by a previous edit is cleared. Only the bubble branch below may set
            ' a new one.
            xArg.ReplyMessage = String.Empty

            If ClassContains(className) OrElse className = "filename" OrElse (className.StartsWith("emotion")) OrElse (element.TagName.Equals("A") AndAlso ClassContains(element.Parent.Parent.GetAttribute("classname").ToLower)) Then
                ' For an emoji wrapper, the content and id come from the message div that contains
                ' it.
                If className.StartsWith("emotion") AndAlso element.TagName = "DIV" Then
                    content = element.Parent.InnerHtml
                    xArg.EditMsgID = element.Parent.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                ElseIf element.TagName.Equals("A") Then
                    content = element.Parent.Parent.InnerText
                    xArg.EditMsgID = element.Parent.Parent.GetAttribute("id")
                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                Else
                    xArg.EditMsgID = element.GetAttribute("id")

                    ' Text with links is edited as plain text from the first PRE. Otherwise the
                    ' reply quote is pulled out into ReplyMessage and the PRE's HTML is kept, so
                    ' emoji images can be turned back into symbols.
                    If content.ToLower.Contains("</a") AndAlso Not content.Contains("class=""reply_container""") Then
                        content = StringHelper.GetFirstPreTagInnerText(element)
                    Else
                        xArg.ReplyMessage = StringHelper.GetReplyMessageForBubble(content)
                        content = StringHelper.GetFirstPreTagInnerHtml(element)
                    End If

                    If String.IsNullOrEmpty(content) Then
                        content = String.Empty
                    End If

                    element.SetAttribute("classname", element.GetAttribute("classname") + " select-message")
                End If

                chatForm.txtSend.Text = String.Empty
                ' The send box is cleared, then HTML is undone in steps: emoji images become
                ' symbols, line breaks become CRLF, PRE and reply wrappers are removed, the break,
                ' > and < entities are restored, and anchors are stripped.
                content = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(content))


                content = StringHelper.ReplaceVblfToVbcrlf(content)
                content = content.Replace(vbCrLf + "<DIV class=emotion>", "<DsIV class=emotion>")
                content = StringHelper.ReplacePREToEmpty(content)
                content = StringHelper.ReplaceReplyMessageToEmpty(content)
                content = StringHelper.ReplaceBRamp(content)
                content = StringHelper.ReplaceGTamp(content)
                content = StringHelper.ReplaceLTamp(content)
                content = Pathing.RemoveAnchorTag(content)

                chatForm.txtSend.AppendText(content)
                xArg.EditContent = content
                ' The original back colour is saved so the box can be restored when editing ends,
                ' and the edit-mode colour is recorded before the box is switched.
                xArg.SendBoxBackColor = chatForm.txtSend.BackColor
                xArg.SendBoxBackColorRGB = "#B6DEFF"
                chatForm.ChangeSendBoxBGForEdit(True)
                chatForm.SetSendFocus(False)
            End If

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then works out the ids of the message to remove. The full element id
    ''' (or the parent's id when the element has none) is returned in deleteID, and the part after
    ''' the first underscore in messageID, so "c_123" gives "123". Returns True whenever the user
    ''' confirms; an id with no underscore throws, and that is logged and gives False.
    ''' </summary>
    Public Function DeleteMessage(xArg As ExtendsChatArgs, chatForm As ChatMaster, activeElement As HtmlElement, ByRef messageID As String, ByRef deleteID As String, ByRef deleteInDb As Boolean) As Boolean Implements IChatView.DeleteMessage
        Try
            If activeElement Is Nothing Then Return False

            Dim className As String = activeElement.GetAttribute("classname").ToLower

            If ClassContains(className) OrElse className = "filename" OrElse className.StartsWith("emotion") OrElse (activeElement.TagName.Equals("A") AndAlso ClassContains(activeElement.Parent.Parent.GetAttribute("classname").ToLower)) Then

                If MessageBox.Show(ChangeLanguageForText("Are you sure to remove this message ?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    deleteID = activeElement.GetAttribute("id")

                    If deleteID.Equals("") Then
                        deleteID = activeElement.Parent.GetAttribute("id")
                    End If

                    messageID = deleteID.Split(CChar("_"))(1)

                    ' EditMsgID holds a full element id, so comparing it with deleteID finds out
                    ' whether the message being removed is the one being edited.
                    If xArg.EditMsgID.Equals(deleteID) Then
                        chatForm.CancelEditMessage()
                    End If

                    Dim activeEl As HtmlElement = chatForm.webChat.Document.GetElementById(deleteID)

                    If Not activeEl Is Nothing Then
                        ' The bubble is rewritten in place, and deleteInDb set, only when the
                        ' server-version check fails, server logging is off, the chat is secure or
                        ' the client is a peer client. In other cases the page is left as it is
                        ' here.
                        If Not Is_Above_1_9_40_Server() OrElse
                            Not SAVE_LOG_ON_SERVER OrElse chatForm.IsSecureChat(xArg) OrElse ExClient.Client().IsPeerClient Then
                            Dim nameHtml As String = StringHelper.GetNameHtml(activeEl.InnerHtml)
                            Dim editEmotion As String = GetBubbleBulletMessage(, "edit_bullet", , HtmlHelper.GetBulletImage(, "delete"), "edit-bubble-emotion delete-bubble-emotion")
                            Dim bubbleEmotion As String = GetBubbleBulletMessage(messageID, , , HtmlHelper.GetBulletImage(, "non-delivered"))
                            ' The name header is kept, a delete marker and a non-delivered bullet
                            ' are added, and the text is replaced with the fixed removal notice
                            ' that the menu code checks for.
                            activeEl.InnerHtml = nameHtml + editEmotion + "This message has been removed" + bubbleEmotion
                            activeEl.Style = "margin-top:4px; color: grey;font-size:8pt;font-family: segoe ui;"
                            deleteInDb = True
                        End If
                    End If

                    Return True
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' One bullet: a span with id 'b_' plus the message id inside a 'bubble-emotion' div, with the
    ''' given class, style and image. Default arguments give the id 'b_' with nothing after it.
    ''' </summary>
    Public Function GetBubbleBulletMessage(Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional bubbleParentClass As String = "") As Object Implements IChatView.GetBubbleBulletMessage
        Return String.Format("<div class='bubble-emotion {4}'><span id='b_{0}'  class='bullet {1}' style='{2}'>{3}</span></div>", messageID, bulletClass, bulletStyle, readImg, bubbleParentClass)
    End Function

    ''' <summary>
    ''' Turns the message date into its log table name and calls the string overload. The default
    ''' date gives whatever table name that helper returns for it.
    ''' </summary>
    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, Optional messageID As String = "", Optional ackImg As String = "", Optional dt As Date = #1/1/1900#, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object
        Return GetAckBubbleBulletMessage(xArg, messageID, ackImg, OMLOGDB.CTableName(dt), className, isGroupChat, displayName, ackUsers)
    End Function

    ''' <summary>
    ''' Builds the acknowledgement popover. ackUsers is a semicolon list of "name||time" pairs, and
    ''' empty items are skipped. "alice||t1;bob||t2" gives two list items and a count of 2. A pair
    ''' without "||" throws, which is logged and gives Nothing.
    ''' </summary>
    Private Function GetAckUserHtml(xArg As ExtendsChatArgs, messageID As String, displayName As String, Optional ackUsers As String = "", Optional isGroupChat As Boolean = True) As String
        Try

            Dim isMyMessage As Boolean = displayName = ExClient.Client().Displayname
            Dim result As New StringBuilder()
            Dim liResult As New StringBuilder()
            Dim users As Short
            If Not String.IsNullOrEmpty(ackUsers) Then
                Dim datas As String() = ackUsers.Split(CChar(";"))

                For Each item As String In datas
                    If Not String.IsNullOrEmpty(item) Then
                        users += 1
                        Dim detais = Split(item, "||")

                        liResult.Append("<li Class='ack-item'>")
                        liResult.AppendFormat("<span Class='ack-user'>{0}</span>", detais(0))
                        liResult.AppendFormat("<span Class='ack-Date'>{0}</span>", ToShortDateTimeFormat(ToDateTime(detais(1))))
                        liResult.Append("</li>")
                    End If
                Next
            End If

            Dim clientKey As String = String.Empty

            If xArg IsNot Nothing Then
                clientKey = xArg.Key
            End If

            ' Own messages put the popover container on the right and open the panel to the left;
            ' others are mirrored.
            result.AppendFormat("<div class='popover-container {0}' onmouseover=""javascript: showackusers('{2}','{1}', 20)"" onmouseout=""javascript: hideackusers('{1}')"">", IIf(isMyMessage, "right", ""), messageID, clientKey)
            ' No acknowledgements leaves the count blank. In private chats the count is always
            ' hidden.
            result.AppendFormat("<span class='ack-user-cnt' style='{1}'>{0}</span>", IIf(users > 0, users, ""), IIf(Not isGroupChat, "display:none", ""))
            result.AppendFormat("<div id='au_{0}' class='popover {1}' style='display: none;'>", messageID, IIf(isMyMessage, "left", "right"))
            result.Append("<div class='arrow'></div>")
            result.Append("<div class='popover-content'>")
            result.Append("<ul class='ack-list'>")
            result.Append(liResult.ToString)
            result.Append("</ul>")
            result.Append("</div>")
            result.Append("</div>")
            result.Append("</div>")

            Return result.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders the acknowledgement marker for a message. Its state is read from the class of the
    ''' given image HTML. Receivers see the title Acknowledged; an unanswered sender request says
    ''' Request Acknowledgement and in private chats drops the user list. Hover handlers and the
    ''' popover are added for groups and for sender states.
    ''' </summary>
    Public Function GetAckBubbleBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBubbleBulletMessage
        Dim ackStatus = GetClassnameFromHTML(ackImg)
        Dim ackUserHtml As String = String.Empty
        ' An unacknowledged receiver's count starts hidden. Any non-empty user list in the branch
        ' below shows it again.
        Dim hideAckUserCount As String = IIf(ackStatus = "r-inactive", "display:none", "")
        Dim setEvent As String = String.Empty
        Dim ackTitle As String = String.Empty

        If ackStatus = "r-inactive" OrElse ackStatus = "r-active" Then
            ackTitle = ChangeLanguageForText("Acknowledged")
        ElseIf ackStatus = "s-inactive" Then
            ackTitle = ChangeLanguageForText("Request Acknowledgement")

            If Not isGroupChat Then
                ackUsers = String.Empty
            End If
        End If

        If isGroupChat OrElse ackStatus = "s-inactive" OrElse ackStatus = "s-active" Then
            ackUserHtml = GetAckUserHtml(xArg, messageID, displayName, ackUsers, isGroupChat)

            If Not String.IsNullOrEmpty(ackUsers) Then
                hideAckUserCount = String.Empty
            End If

            Dim clientKey As String = String.Empty

            If xArg IsNot Nothing Then
                clientKey = xArg.Key
            End If

            setEvent = String.Format("onmouseover=""javascript: showackusers('{1}','{0}', 20)"" onmouseout=""javascript: hideackusers('{0}')""", messageID, clientKey)
        End If

        ' The span id 'a_' plus the message id lets script update the marker. The popover HTML
        ' follows right after the span.
        Return String.Format(" <span id='a_{0}' class='ack-status {3}' {6} style='{4}' title='{7}'>{1}</span>{5}", messageID, ackImg, tableName, className, hideAckUserCount, ackUserHtml, setEvent, ackTitle)
    End Function

    ''' <summary>
    ''' Acknowledge button with id 'ab_' plus the message id. A click passes chat key, message id
    ''' and log table name to the page's sendacknowledgement.
    ''' </summary>
    Public Function GetAckButton(xArg As ExtendsChatArgs, messageID As String, tableName As String) As Object Implements IChatView.GetAckButton
        Dim clientKey As String = String.Empty

        If xArg IsNot Nothing Then
            clientKey = xArg.Key
        End If

        Return String.Format("<button id='ab_{0}' class='btn btn-small btn-ack' onclick=""sendacknowledgement('{2}','{0}','{1}')"">Acknowledge</button>", messageID, tableName, clientKey)
    End Function

    Public Function GetAckBulletMessage(xArg As ExtendsChatArgs, messageID As String, ackImg As String, tableName As String, Optional className As String = "", Optional isGroupChat As Boolean = False, Optional displayName As String = "", Optional ackUsers As String = "") As Object Implements IChatView.GetAckBulletMessage
        Return String.Empty
    End Function

    'ViewLog
    Public Function GetBulletMessage(messageID As String, readImg As String, bulletClass As String, bulletStyle As String) As String Implements IChatView.GetBulletMessage

    End Function

    ''' <summary>
    ''' Own messages are right-hand bubbles, all others left-hand. The result keeps the "message "
    ''' prefix that ClassContains looks for.
    ''' </summary>
    Public Function GetMessageCSS(displayName As String) As String Implements IChatView.GetMessageCSS
        If displayName = ExClient.Client().Displayname Then
            Return "message my-message"
        Else
            Return "message other-message"
        End If
    End Function

    Public Function IsMatchCss(cssName As String) As Boolean Implements IChatView.IsMatchCss
        Try
            Return ClassContains(cssName)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Finds the newest message element. Counting divs in document order, every message ends with a
    ''' separator div, so the div two from the end is the last div inside the newest message and its
    ''' Parent is the message. File blocks end differently, so "status" steps back three and
    ''' "msg_leftgc" steps back five. A retry div is returned as found.
    ''' </summary>
    Public Function GetLastMessageElement(chatForm As ChatMaster, xArg As ExtendsChatArgs) As HtmlElement Implements IChatView.GetLastMessageElement
        Dim result As HtmlElement = Nothing

        Try
            Dim divCount = ICHAT_TABS.GetDivCount(chatForm, xArg)
            result = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, divCount - 2)
            If result Is Nothing Then Return result

            Dim className As String = result.GetAttribute("classname").ToLower

            Select Case className.ToLower
                Case "retryfile"
                    Return result
            End Select

            If className.Equals("status") Then
                result = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, divCount - 3)
            ElseIf className.Equals("msg_leftgc") Then
                result = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, divCount - 5)
            End If

            result = result.Parent
        Catch ex As Exception
            LogData(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Fixed reply colours. The theme flag doesn't change the result.
    ''' </summary>
    Public Function GetReplyMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetReplyMessageColor
        Dim result As ReplyMessageColorArguments

        Try
            result = New ReplyMessageColorArguments() With {
                .LeftColor = "#489f0c",
                .DisplayNameColor = "#666",
                .MessageColor = "#666",
                .BgColor = "#d5ebfc"
            }
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only the left bar and background are set for forwarded blocks. The other colours keep their
    ''' default values.
    ''' </summary>
    Public Function GetForwardMessageColor(Optional wantThemeColor As Boolean = True) As ReplyMessageColorArguments Implements IChatView.GetForwardMessageColor
        Dim result As ReplyMessageColorArguments

        Try
            result = New ReplyMessageColorArguments() With {
                .LeftColor = "#FFA900",
                .BgColor = "#ffffab"
            }
        Catch ex As Exception
        End Try

        Return result
    End Function

    Public Function GetWebTabCSS() As String Implements IChatView.GetWebTabCSS
        Return ICHAT_TABS.GetBubbleViewWebTabCSS()
    End Function

    ''' <summary>
    ''' Profile picture for group bubbles, wrapped in 'uphoto'. Errors are logged and give Nothing.
    ''' </summary>
    Public Function GetUserProfileHtml(U As LUser, displayName As String) As String Implements IChatView.GetUserProfileHtml
        Try
            Return String.Format("<div class='uphoto'>{0}</div>", HtmlHelper.GetUserImage(U, "middle", , displayName))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    'Helper
    Private Function GetNameHtml(displayName As String, dt As DateTime, Optional color As String = "", Optional type As String = "") As String
        Return GetNameHtml(ExClient.Client().Displayname, displayName, dt, color, type)
    End Function

    ''' <summary>
    ''' Own messages are right-aligned with the time before the name and no colour. Others show the
    ''' name first, coloured, so "#c00" becomes style='color:#c00'.
    ''' </summary>
    Private Function GetNameHtml(myName As String, displayName As String, dt As DateTime, Optional color As String = "", Optional type As String = "") As String
        Dim result As String

        If Not String.IsNullOrEmpty(color) Then
            color = String.Format("color:{0}", color)
        End If

        If IsCurrentUser(myName, displayName, type) Then
            result = "<div Class='message-data align-right'> &nbsp; <span Class='message-data-time'>" & ToFullDateTimeFormat(dt) & "</span> &nbsp; <span Class='message-data-name'>" & displayName & "</span> </div>"
        Else
            result = "<div Class='message-data'><span Class='message-data-name' style='" + color + "'>" & displayName & "</span> &nbsp; <span Class='message-data-time'>" & ToFullDateTimeFormat(dt) & "</span></div>"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Puts one bubble together. For the user's own messages, a combined edit/lock/delete bullet is
    ''' split into a read bullet and a separate marker. The star, acknowledgement marker and button
    ''' are added after the bubble. Everything is formatted into a 'c_' div followed by a separator
    ''' div, which GetLastMessageElement and the menu walks depend on.
    ''' </summary>
    Private Function GetMessageHTML(xArg As ExtendsChatArgs, displayName As String, content As String, Optional messageID As String = "", Optional bulletClass As String = "", Optional bulletStyle As String = "", Optional readImg As String = "", Optional sameUser As Boolean = False, Optional dt As DateTime = #1/1/1900#, Optional ackMessage As String = "", Optional isGroupChat As Boolean = False, Optional ackUsers As String = "", Optional isStarredMessage As Boolean = False, Optional sealedMessage As String = "", Optional textStyle As String = "", Optional fileDescription As String = "", Optional nameHtml As String = "", Optional customCss As String = "", Optional profileHtml As String = "", Optional type As String = "") As String
        Dim isMyMessage As Boolean
        Dim [myClass] As String
        Dim bulletName As String = GetClassnameFromHTML(readImg)
        Dim ackHtml As String = String.Empty
        Dim bulHtml As String
        Dim readerText As String
        Dim ackButtonHtml As String

        If IsCurrentUser(displayName, type) Then
            Dim editCss As String
            Dim readCss As String
            isMyMessage = True
            Dim temp As String = readImg
            bulletName = GetClassnameFromHTML(readImg)

            ' Splitting example: "edit-delivered" gives a delivered read bullet plus an edit
            ' marker. A bare "edit", "lock" or "delete" assumes server-delivered in groups and
            ' read in private chats. Any other class leaves readCss empty and no split happens.
            Select Case bulletName
                Case "edit-non-delivered", "lock-non-delivered"
                    readCss = "non-delivered"
                Case "edit-server-delivered", "lock-server-delivered"
                    readCss = "server-delivered"
                Case "edit-delivered", "lock-delivered"
                    readCss = "delivered"
                Case "edit", "lock", "delete"
                    If isGroupChat Then
                        readCss = "server-delivered"
                    Else
                        readCss = "read"
                    End If
            End Select

            Select Case bulletName
                Case "edit", "edit-non-delivered", "edit-server-delivered", "edit-delivered"
                    editCss = "edit"
                Case "lock", "lock-non-delivered", "lock-server-delivered", "lock-delivered"
                    editCss = "lock"
                Case "delete"
                    editCss = "delete"
            End Select

            If Not String.IsNullOrEmpty(readCss) Then
                readImg = GetBulletImage(, readCss)
                temp = GetBulletImage(, editCss)
                ' The edit marker takes over the caller's bullet class and style, which are then
                ' cleared so the main bullet renders plain.
                ackHtml = GetBubbleBulletMessage(, bulletClass, bulletStyle, temp, "edit-bubble-emotion")
                bulletClass = String.Empty
                bulletStyle = String.Empty
            End If

            [myClass] = "my-message"
        Else
            [myClass] = "other-message"
        End If

        If messageID Is Nothing Then
            messageID = String.Empty
        End If

        Dim starredHtml As String = String.Empty

        If isStarredMessage Then
            starredHtml = GetStarredMessage(messageID, IIf(isMyMessage, "starred-s", ""))
        End If

        bulHtml = GetBubbleBulletMessage(messageID, bulletClass, bulletStyle, readImg)
        readerText = String.Empty
        ackButtonHtml = String.Empty

        ' The marker uses the date overload, so the log table comes from the message date. The
        ' Acknowledge button is added only while the receiver hasn't acknowledged.
        If Not String.IsNullOrEmpty(ackMessage) Then
            readerText = GetAckBubbleBulletMessage(xArg, messageID, ackMessage, dt, IIf(isMyMessage, "ack-s-status", ""), isGroupChat, displayName, ackUsers)

            If GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                ackButtonHtml = GetAckButton(xArg, messageID, OMLOGDB.CTableName(dt))
            End If
        End If

        If Not String.IsNullOrEmpty(textStyle) Then
            textStyle = String.Format("style='{0}'", textStyle)
        End If

        ' Follow-on messages from the same sender hide the bubble arrow.
        customCss = customCss & IIf(sameUser, " hide_message_arrow ", "")

        ' Inside the div, in order: profile picture, name header, edit marker, content, bullet,
        ' file description. After it come the star, acknowledgement marker, Acknowledge button,
        ' sealed placeholder and separator. The bubble is limited to 75% width only when the
        ' button is present.
        Return String.Format("<div    id='c_{2}' class='message {0} {4}' {5} {6} {10} {13}>{16}{15}{7}{1}{3}{14}</div>{11}{8}{9}{12}<div class='sep'></div>", [myClass], content, messageID, bulHtml, customCss, GetTmArg(dt), GetUnArg(displayName), ackHtml, readerText, ackButtonHtml, IIf(String.IsNullOrEmpty(ackButtonHtml), String.Empty, "style='max-width: 75%;'"), starredHtml, sealedMessage, textStyle, GetFileDescriptionHtml(fileDescription), nameHtml, profileHtml)
    End Function

    Private Function ToTimeFormat(dt As DateTime) As String
        Return dt.ToShortTimeString
    End Function

    ''' <summary>
    ''' True only for classes starting "message " after trimming: "message my-message" matches,
    ''' while "messages" or a bare "message" don't. Errors give False.
    ''' </summary>
    Private Function ClassContains(className As String) As Boolean
        Try
            If String.IsNullOrEmpty(className) Then Return False
            Return className.Trim.StartsWith("message ")
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Emoji symbols become images and URLs become links. An empty description gives an empty
    ''' string, so no description div is added.
    ''' </summary>
    Public Function GetFileDescriptionHtml(description As String) As String Implements IChatView.GetFileDescriptionHtml
        Dim result As String = String.Empty
        Try

            If Not String.IsNullOrEmpty(description) Then
                description = ReplaceEmojiSymbolToImage(description)
                description = Pathing.ConvertUrlsToLinks(description)
                result = String.Format("<div Class='file-description'>{0}</div>", description)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Turns copied page HTML into plain text. The split marker must match the separator exactly,
    ''' in capitals with a quoted class, and with only one piece the original text is kept. Each
    ''' piece gives a PRE message, a name and a time. A piece with a name and no message carries
    ''' that name to the next message that has none.
    ''' </summary>
    Public Function FormatCopyMessage(htmlMsg As String, txtMsg As String) As String Implements IChatView.FormatCopyMessage
        Try
            Dim nodes() As String = Split(htmlMsg, "<DIV class=""sep""></DIV>")

            If nodes.Count > 1 Then
                Dim result As New StringBuilder()
                Dim msgRegex As String = "<pre([\S\s]*?)>(?<msg>([\S\s]*?))<\/pre>"
                Dim nameRegex As String = "<span\s*class=""?message-data-name""?.*?([\S\s]*?)>(?<name>([\S\s]*?))<\/span>"
                Dim timeRegex As String = "<span\s*class=""?message-data-time""?.*?([\S\s]*?)>(?<time>([\S\s]*?))<\/span>"
                Dim historyName As String
                Dim historyTime As String
                Dim currentName As String
                Dim currentTime As String
                Dim currentMessage As String

                For Each item In nodes
                    currentName = String.Empty
                    currentTime = String.Empty
                    currentMessage = String.Empty
                    currentMessage = GetRegexValue(item, msgRegex, "msg")
                    currentName = GetRegexValue(item, nameRegex, "name")
                    currentTime = GetRegexValue(item, timeRegex, "time")

                    If Not String.IsNullOrEmpty(currentMessage) Then
                        ' Message HTML is cut down to text: line endings become CRLF, links go
                        ' back to URLs, emoji and tags are removed, and the angle-bracket entities
                        ' are restored.
                        currentMessage = StringHelper.ReplaceVBCRLF(currentMessage)
                        currentMessage = currentMessage.Replace(vbLf, vbCrLf)
                        currentMessage = ReplaceLinksToUrl(currentMessage)
                        currentMessage = StringHelper.ReplaceEmojiToEmpty(currentMessage)
                        currentMessage = RegexHelper.RemoveHTMLTag(currentMessage)
                        currentMessage = StringHelper.ReplaceGTamp(currentMessage)
                        currentMessage = StringHelper.ReplaceLTamp(currentMessage)
                    End If

                    If Not String.IsNullOrEmpty(currentMessage) Then
                        If String.IsNullOrEmpty(currentName) Then
                            currentName = historyName
                            currentTime = historyTime
                        End If

                        If Not String.IsNullOrEmpty(currentName) Then
                            If result.Length > 0 Then
                                result.Append(vbCrLf)
                            End If

                            ' Each named message becomes "name  time", a CRLF, then the text.
                            ' Groups after the first are separated by a blank line.
                            result.AppendFormat("{0}  {1}", currentName, currentTime).Append(vbCrLf)
                        End If

                        result.Append(currentMessage).Append(vbCrLf)
                        historyName = String.Empty
                        historyTime = String.Empty
                    ElseIf Not String.IsNullOrEmpty(currentName) Then
                        historyName = currentName
                        historyTime = currentTime
                    End If
                Next

                If result.Length > 0 Then
                    ' Removes the final CRLF pair, so "bob  t1\r\nhi\r\n" becomes "bob  t1\r\nhi".
                    result.Remove(result.Length - 2, 2)
                    txtMsg = result.ToString
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return txtMsg
    End Function

    'Viewlog

    Public Function GetViewLogDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogDateHeaderBox
        Dim ret As String

        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                'Today
                ret = "<div class='sep'></div><div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</div><div class=""logdate""><div class=""todaylogdateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div>"
            Case 1
                'Yesterday
                ret = "<div class='sep'></div><div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</div><div class=""logdate""><div class=""logdateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div>"
            Case Else
                'Default date format
                ret = "<div class='sep'></div><div class=""logdateorange"">" + dt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</div><div class=""logdate""><div class=""logdateheader""><div class=""datebox""><span class=""datefont"">" +
                dt.ToString("dd") +
                "<br></span><span class=""monthfont"">" + dt.ToString("MMM") + "</span></div></div></div>"
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' Search results show only the date box, with no separators or full date.
    ''' </summary>
    Public Function GetViewLogSearchDateHeaderBox(dt As Date) As String Implements IChatView.GetViewLogSearchDateHeaderBox
        Dim ret As String
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                'Today
                ret = "<div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div>"
            Case 1
                'Yesterday
                ret = "<div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div>"
            Case Else
                'Default date format
                ret = "<div class=""datebox""><span class=""datefont"">" +
               dt.ToString("dd", System.Globalization.CultureInfo.InvariantCulture) +
               "<br></span><span class=""monthfont"">" + dt.ToString("MMM", System.Globalization.CultureInfo.InvariantCulture) + "</span></div>"
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' Log-viewer version of GetFileLogHtml. It has no offline lookup and no live transfer windows,
    ''' so "pending" is shown as Failed. Every click opens the local file, and downloads go through
    ''' ViewLogDownloadFile. Errors are logged and give Nothing.
    ''' </summary>
    Public Function GetViewFileLogHtml(chatKey As String, createdTime As DateTime, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "") As String Implements IChatView.GetViewFileLogHtml
        Dim sb As New StringBuilder
        EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
        Dim fileEx As String
        Dim fileExName As String
        Dim imagemode As Boolean = ImageHandler.IsValidImageExtension(filepath)
        Dim audiomode As Boolean
        Dim maxWidth As Integer = 200
        Dim maxHeight As Integer = 200
        Dim calculatingWords As String
        ' fileUri starts empty, so the apostrophe check below runs even when no path exists.
        ' jsfileuri stays Nothing in that case.
        Dim fileUri As String = String.Empty
        Dim jsfileuri As String
        Dim fileLog As Boolean = True
        Dim size As SizeF
        fileExName = IO.Path.GetFileName(filename)
        Dim resultwidth As Integer
        Dim isFileDownloading As Boolean = Not String.IsNullOrEmpty(fileID)
        Dim filesmx As Short = 0
        Try

            If Not imagemode Then
                audiomode = ImageHandler.IsAudioFile(filepath)
            End If

            ' With no path, the bare name stands in for the icon lookup and the existence check.
            If String.IsNullOrEmpty(filepath) Then
                filepath = filename
            Else
                fileUri = New Uri(filepath).AbsoluteUri
                jsfileuri = New Uri(filepath, True).AbsoluteUri
            End If

            size = GetTextSize(fileExName)
            If fileUri.Contains("'") OrElse fileUri.Contains("%E2%80%99") OrElse fileUri.Contains("’") Then
                jsfileuri = ConvertCharacterToHTML(jsfileuri)
                fileUri = fileUri.Replace("'", "\'")
                fileUri = fileUri.Replace("’", "&#8217;")
                fileUri = fileUri.Replace("%E2%80%99", "&#8217;")
            End If


            If imagemode Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(imageWidth, imageHeight, maxWidth, maxHeight)
                Else
                    ImageHelper.GetAvgSize(filepath, maxWidth, maxHeight)
                End If
            End If

            fileEx = ImageHandler.GetExtensionImgString(filepath)
            calculatingWords = IO.Path.GetFileName(fileEx)

            If Not IO.File.Exists(filepath) Then
                imagemode = False
                fileLog = False
                audiomode = False
            End If

            filemode = filemode.ToLower

            ' The user's own received files render as sent, but the stored fileType isn't changed
            ' here.
            If fromname = ExClient.Client().Displayname AndAlso filemode = "file received" Then filemode = "file sent"

            Select Case filemode
                Case "file sent", "offline"
                    sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                    If imagemode Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & jsfileuri & """ onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" alt=""" & fileExName & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                    ElseIf audiomode Then
                        sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(jsfileuri))
                        sb.Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & fileEx & """ alt=""" & fileExName & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                    End If

                    If imagemode OrElse audiomode Then

                        If audiomode Then
                            maxWidth += 60
                        End If

                        If isFileDownloading Then
                            filesmx += 25
                        End If

                        resultwidth = size.Width + 5 + filesmx
                        sb.AppendFormat("<div class='s_file_block_size' style='width:{0}px;height:{1}px;left:-{2}px'>", resultwidth, size.Height, resultwidth + 35)
                    End If
                    Dim displayFilenameStyle As String = IIf(imagemode OrElse audiomode, "display:none;", "")
                    sb.AppendFormat("<div class='filename' style='{0}'>", displayFilenameStyle).Append(fileExName).Append(vbCrLf)
                    sb.Append("</div>").Append(vbCrLf)
                    If imagemode OrElse audiomode Then
                        sb.Append("</div>")
                    End If

                    If Not fileLog AndAlso SAVE_FILE_ON_SERVER Then
                        sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        sb.Append("<div class='status'></div>")
                        sb.Append("</div>").Append(vbCrLf)
                    End If
                    sb.Append("</div>")
                Case "cancelled received", "cancelled sent", "timeout", "failed", "nodevices", "pending"
                    sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                    If imagemode Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & jsfileuri & """ onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" alt=""" & fileExName & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & fileEx & """ alt=""" & fileExName & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                    End If
                    Dim actStatus As String

                    Select Case filemode
                        Case "timeout"
                            actStatus = "Timeout"
                        Case "nodevices"
                            actStatus = "No Device Found"
                        Case "failed", "pending"
                            actStatus = "Failed"
                        Case Else
                            actStatus = "Cancelled"
                    End Select

                    sb.Append("<div class='filename'>")
                    sb.Append(fileExName)
                    sb.AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(actStatus))
                    sb.Append("</div>").Append(vbCrLf)

                    ' Only receiver-side entries ("R") offer a download from the server on
                    ' failure.
                    If fileType = "R" Then
                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                        sb.Append("</div>").Append(vbCrLf)
                    End If

                    sb.Append("</div>")

                Case "file received"
                    sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                    If imagemode Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & jsfileuri & """ onerror=""javascript:errorimage(this, '" & calculatingWords & "')"" alt=""" & fileExName & """ width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" />").Append("</div>")
                    ElseIf audiomode Then
                        sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(jsfileuri))
                        sb.Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & fileEx & """ alt=""" & fileExName & """ onclick=""window.external.OpenReceivedFile('" & fileUri & "')"" /></div>")
                    End If

                    Dim _str As String = String.Empty

                    If imagemode OrElse audiomode Then

                        filesmx = 0
                        ' Short audio players get 70px more room. With maxWidth 200, the width is
                        ' GetMaxSize(200, name width) + 25 + 70.
                        If audiomode AndAlso maxWidth < 270 Then filesmx = 70
                        resultwidth = GetMaxSize(maxWidth, size.Width) + 25 + filesmx
                        ' Only the second assignment takes effect, so the block gets a width with
                        ' no left offset.
                        _str = String.Format(" style='width:{0}px;left:-{0}px' ", resultwidth)
                        _str = String.Format(" style='width:{0}px;' ", resultwidth)
                    End If

                    sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(imagemode Or audiomode, "r_file_block_size", ""), _str)
                    sb.AppendFormat("<div class='filename' style='{0}'>", IIf(imagemode OrElse audiomode, "display:none;", "")).Append(fileExName).Append("</div><br />")

                    If fileLog Then
                        sb.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(imagemode OrElse audiomode, "", "display:block;"), GetOpenFileLeftTopStyle(maxWidth, maxHeight), IIf(audiomode, "audio-open", "")).Append(vbCrLf)
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Open")).Append("</span>").Append(vbCrLf)
                        sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileUri & "')"">").Append(ChangeLanguageForText("Open Folder")).Append("</span>").Append(vbCrLf)
                        sb.Append("<span class='fsep'>.</span>").Append(vbCrLf)
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileUri & "')"">").Append(ChangeLanguageForText("Move")).Append("</span>").Append(vbCrLf)
                        sb.Append("</div>").Append(vbCrLf)
                    Else
                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & ToStandardDateString(createdTime) & "', '" & filehash & "', '" & StringHelper.EscapeSingleQuotes(filename) & "', '" & StringHelper.EscapeSingleQuotes(fromname) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        sb.Append("<div class='status'></div>")
                        sb.Append("</div>").Append(vbCrLf)
                    End If
                    sb.Append("</div>")
                    sb.Append("</div>")
            End Select

            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The label depends on direction: "R" reads From, anything else To. The icon is written from
    ''' resources, and the time is shown in short form.
    ''' </summary>
    Public Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As DateTime, type As String) As String Implements IChatView.GetViewLogAnnouncementDisplayname
        Dim action As String

        If type.Equals("R") Then
            action = "   Announcement From: "
        Else
            action = "   Announcement To: "
        End If

        Return "<div id=""" & bgID & """ class='" & bgColor & "'><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png", , "bottom") & action & fromName & "</span> <span class=""msg_timeannounce"">" & dt.ToShortTimeString & "</span></div><br />"
    End Function

    ''' <summary>
    ''' A CC line is added only when CC names are given. Type "R" reads From, otherwise To.
    ''' </summary>
    Public Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As DateTime, Optional ccName As String = "", Optional type As String = "") As String Implements IChatView.GetViewLogMailDisplayname
        Dim action As String

        If type = "R" Then
            action = "   Mail From: "
        Else
            action = "   Mail To: "
        End If

        Return "<div id=""" & bgID & """><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", , "bottom") & action & fromName & "</span> <span class=""msg_timeannounce"">" & dt.ToShortTimeString & "</span>" & IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">   Mail CC: " & ccName & "</div>", "") & "</div><br />"
    End Function

    ''' <summary>
    ''' The user is looked up by id, and their name fills in a blank display name. The picture comes
    ''' from the same helper as group bubbles.
    ''' </summary>
    Public Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String Implements IChatView.GetViewlogDisplaynameHTML
        Dim U As LUser = UserCollection.GetUser(userID)

        If String.IsNullOrEmpty(displayName) AndAlso U IsNot Nothing Then
            displayName = U.Name
        End If

        Return "<br /><div id=""" & bgID & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(U, "middle", , displayName) & "   " & displayName & "</div></div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Attachments, when present, come first in their own div. It shares the block's id, so the
    ''' page sees two elements with the same id.
    ''' </summary>
    Public Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogAnnouncement
        Return IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched""> Files Attached : " & attachedFiles & "</div>", "") & "<div id=""" & bgID & """><span draggable=""false"" class=""msg_body"" >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogMail
        Return "<div id=""" + bgID + """><div id=""" + bgID + """ draggable=""false"" class=""msg_body""> Subject : " + subject + "</div><br />" & IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ class=""msg_body""> Files Attached: " & attachedFiles & "</div><br />", "") & "<span draggable=""false""  class=""msg_body"" >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogVoice(bgID As String, content As String, dt As DateTime) As String Implements IChatView.GetViewLogVoice
        Return "<div id=""" + bgID + """ class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(dt) & "</div></div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' Log message inside an outer div with the given id. With no chat arguments, acknowledgement
    ''' handlers get an empty chat key. The bullet class is "bullet" joined to the edit and file
    ''' parts with no space added, so those parts must start with one, as in " edit_bullet".
    ''' </summary>
    Public Function GetViewLogMessage(bgID As String, sameUser As Boolean, fromName As String, dt As DateTime, fileSep As String, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional userColor As String = "", Optional type As String = "") As String Implements IChatView.GetViewLogMessage
        Dim nameHtml As String = String.Empty

        Dim sb As String = "<div id='" + bgID + "'>"

        If Not sameUser Then
            nameHtml = GetNameHtml(fromName, dt, userColor, type)
        End If

        sb += GetMessageHTML(Nothing, fromName, replyMessage + content + forwardMessage, messageID, "bullet" + editbullet + fileBullet, , readImg, sameUser, dt, , False, , isstarredmsg, , , fileDescription, nameHtml, , , type)

        Return sb + "</div>"
    End Function

    Public Function GetViewlogGroupchatDisplayname(bgID As String, logo As String, users As String) As String Implements IChatView.GetViewlogGroupchatDisplayname
        Return "<div id=""" + bgID + """><div  class=""logfromName"">" + logo + "   " + users + "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(bgID As String, content As String, fromName As String, dt As DateTime) As String Implements IChatView.GetViewlogGroupchatRightSideMessage
        Return BrowserHelper.GetRightSideHtml(content, IsTaskMsg(content), dt, fromName, bgID)

    End Function

    ''' <summary>
    ''' Group log message: the name colour comes from the passed table keyed by sender, and the
    ''' message is always treated as a group one.
    ''' </summary>
    Public Function GetViewLogGroupchatMessage(bgID As String, sameUser As Boolean, fromname As String, dt As DateTime, Gcolor As System.Collections.Hashtable, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "") As String Implements IChatView.GetViewLogGroupchatMessage
        Dim nameHtml As String = String.Empty

        Dim sb As String = "<div id='" + bgID + "'>"

        If Not sameUser Then
            nameHtml = GetNameHtml(fromname, dt, Gcolor(fromname))
        End If

        sb += GetMessageHTML(Nothing, fromname, replyMessage + content + forwardMessage, messageID, "bullet" + editbullet + fileBullet, , readImg, sameUser, dt, , True, , isstarredmsg, , , fileDescription, nameHtml)

        Return sb + "</div>"
    End Function

    ''' <summary>
    ''' Inline style for a removed message. DeleteMessage writes its own very similar style when it
    ''' rewrites a bubble in place.
    ''' </summary>
    Public Function GetDeleteMessageInlineStyle() As String Implements IChatView.GetDeleteMessageInlineStyle
        Return "margin-top:3px; color: grey;font-size:8pt;font-family: segoe ui;"
    End Function

    ''' <summary>
    ''' GetStyles and GetViewlogStyles take their theme rules from the bubble CSS helper, not from
    ''' this method.
    ''' </summary>
    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        Return String.Empty
    End Function
End Class
