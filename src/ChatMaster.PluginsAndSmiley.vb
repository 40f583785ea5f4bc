' Handles the chat window's plugin panel, the tab context-menu close actions, drops onto the send
' box, the send box placeholder text, jumping to a message, and theme colouring. A drop goes
' through txtSend_DragDrop, which picks one branch by data format. Several files or mail
' attachments are sent at once through SendDropFile. A single file, or an image taken from dropped
' HTML, is first staged in the reply panel by WaitFileWithCaptionAndSend. Shared state is kept in
' module-level values such as CLOSECHAT_KEY, FILEDRAG_PATH, MSGDRAG and FILE_BLOCK. The send box
' Tag value "W" marks that the placeholder is showing, and picReplyMsgArrow.Tag carries
' "messageID|chatKey" from ShowReplyArrow to the arrow's click handler.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports OM.Common
Imports OM.DragDrop

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Field"

#End Region

#Region "Plugin"

    ''' <summary>
    ''' The container is shown, added and sized only on first use. Each later call clears it and
    ''' hosts the form returned by BrowserHelper, so at most one plugin form sits in the panel. When
    ''' isBlink is True, the title bar count update and the activation event are skipped.
    ''' </summary>
    Public Sub ShowPlugin(xArg As ExtendsChatArgs, Optional isBlink As Boolean = False)
        Try
            If Not pnlPluginContainer.Visible Then
                ShowPluginContainer(True)
                Controls.Add(pnlPluginContainer)
                pnlPluginContainer.BringToFront()
                ResizePluginContainer(True)
            End If

            ClearPluginContainer()

            Dim pluginForm As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)

            If pluginForm Is Nothing Then Exit Sub

            ' WinForms refuses to add a Form with TopLevel set to True into another control's
            ' Controls collection, so the form is made a child first.
            If pluginForm.TopLevel Then
                pluginForm.TopLevel = False
            End If

            pnlPluginContainer.Controls.Add(pluginForm)

            If Not isBlink Then
                ' If the user is counted in the title bar list, that entry is replaced and the
                ' taskbar title is refreshed before the plugin is told it is active.
                If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                    TitlebarChatCount.ReplaceUser(xArg.Key)
                    frmMain.ChangeTitleInTaskBar(True)
                End If

                pluginForm.RaiseActivePluginForm(xArg.Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes and disposes the plugin form that BrowserHelper returns for this chat; nothing
    ''' happens when there is none.
    ''' </summary>
    Private Sub ClosePlugin(xArg As ExtendsChatArgs)
        Try
            Dim pluginForm As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If pluginForm IsNot Nothing Then
                pluginForm.Close()
                pluginForm.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "JITSI"

    Public Sub ShowJitsi()

    End Sub

#End Region

#Region "Smiley"

    ''' <summary>
    ''' Bound to MouseDown, so the smiley picker opens on press rather than on a full click.
    ''' </summary>
    Private Sub picSmiley_MouseClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles picSmiley.MouseDown
        ShowSmiley()
    End Sub

#End Region

#Region "Close Tab"

    ''' <summary>
    ''' CLOSECHAT_KEY names the tab the menu targets; it is reset after closing so a later menu
    ''' action cannot reuse a stale key.
    ''' </summary>
    Private Sub mnuCloseTab_Click(sender As System.Object, e As System.EventArgs) Handles mnuCloseTab.Click
        Try

            Dim xArg = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
            CloseChat(xArg, False)
            CLOSECHAT_KEY = String.Empty

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes every chat from GetChats whose key differs from CLOSECHAT_KEY, then resets the key.
    ''' </summary>
    Private Sub mnuCloseOtherTab_Click(sender As System.Object, e As System.EventArgs) Handles mnuCloseOtherTab.Click
        Try
            Dim chats As BrowserChat() = BrowserChatCollection.GetChats()
            For Each i As BrowserChat In chats
                If Not i.Key = CLOSECHAT_KEY Then
                    Dim xArg = ICHAT_TABS.GetExtendsArg(i.Key)
                    CloseChat(xArg, False)
                End If
            Next
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "DragDrop File"

    ''' <summary>
    ''' FILE_BLOCK stops the whole batch. Each folder is skipped with its own message box, and each
    ''' file is sent individually with an empty second argument.
    ''' </summary>
    Private Sub SendDropFiles(theFiles() As String)
        Try
            If FILE_BLOCK Then Exit Sub
            For Each fileName As String In theFiles
                If Directory.Exists(fileName) Then
                    MessageBox.Show(ChangeLanguageForText("Folders not able to send"), PRODUCT_NAME)
                    Continue For
                End If
                SendDropFile(fileName, "")
            Next
        Catch ex As Exception
            LogData("SendDropFiles", ex)
        End Try
    End Sub


    Private Sub SendOutlookFile(e As DragEventArgs)
        Try

            ' Reads the shell's virtual-file formats: FileGroupDescriptorW gives the names and
            ' FileContents gives the matching streams, paired by index.
            Dim dataObject = New OutlookDataObject(e.Data)
            If dataObject Is Nothing Then Exit Sub

            Dim filenames As String() = dataObject.GetData("FileGroupDescriptorW")
            Dim filestreams As MemoryStream() = dataObject.GetData("FileContents")

            Dim ndx As Integer = 0
            Dim fn As String = ""
            While ndx < filenames.Length
                fn = filenames(ndx)
                Dim ms As MemoryStream = filestreams(ndx)

                ' Rejects names that resolve outside TEMP_PATH, such as one containing "..". The
                ' index must advance before Continue, or the loop would test the same entry
                ' forever.
                If Not IsPathInsideFolder(Modcommon.TEMP_PATH & "\", Modcommon.TEMP_PATH & "\" & fn) Then
                    ndx += 1
                    Continue While
                End If

                ' File.Create overwrites a file of the same name already in the temp folder.
                Dim fs As FileStream = File.Create(Modcommon.TEMP_PATH & "\" & fn)
                ms.WriteTo(fs)
                fs.Close()
                ndx += 1

                If Not fn.Equals("") Then
                    SendDropFile(Modcommon.TEMP_PATH & "\" & fn, "")
                End If
            End While

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before comparing. A
    ''' trailing separator stops "C:\T2\a" from matching base "C:\T". The strict length test rejects
    ''' the base folder itself. Example with base "C:\T\": "C:\T\a.txt" returns True;
    ''' "C:\T\..\a.txt" becomes "C:\a.txt" and returns False. The comparison ignores case.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(baseFolder As String, candidate As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(candidate)
        Return fullPath.Length > basePath.Length AndAlso fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Branches are tried in order: a file list, an HTML fragment, plain text in popup view with a
    ''' remembered FILEDRAG_PATH, plain text while MSGDRAG is set, and anything else as mail
    ''' attachments.
    ''' </summary>
    Private Sub txtSend_DragDrop(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragDrop
        Try
            ClearAutoSwitchNewTabKey()

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                If FILE_BLOCK Then Exit Sub
                Dim f() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                DisableDragControls(xArg, True)

                ' Several files are sent straight away. A single file is only staged in the reply
                ' panel, and a single folder is refused.
                If f.Count > 1 Then
                    SendDropFiles(f)
                Else
                    Dim fullName As String = f(0)
                    If Directory.Exists(fullName) Then
                        MessageBox.Show(ChangeLanguageForText("Folders not able to send"), PRODUCT_NAME)
                        Exit Sub
                    End If
                    WaitFileWithCaptionAndSend(fullName)
                    ' Synthesizes a left button down and up, passing the drop's X and Y.
                    mouse_event(MOUSEEVENTF_LEFTDOWN Or MOUSEEVENTF_LEFTUP, e.X, e.Y, 0, 0)
                    Exit Sub
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                Dim html As String = e.Data.GetData(DataFormats.Html, True)
                ' The HTML clipboard format puts a text header before the markup, so parsing
                ' starts at "<html>". A tag at index 0, or no tag at all, leaves the branch doing
                ' nothing.
                Dim pos As Integer = html.ToString.IndexOf("<html>", System.StringComparison.InvariantCultureIgnoreCase)
                If pos > 0 Then
                    Dim sHead As String = html.ToString.Substring(pos)
                    ' The extracted file path is kept in FILEDRAG_PATH, which the popup-view plain
                    ' text branch below reads on a later drop.
                    FILEDRAG_PATH = DD_GetHtmlImages(sHead)
                    If (Not FILEDRAG_PATH.Equals("")) Then
                        WaitFileWithCaptionAndSend(FILEDRAG_PATH)
                    End If
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) AndAlso _
               (WINDOW_VIEW = WindowViewType.Popup) AndAlso _
               (Not FILEDRAG_PATH.Equals("")) Then
                ' In popup view, a plain text drop sends the remembered file directly, without
                ' staging it.
                Dim fullName As String() = {FILEDRAG_PATH}
                SendDropFiles(fullName)
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) AndAlso Not MSGDRAG.Equals("") Then
                Me.ReplyMessage()
            Else
                SendOutlookFile(e)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the upper-cased first five characters of the base64 text against known prefixes; any
    ''' other prefix gives "jpg". Example: "iVBORw0..." becomes "IVBOR", giving "png". Input shorter
    ''' than five characters throws in Substring, and the error is logged. The parameter is Object,
    ''' so Substring is late-bound.
    ''' </summary>
    Public Function GetFileExtension(base64String As Object) As String
        Try
            Select Case base64String.Substring(0, 5).ToUpper()
                Case "IVBOR"
                    Return "png"
                Case "/9J/4"
                    Return "jpg"
                Case "AAAAF"
                    Return "mp4"
                Case "JVBER"
                    Return "pdf"
                Case "AAABA"
                    Return "ico"
                Case "UMFYI"
                    Return "rar"
                Case "E1XYD"
                    Return "rtf"
                Case "U1PKC"
                    Return "txt"
                Case "MQOWM", "77U/M"
                    Return "srt"
                Case Else
                    Return "jpg"
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses a 30 second request timeout and short service point lease and idle times. The response
    ''' is copied fully into a MemoryStream that is not disposed, because an Image made by
    ''' Image.FromStream needs its stream to stay open for the image's lifetime. Any failure is
    ''' logged and Nothing is returned.
    ''' </summary>
    Public Function DownloadImage(imageUrl As String) As Image
        Dim img As Image = Nothing
        Try
            Dim req As HttpWebRequest = WebRequest.Create(imageUrl)
            req.AllowWriteStreamBuffering = True
            req.Timeout = 30000
            req.ServicePoint.ConnectionLeaseTimeout = 5000
            req.ServicePoint.MaxIdleTime = 5000
            Using resp As WebResponse = req.GetResponse()
                Using respStream As Stream = resp.GetResponseStream()
                    Dim ms As New MemoryStream()
                    respStream.CopyTo(ms)
                    ms.Position = 0
                    img = Image.FromStream(ms)
                End Using
            End Using
            ' Closes the pooled connections for this request's group once the image has been read.
            req.ServicePoint.CloseConnectionGroup(req.ConnectionGroupName)
            req = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
        DownloadImage = img
    End Function

    ''' <summary>
    ''' Takes only the first src="..." value in the HTML. If the page contains any URL match and
    ''' that value has no comma, it is downloaded and saved under a unique name with the detected
    ''' image format. Otherwise it is handled as a data URI: the base64 part is decoded and written
    ''' with a sniffed extension. Returns the temp file path, or "" on failure.
    ''' </summary>
    Public Function DD_GetHtmlImages(HtmlSource As String) As String
        Try
            Dim linkregex As String = "((www\.|(http|https|ftp|news|file)+\:\/\/)[&#95;.a-z0-9-_]+[\.a-z0-9\/&#95;:_@=.+?,##!%&~-]*[^.|\'|\""|\# |!|\(|?|,| |>|<|;|\)|\n|\r|\r\n|\s]*)"
            Dim mcLink As MatchCollection = Regex.Matches(HtmlSource, linkregex)
            Dim mcImg As MatchCollection = Regex.Matches(HtmlSource, "src=""(?<img>.*?)""")
            Dim data As String
            Dim extension As String
            Dim bytes As Byte()
            If mcImg.Count > 0 Then
                data = mcImg(0).Groups("img").Value

                ' A comma marks a data URI (scheme, then ",", then payload); a plain link has
                ' none.
                If mcLink.Count > 0 AndAlso (Not data.Contains(",")) Then
                    Dim img As Image = DownloadImage(data)
                    If img Is Nothing Then Return ""

                    Dim imgFormat As String = GetImageFormat(img)
                    Dim imageFile As String = Path.Combine(TEMP_PATH, String.Format("{0}.{1}", Func.GetUniqueAlphaNumericID, imgFormat))
                    img.Save(imageFile)
                    Return imageFile
                End If

                ' Keeps the text after the first comma. Example: "data:image/png;base64,iVBOR..."
                ' becomes "iVBOR...", which GetFileExtension maps to png.
                data = data.Split(",")(1)
                extension = GetFileExtension(data)
            End If
            ' When no src attribute was found, data is Nothing here, the decode throws, and the
            ' method returns "".
            bytes = Convert.FromBase64String(data)
            Dim filePath As String = Path.Combine(TEMP_PATH, String.Format("{0}.{1}", Func.GetUniqueAlphaNumericID, extension))
            IO.File.WriteAllBytes(filePath, bytes)
            Return filePath
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Stages the file instead of sending it. It is shown in the reply panel with message id "3",
    ''' the panel gets focus, the placeholder is restored if the box is empty, and the same reply
    ''' fields are written to the current tab's ExtendsChatArgs with isFiledrop set.
    ''' </summary>
    Private Sub WaitFileWithCaptionAndSend(fullName As String)
        Try

            ShowReplyMessage("3", ExClient.Client().Displayname, fullName, Now, True, False, "", "")
            _replyControl.Focus()
            SetWaterMarkText()

            Dim xArg = GetExtendsArg()
            With xArg
                .replymessageID = "3"
                .replydisplayName = ExClient.Client().Displayname
                .replymessageDate = Now
                .replyisFile = True
                .isFiledrop = True
                .isreply = True
                .replycontent = fullName
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSend_DragOver(sender As System.Object, e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragOver
        Try
            ClearAutoSwitchNewTabKey()
            ' Every drag is accepted as Copy; filtering by data type happens only in DragDrop.
            e.Effect = DragDropEffects.Copy
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Text box"

    ''' <summary>
    ''' Acts only on an empty box. It shows the placeholder in gray and sets Tag to "W", which the
    ''' other send box handlers check before touching the text.
    ''' </summary>
    Private Sub SetWaterMarkText()
        Try
            If String.IsNullOrEmpty(txtSend.Text) Then
                txtSend.Text = _waterMarkText
                txtSend.ForeColor = Color.Gray
                txtSend.Tag = "W"
                SetSendFocus(False)
                txtSend.SelectionLength = 0
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the normal colour and clears the text only when it exactly equals the placeholder.
    ''' Tag is reset in every case.
    ''' </summary>
    Private Sub ClearWaterText()
        Try
            SetSendBoxForeColor()
            If txtSend.TextLength > 0 AndAlso txtSend.Text = _waterMarkText Then
                txtSend.Text = String.Empty
            End If
            txtSend.Tag = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles typing while the placeholder is showing. The caret sits at 0, so typing "h" before
    ''' placeholder P gives "h" followed by P. Replace strips P, leaving "h", and the caret moves to
    ''' the end.
    ''' </summary>
    Private Sub ClearWaterMarkText()
        Try
            If txtSend.Tag = "W" AndAlso txtSend.TextLength > 0 AndAlso txtSend.Text <> _waterMarkText Then
                txtSend.Text = txtSend.Text.Replace(_waterMarkText, "")
                txtSend.SelectionStart = txtSend.Text.Length
                SetSendBoxForeColor()
                txtSend.Tag = String.Empty
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSend_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtSend.MouseMove
        ' While sendmousedown is set and the placeholder is showing, a left-button drag keeps the
        ' selection collapsed at 0, so the placeholder cannot be selected.
        If sendmousedown AndAlso txtSend.Tag = "W" AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            txtSend.Select(0, 0)
        End If
    End Sub

    Private Sub txtSend_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtSend.MouseUp
        sendmousedown = False
    End Sub
#End Region

#Region "Focus To Message"

    ''' <summary>
    ''' Shows the jump arrow unless the view is at the bottom. Example: scrollHeight 1000 and
    ''' clientHeight 400 put the bottom at scrollTop 600, so a scrollTop of 200 shows the arrow. The
    ''' Tag stores "messageID|chatKey" for the click handler.
    ''' </summary>
    Public Sub ShowReplyArrow(messageID As String, chatKey As String)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Exit Sub

            Dim scrollRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
            Dim clientRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
            Dim scrollTop As Integer = scrollRect.Top
            Dim scrollHeight As Integer = scrollRect.Height
            Dim clientHeight As Integer = clientRect.Height

            If webChat.Document IsNot Nothing Then
                If scrollTop <> scrollHeight - clientHeight OrElse scrollTop = scrollHeight - webChat.Height OrElse scrollHeight - clientHeight < 0 Then
                    xArg.IsReplyMsgArrow = True
                    picReplyMsgArrow.Visible = True
                    picReplyMsgArrow.Tag = messageID & "|" & chatKey
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The times argument counts attempts. Below 6, history is reloaded (room logs, or smooth logs
    ''' when not all history is shown), and the page script scrolltoelement receives the id, key and
    ''' count. When no scroll is issued, the message is instead marked viewed in the database, and
    ''' its acknowledgement is updated in each of the last two monthly tables.
    ''' </summary>
    Public Sub FocusToMessage(messageID As String, chatKey As String, times As Short)
        Dim xArg As ExtendsChatArgs
        Dim isScrolled As Boolean
        Dim tables As List(Of OM.OMDB.DTO.TableLog)
        Try
            xArg = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Exit Sub

            If times < 6 Then
                If xArg.IsChatRoom Then
                    LoadChatRoomHistoryLogs(xArg, False)
                    webChat.Document.InvokeScript("scrolltoelement", New String() {messageID, chatKey, CStr(times)})
                    isScrolled = True
                ElseIf xArg.ChatHistoryType <> Modcommon.ChatHistoryType.All Then
                    LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, False, False)
                    webChat.Document.InvokeScript("scrolltoelement", New String() {messageID, chatKey, CStr(times)})
                    isScrolled = True
                End If
            End If

            If Not isScrolled Then
                ' Page element ids carry a "c_" prefix that the database ids do not have.
                messageID = messageID.Replace("c_", "")
                If xArg.IsGroupChat Then
                    OMLOGDB.UpdateGroupChatViewedAcknowledgeMessage(chatKey, messageID)
                Else
                    OMLOGDB.UpdateViewedAcknowledgeMessage(UserID(chatKey), messageID)
                End If

                tables = OMLOGDB.GetLastTwoMonthTables()
                If tables IsNot Nothing Then
                    For Each table As OM.OMDB.DTO.TableLog In tables
                        MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, messageID, table.MonthTableName, True)
                    Next
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function CheckMessageExistsInWebbrowser(messageID As String) As Boolean
        Try
            ' Page elements use the id "c_" plus the message id; any exception, such as a missing
            ' document, yields False.
            If webChat.Document.GetElementById(String.Format("c_{0}", messageID)) IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub mnuOpenFileFolder_Click(sender As System.Object, e As System.EventArgs) Handles mnuOpenFileFolder.Click
        Try
            Dim selectArg As SelectMessageArg = GetSelectMessageDetails()
            ' Both menu actions act only on a valid selected message that is a file.
            If selectArg Is Nothing OrElse Not selectArg.IsValid OrElse Not selectArg.IsFile Then Exit Sub

            HtmlHelper.OpenFile(selectArg.Content, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuMoveFile_Click(sender As System.Object, e As System.EventArgs) Handles mnuMoveFile.Click
        Try
            Dim selectArg As SelectMessageArg = GetSelectMessageDetails()
            If selectArg Is Nothing OrElse Not selectArg.IsValid OrElse Not selectArg.IsFile Then Exit Sub

            HtmlHelper.MoveFile(selectArg.Content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DisplayIE9AlertMessage()
        Try
            If IE_VERSION >= 9 Then Exit Sub

            If WINDOW_VIEW = WindowViewType.Tabbed Then
                Dim ie9Notification As New MessageNotification("For Tab View Internet Explorer 9+ is required. Switching to Pop-up View.", "", ALERTCOUNT, Nothing, Nothing, False, False, False, False, "", "", False, "", "", False)
                ie9Notification.Notify(True)

                ToDoIntervalTask.Add("SwitchWindowView", AddressOf SwitchToPopupView, 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SwitchToPopupView()
        Try
            ' Saves "Popup" as the display option through frmUsers.
            frmUsers.SaveDisplayOptions("Popup", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Arrow"

    Private Sub picReplyMsgArrow_Click(sender As System.Object, e As System.EventArgs) Handles picReplyMsgArrow.Click
        Try
            picReplyMsgArrow.Visible = False
            GetXArg().IsReplyMsgArrow = False
            ' Splits the Tag stored by ShowReplyArrow. A Tag without "|" makes values(1) throw,
            ' and the error is logged. The id gets back its "c_" prefix, and the attempt count
            ' starts at 0.
            Dim values As String() = Split(CStr(picReplyMsgArrow.Tag), "|")
            webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", values(0)), values(1), CStr(0)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picArrowBlink_Click(sender As System.Object, e As System.EventArgs) Handles picArrowBlink.Click
        Try
            picArrowBlink.Visible = False
            ' Hides the arrow, scrolls the current chat to the bottom, then returns focus to the
            ' send box.
            ScrollToBottom(GetExtendsArg(), False)
            SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Theme"

    Private Sub OnThemeChange()
        Try

            ' A disposed form only unhooks its handlers, since touching its controls would throw.
            If Me.IsDisposed Then
                RemoveControlsHandler(Nothing)
                Exit Sub
            End If

            SetThemeImage()
            SetBgColor()
            AppendStyleSheet()

            If _replyControl IsNot Nothing Then
                ' IIf evaluates both colour calls before choosing between them.
                _replyControl.SetColor(IIf(_replyControl.IsForwardMessage, ICHAT_DESIGN.GetForwardMessageColor(True), ICHAT_DESIGN.GetReplyMessageColor(True)))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetThemeImage()
        Try
            Dim imageName As String = String.Empty
            Dim bodyClass As String = String.Empty

            ' A custom template file takes priority over the dark theme. With neither, both the
            ' body class and the image are sent empty, which clears them in the page.
            If (Not String.IsNullOrEmpty(Template.TEMPLATE_FILE_NAME)) Then
                imageName = ToAbsPath(Path.Combine(THEME_PATH, Template.TEMPLATE_FILE_NAME))
                bodyClass = "custom-theme"
            Else
                If (Template.IS_DARK_THEME) Then
                    bodyClass = "dark-theme"
                End If
            End If

            webChat.Document.InvokeScript("setbodyclassname", New String() {bodyClass})
            webChat.Document.InvokeScript("setthemeimage", New String() {imageName})

            ' The same embedded load icon is applied to both the "load" and "top_load" elements.
            Dim loadIconPath As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            webChat.Document.InvokeScript("changeloadicon", New String() {"load", loadIconPath})
            webChat.Document.InvokeScript("changeloadicon", New String() {"top_load", loadIconPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetSendBoxColor()
        ' SuspendLayout and ResumeLayout sit outside the Try, so layout resumes even when an
        ' exception is caught.
        SuspendLayout()
        Try
            pnlSendContainer.BackColor = Template.CHAT_SENDBOX_COLOR
            pnlReceive.BackColor = Template.BACKGROUND_COLOR
            SplitterEX1.BackColor = Template.CHAT_TOOLBAR_LINE_COLOR
            SplitterEX1.MainColor = Template.BACKGROUND_COLOR
            pnlChatTool.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlChatToolContainer.BackColor = Template.CHAT_TOOLBAR_COLOR
            picMore.BackColor = Template.CHAT_TOOLBAR_COLOR
            pnlMoreIcons.BackColor = Template.CHAT_TOOLBAR_COLOR
            lblChatStatus.BackColor = Template.CHAT_TOOLBAR_COLOR

            txtSend.BackColor = Template.BACKGROUND_COLOR
            txtSend.ForeColor = Template.FORE_COLOR

            reqPanel.BackColor = Template.BACKGROUND_COLOR

            pnlPluginContainer.BackColor = Template.BACKGROUND_COLOR
            pnlViewLog.BackColor = Color.Red

            Dim xArg = GetExtendsArg()
            ' In a group chat, the disabled send state is reapplied after the colours are reset.
            If xArg IsNot Nothing AndAlso xArg.IsGroupChat Then
                ICHAT_TABS.GroupChatDisableSend(Me, xArg)
            End If

            If _req IsNot Nothing Then
                _req.SetAcceptImage()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Public Sub SetBgColor()
        Try
            ' The base class gets the popup colours before the send box and toolbar colours are
            ' applied.
            MyBase.SetBGColor(Template.IS_DARK_THEME, Template.POPUP_BG_COLOR, Template.POPUP_INACTIVE_BG_COLOR)
            SetSendBoxColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
