' Builds the HTML fragments, CSS text and icon image sources that the chat window's embedded
' browser shows, and relays status, scroll and tab changes to that page through script calls on
' the chat master's web document. Every member is Shared, so the class holds no state of its own
' and reads global settings such as the theme colours, the window view and the mobile-status flag
' at each call. Status changes flow from ChangeUserStatus into the class and icon helpers and then
' out to page scripts once for the user and once for each group or room chat. Most members catch
' every exception, log it with LogData and then return the type's default, so callers get Nothing
' (or 0 for Long) rather than an error.
Imports System.Text
Imports System
Imports OM.Common
Imports System.IO
Imports System.Drawing
Imports OM.OMDB.DTO
Imports System.Web.HttpUtility
Imports System.Xml.Linq
Imports OM.Plugin
Imports System.Web

Public Class BrowserHelper

    ''' <summary>
    ''' Fills two ByRef image sources for a user's status, vImg and hImg, each an embedded resource
    ''' turned into a source path. Any status that is not Online, Offline or Mobile falls to the
    ''' idle pair. Mobile users get the online or offline mobile pair depending on
    ''' DISPLAY_MOBILE_STATUS_ONLINE.
    ''' </summary>
    Public Shared Sub GetGroupUserStatusImagePath(ByVal U As LUser, ByRef vImg As String, ByRef hImg As String)
        Select Case U.UserStatus
            Case OM.User.UserStatus.Online
                vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.online, "s_online.png")
                hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "user_online_new.png")

            Case OM.User.UserStatus.Offline
                vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.offline, "s_offline.png")
                hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useroffline1, "useroffline1.png")


            Case OM.User.UserStatus.Mobile
                If DISPLAY_MOBILE_STATUS_ONLINE Then
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_7, "mobile_online_7.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_online_5, "mobile_online_5.png")
                Else
                    vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_7, "mobile_offline_7.png")
                    hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline_5, "mobile_offline_5.png")
                End If

            Case Else
                vImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.idlechat, "s_idle.png")
                hImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.useridle4, "useridle4.png")

        End Select
    End Sub

    ''' <summary>
    ''' Adds the key to the title-bar chat count only once; a key already present leaves the count
    ''' and the taskbar title untouched.
    ''' </summary>
    Public Shared Sub AddTitleInTaskBar(ByVal key As String)
        Try
            If Not TitlebarChatCount.CheckUserExists(key) Then
                TitlebarChatCount.AddUser(key)
                My.Forms.frmMain.ChangeTitleInTaskBar(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveTitleInTaskBar(ByVal key As String)
        Try
            ' Removal does nothing unless DEFAULTVIEW is set, so in other views the count keeps
            ' the key even after its chat is read.
            If Not DEFAULTVIEW Then Return
            If TitlebarChatCount.CheckUserExists(key) Then
                TitlebarChatCount.ReplaceUser(key)
                My.Forms.frmMain.ChangeTitleInTaskBar(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a status to a CSS icon class; the return type is undeclared, so callers receive an
    ''' Object that is a String, or Nothing after a logged error. Example: a Mobile user with
    ''' DISPLAY_MOBILE_STATUS_ONLINE true gives "useronline-m-icon", but with showMobileIcon False
    ''' gives the plain "useronline-icon".
    ''' </summary>
    Public Shared Function GetUserStatusHtmlClass(u As LUser, Optional showMobileIcon As Boolean = True)
        Try
            Dim str As String
            Select Case u.UserStatus
                Case OM.User.UserStatus.Online
                    str = "useronline-icon"
                Case OM.User.UserStatus.Offline
                    str = "useroffline-icon"
                Case OM.User.UserStatus.Mobile
                    If showMobileIcon Then
                        If DISPLAY_MOBILE_STATUS_ONLINE Then
                            str = "useronline-m-icon"
                        Else
                            str = "useroffline-m-icon"
                        End If
                    Else
                        If DISPLAY_MOBILE_STATUS_ONLINE Then
                            str = "useronline-icon"
                        Else
                            str = "useroffline-icon"
                        End If
                    End If
                Case Else
                    str = "useridle-icon"
            End Select
            Return str
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ChangeUserStatus(ByVal cMaster As ChatMaster, ByVal U As LUser)
        Try
            ' The page function receives the user key, the list status text, the class without the
            ' mobile variant and then the class with it, in that fixed order.
            cMaster.webChat.Document.InvokeScript("userstatuschange", New String() {U.Key, _
                                          Modcommon.GetUserListStatus(U), _
                                          GetUserStatusHtmlClass(U, False), GetUserStatusHtmlClass(U)})

            ' Only room and group chats show per-member status, so one-to-one chats are filtered
            ' out before the image sources are built.
            Dim cArr() = BrowserChatCollection.GetChats().Where(Function(c) c.ExtendsArgs.IsChatRoom OrElse c.ExtendsArgs.IsGroupChat).ToArray
            If cArr IsNot Nothing AndAlso cArr.Count > 0 Then
                Dim vImg As String
                Dim hImg As String
                ' Images are computed once, outside the loop, because they depend only on the user
                ' and not on the chat.
                GetGroupUserStatusImagePath(U, vImg, hImg)
                For Each c In cArr
                    ' Arguments go as chat key, user name, then hImg before vImg; the page script
                    ' depends on this order.
                    cMaster.webChat.Document.InvokeScript("changeuserstatusingroup", {c.Key, U.Name, _
                        hImg, vImg, "D"})
                Next
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ChangeTabTitleAndImage(args() As String)
        Try
            ' Fewer than three arguments are ignored silently; the order is key, display name,
            ' image path.
            If args Is Nothing OrElse args.Length < 3 Then Exit Sub
            Dim key As String = args(0)
            Dim displayName As String = args(1)
            Dim imagePath As String = args(2)
            ICHAT_TABS.ChangeTabTitleAndImage(key, displayName, imagePath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the overlay wrapper for one chat: a shadow layer, a content area with an empty div
    ''' whose id is "overlay_" plus the key, and the gallery panel appended inside the same outer
    ''' div. Because ids are built from the key, the key must be unique per chat to keep the ids
    ''' distinct.
    ''' </summary>
    Public Shared Function GetOverlayHtml(key As String) As String
        Try
            Dim html As StringBuilder = New StringBuilder()
            html.Append("<div class='overlay'>")
            html.Append("<div class='shadowContainer'>")
            html.Append("<div class='shadow radialShadowTop'></div>")
            html.Append("<div class='shadow radialShadowBottom'></div>")
            html.Append("</div>")
            html.Append("<div class='overlayContent'>")
            html.Append("<div class='shadowCoverTop'></div>")
            html.AppendFormat("<div  id='overlay_{0}' style='padding-bottom: 20px;'>", key)
            html.Append("</div>")
            html.Append("<div class='shadowCoverBottom'></div>")
            html.Append("</div>")
            html.Append(GetGalleryPanelHTML(key))
            html.Append("</div>")
            Return html.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a hidden gallery side panel (display:none) with a splitter, a media-type drop-down
    ''' and a scrollable list whose id is "gallery_" plus the key.
    ''' </summary>
    Public Shared Function GetGalleryPanelHTML(key As String) As String
        Try
            Dim html As StringBuilder = New StringBuilder()
            Dim Imgaeclose As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrowdd2, "arrows24.png")
            Dim Imgaeoverr As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrowbb, "arrowsbb.png")
            With html
                ' Popup view needs a top margin and a taller height than the docked view, which
                ' only pads the bottom.
                If WINDOW_VIEW = WindowViewType.Popup Then
                    .AppendFormat("<div id='galleryinfo-{0}' class='gallery-info' style='display:none;margin-top: 60px;height: calc(100%  + 40px);'>", key)
                Else
                    .AppendFormat("<div id='galleryinfo-{0}' class='gallery-info' style='display:none;padding-bottom: 20px;'>", key)
                End If

                .AppendFormat("<div id='ginfo-splitter_{0}' class='splitter column' onmousedown='veetsplitterMouseDown(event)'></div>", key)
                .Append("<ul  style='display:block;'>")
                ' Placeholder {0} is the chat key, {1} the normal arrow image and {2} the hover
                ' image; mouseover swaps in {2} and mouseout restores {1}. Menu labels pass
                ' through ChangeLanguageForText, and the Images entry starts out with the
                ' checkgallery class.
                .AppendFormat(
                    "<li><div class='mdropdown'>" +
                    "<div id='gallerydropdown' class='mdropdown-content'>" +
                    "<a id='1' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("All Files") + "</a>" + _
                    " <a id='2' class='checkgallery' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("Images") + "</a>" + _
                    " <a id='5' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("Audio/Videos") + "</a>" + _
                    "<a id='3' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("Documents") + "</a>" + _
                    "<a id='6' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("Starred") + "</a>" + _
                    "<a id='4' onclick='javascript:clickgallerydropdown(""{0}"",this)'>" + ChangeLanguageForText("Links") + "</a>" + _
                    "</div>" + _
                    "<span  id='namedrop' class='header-name' onclick='javascript:showgallerydropdown(""{0}"")'>" + ChangeLanguageForText("Media") + "</span>" + _
                    "<span  >" + _
                    "<img  class='arrowgallery'  onmouseover='javascript:mouseoveroutdotimage(this,""{2}"");' onmouseout='javascript:mouseoveroutdotimage(this,""{1}"");' onclick='javascript:showgallerydropdown(""{0}"")' src=""{1}"" />" + _
                    "</span>" + _
                    "</div>" + _
                    "<span class='closee' onmouseover='javascript:mouseoveroutclosecolor(this,""T"");'  onmouseout ='javascript:mouseoveroutclosecolor(this,""F"");'   onclick='javascript:togglegallery(""{0}"");'>&times</span></li>",
                    key, _
                    Imgaeclose, _
                    Imgaeoverr)
                .Append("</ul>")
                .AppendFormat("<div  id='gallery_{0}' class='gallery-list'  onscroll='javascript:galleryscroll(""{0}"")'  >", key)
                .Append("</div>")

                .Append("</div>")
            End With
            Return html.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the open plugin form for the chat, with a non-empty NewKey taking the place of Key
    ''' for the lookup. A plugin name that matches none of the six cases leaves frm unset, so the
    ''' result is Nothing.
    ''' </summary>
    Public Shared Function GetPluginDetail(xArg As ExtendsChatArgs)
        Dim frm As Details
        Try
            Dim key As String = xArg.Key
            If Not String.IsNullOrEmpty(xArg.NewKey) Then key = xArg.NewKey
            Select Case xArg.PluginName
                Case "Notes"
                    frm = NotesForms.Item(key)
                Case "Mail"
                    frm = MailForms.Item(key)
                Case "Announcement"
                    frm = AnnouncementForms.Item(key)
                Case "Reminder"
                    frm = ReminderForms.Item(key)
                Case "OutputDesk"
                    frm = DeskForms.Item(key)
                Case "Task"
                    frm = TaskForms.Item(key)
            End Select
            Return frm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds a dismissible banner; the close image's onclick removes its own parent, the
    ''' radius_box div, leaving the outer notification div in place.
    ''' </summary>
    Public Shared Function GetDragDropFileNotificationHtml() As String
        Try
            ' Both the image resource and the file name are picked from the same pair of names, so
            ' the alternate close icon and its name stay together.
            Dim closeImg As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("closegc2", "closegc"), GetTemplateValue("closegc2.png", "closegc.png"))
            Dim html As StringBuilder = New StringBuilder()
            html.Append("<div class='drag-drop-notification'>")
            html.AppendFormat("<div class='radius_box'>Share messages & files with your devices by posting here <img class='my-share-msg' onclick='this.parentNode.remove();' src=""{0}"" /></div>", closeImg)
            html.Append("</div>")
            Return html.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a plugin tab header from the form's image and title. The title is HTML-encoded before
    ''' ReplaceRegisteredSign runs, so that helper works on encoded text. The key goes unencoded
    ''' into the select and close script calls.
    ''' </summary>
    Public Shared Function GetPluginTab(xArg As ExtendsChatArgs, ByVal frm As Details)
        Try
            Dim html As StringBuilder = New StringBuilder()
            html.AppendFormat("<a class='mnuarrow' onclick='javascript:selectchattab(""{0}"")'>", xArg.Key)
            html.Append("<div class='tab-user-photo'>")
            html.Append("<div class='pull-left'>")
            html.AppendFormat("<span id='profile_{0}' class='grpimgShade imgShade'>", xArg.Key)
            html.Append(HtmlHelper.EmbedImageToHtmlImage(frm.TabImage, frm.TabImageName, "", "pull-left my-user-photo", ""))
            html.Append("</span>")
            html.Append("</div>")
            html.Append("</div>")
            html.AppendFormat("<h6 class='user-name'>{0}</h6>", StringHelper.ReplaceRegisteredSign(HttpUtility.HtmlEncode(frm.Text)))
            html.Append("<div class='tab-badge'><div class='tab-badge-num'></div></div>")
            html.Append("</a>")
            html.AppendFormat("<span class='close' onclick='javascript:closechattab(""{0}"", 1)'>&times</span>", xArg.Key)
            Return html.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Public Shared Sub SetTabScrollTop(cMaster As ChatMaster, key As String, top As Long)
        Try
            ' A missing or disposed chat master is skipped, because its browser document can no
            ' longer be scripted.
            If cMaster Is Nothing OrElse cMaster.IsDisposed Then Exit Sub

            ' The page's chat block id is "cb_" plus the key, so key "42" targets element "cb_42";
            ' GetActiveTabScrollTop builds the same id.
            Dim blkId As String = String.Format("cb_{0}", key)
            cMaster.webChat.Document.InvokeScript("setscrolltop", New String() {blkId, CStr(top)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetActiveTabScrollTop(cMaster As ChatMaster, key As String) As Long
        Try
            Dim blkId As String = String.Format("cb_{0}", key)
            ' The script's Object result is converted implicitly to Long; if the call or the
            ' conversion fails, the logged catch leaves the function returning 0.
            Return cMaster.webChat.Document.InvokeScript("getscrolltop", {blkId})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub SetActiveTabScrollBottom(cMaster As ChatMaster, xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            ' Records the body's scroll-bottom position on the chat's args so a later restore can
            ' read it from LastScrollBottom.
            xArg.LastScrollBottom = ICHAT_TABS.GetBodyScrollBottom(cMaster, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub CloseAllChatForms()
        Try
            ' Always takes the first key and removes it before closing, so each pass shrinks the
            ' collection and the loop ends; any exception stops the loop and leaves the rest of
            ' the forms in ChatForms.
            While ChatForms.Keys.Count > 0
                Dim key = ChatForms.Keys(0)
                Dim cMaster As ChatMaster = ChatForms(key)
                ChatForms.Remove(key)
                ' Voice or video is ended and the plugin container emptied before Close, so the
                ' form has nothing left running when it closes.
                cMaster.VoiceVideoTerminate()
                cMaster.pnlPluginContainer.Controls.Clear()
                cMaster.Close()
            End While
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetMaxSize(w1 As Integer, w2 As Integer) As Integer
        ' IIf evaluates both arguments and returns Object, which is then converted to Integer;
        ' equal widths return w2, the same value.
        Return IIf(w1 > w2, w1, w2)
    End Function

    ''' <summary>
    ''' Turns the offset from GetOpenFileLeftTop into inline CSS. A zero top means the element was
    ''' not shifted, so it gets position:relative to stay in normal flow.
    ''' </summary>
    Public Shared Function GetOpenFileLeftTopStyle(w As Integer, h As Integer) As String
        Dim pt = GetOpenFileLeftTop(w, h)
        Dim poststyle As String = String.Empty
        If pt.Y = 0 Then
            poststyle = "position:relative;"
        End If
        Return String.Format("top:{0}px;left:{1}px;{2}", pt.Y, pt.X, poststyle)
    End Function

    ''' <summary>
    ''' Computes an offset from a width and height. Example: w=100, h=50 gives w=60 then -60 and
    ''' h=34, so Point(-60, 34). With w=30 the width goes non-positive and both become 0. With
    ''' w=100, h=30 the height becomes 14, under 20, so it is zeroed.
    ''' </summary>
    Public Shared Function GetOpenFileLeftTop(w As Integer, h As Integer) As Point
        w = w - 40
        h = h - 16
        If w <= 0 Then
            w = 0
            h = 0
        Else
            w = w * -1
        End If

        If h < 20 Then
            h = 0
        End If
        Return New Point(w, h)
    End Function

    ''' <summary>
    ''' Picks a colour from USER_COLORS by id modulo the table length; with no id, the first
    ''' character's code stands in. Example: name "Bob" gives 66, and with a ten-entry table that is
    ''' index 6. No id and no name return an empty string.
    ''' </summary>
    Public Shared Function GetUserColor(Optional ByVal userID As Long = 0, Optional ByVal name As String = "") As String
        Try
            If userID = 0 AndAlso String.IsNullOrEmpty(name) Then Return String.Empty
            If userID = 0 Then userID = AscW(Left(name, 1))
            Return USER_COLORS(userID Mod USER_COLORS.Length)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Caches one colour per name in the chat's Gcolor map, so repeat names keep their first
    ''' colour. An unknown user leaves userId at 0, so the colour then comes from the name's first
    ''' character.
    ''' </summary>
    Public Shared Sub AddUserColor(xArg As ExtendsChatArgs, Optional U As LUser = Nothing, Optional ByVal name As String = "")
        Dim userId As Long
        Try
            If xArg Is Nothing OrElse xArg.Gcolor.ContainsKey(name) Then Exit Sub
            If U Is Nothing Then U = UserCollection.GetUserByName(name)
            If U IsNot Nothing Then userId = U.UserId
            xArg.Gcolor.Add(name, GetUserColor(userId, name))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the theme stylesheet by joining CDATA fragments with colour strings from the current
    ''' settings. Template colour column 0 drives the body and panel background, and column 2 drives
    ''' the name panel; the custom-theme rule uses column 2 converted to RGB with 0.7.
    ''' </summary>
    Public Shared Function GetThemeCSS() As String
        Dim backgroundColor As String = FromColor(BACKGROUND_COLOR)
        Dim dateHeaderColor As String = FromColor(DATE_HEADER_COLOR)
        Dim darkloginColor As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
        Dim systemDarkColor As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2))
        Dim systemDarkRGBForegroudColor As String = ToRGB(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 2), 0.7D)
        Dim rightHeaderBgColor As String = FromColor(RIGHT_HEADER_COLOR)


        ' The XElement only holds the joined text; its Value gives the plain CSS string back
        ' unchanged.
        Dim styleXe As XElement = New XElement("css",
           <![CDATA[
body{
background:]]>.Value & darkloginColor & <![CDATA[;
color: ]]>.Value & FromColor(FORE_COLOR) & <![CDATA[;
}
.panel-body{
background:]]>.Value & darkloginColor & <![CDATA[;
}
.nav-tabs li > a {
color: ]]>.Value & FromColor(CHAT_TAB_FORE_COLOR) & <![CDATA[;
}
.tab-content-header .group > .group-title .group-name {
color: ]]>.Value & FromColor(CHAT_TAB_FORE_COLOR) & <![CDATA[;
}
.name-panel .status{
color:]]>.Value & FromColor(HEADER_FORE_COLOR) & <![CDATA[ !important;
}
.nav-tabs,.nav-tabs  li.tab.active,.nav-tabs  li.tab > a:hover{
background:]]>.Value & rightHeaderBgColor & <![CDATA[;
}
.name-panel{
background:]]>.Value & systemDarkColor & <![CDATA[;
}
.name-panel .name {
color:]]>.Value & FromColor(CHAT_NAME_HEADER) & <![CDATA[;
}
.nav-tabs{
border-bottom:solid 1px ]]>.Value & FromColor(CHAT_TAB_SEP2) & <![CDATA[;
}
.name-panel{
border-top:solid 1px ]]>.Value & FromColor(CHAT_TAB_SEP) & <![CDATA[;
}
.datebox,.todaydatebox,.yesterdaydatebox{
background:]]>.Value & dateHeaderColor & <![CDATA[;
}
.dashedline{
border-bottom-color:]]>.Value & dateHeaderColor & <![CDATA[;
}
.shadowCoverBottom {
background: linear-gradient(rgba(255, 255, 255, 0), ]]>.Value & backgroundColor & <![CDATA[ 70%) 0 100%;
}
body.custom-theme .name-panel{
background:]]>.Value & systemDarkRGBForegroudColor & <![CDATA[;
}
body.dark-theme .user-name{
color:]]>.Value & FromColor(HEADER_FORE_COLOR2) & <![CDATA[ !important;
}
.msg_leftgc .message-data-name {
color:]]>.Value & FromColor(FORE_COLOR) & <![CDATA[;
}
body.custom-theme .msg_leftgc .message-data-name{
color: black;
}
.dark-theme .message.nobg{
color:]]>.Value & FromColor(FORE_COLOR) & <![CDATA[ !important;
}
body.custom-theme	.msg_alertstatus_main .alert_time{
background: rgba(255, 255, 255, 0.75);
padding: 5px 10px;
border-radius: 25px;
}
]]>.Value)
        ' Returns the joined CSS text rather than XML markup.
        Return styleXe.Value
    End Function

    ''' <summary>
    ''' Writes the ack icon resource into TEMP_PATH the first time it is missing and reuses the file
    ''' afterwards. The dark icon is used only for the dark theme when no template file is set.
    ''' </summary>
    Public Shared Function GetAckImg(Optional ByVal cssClass As String = "") As String
        Dim path As String
        If IS_DARK_THEME AndAlso String.IsNullOrEmpty(TEMPLATE_FILE_NAME) Then
            path = System.IO.Path.Combine(TEMP_PATH, "ack_dark.png")
            If Not File.Exists(path) Then My.Resources.ack_dark.Save(path)
        Else
            path = System.IO.Path.Combine(TEMP_PATH, "ack_icons_thin_bg.png")
            If Not File.Exists(path) Then My.Resources.ack_icons_thin_bg.Save(path)
        End If
        ' The local file path goes straight into src, and cssClass is inserted as given without
        ' encoding.
        Return String.Format("<img src=""{0}"" class='{1}' />", path, cssClass)
    End Function

    ''' <summary>
    ''' Builds the assignee cell for a plugin chat. The plugin name comes from the args, or is
    ''' derived from the key when empty. A stored assignee name is preferred; otherwise a positive
    ''' assignee id is looked up among known users. When no name is found, an empty task-assignee
    ''' div is still returned.
    ''' </summary>
    Public Shared Function GetGroupChatPluginAssignee(xArg As ExtendsChatArgs) As String
        Try
            Dim html As String = String.Empty
            Dim data As String = String.Empty
            Dim assigneeId As Long

            Dim pluginName As String = xArg.PluginName
            If String.IsNullOrEmpty(pluginName) Then pluginName = PluginServices.GetPluginNameFromKey(xArg.Key)
            Dim info As PluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, xArg.Key, False)

            If info IsNot Nothing Then
                Dim dispName As String = String.Empty
                Dim imgName As String = String.Empty
                assigneeId = info.Assignee
                If Not String.IsNullOrEmpty(info.AssigneeName) Then
                    dispName = info.AssigneeName
                    imgName = HtmlHelper.GetUserImagePathOnly(Nothing, dispName, False)
                ElseIf assigneeId > 0 Then
                    Dim u1 = UserCollection.GetUser(assigneeId)
                    If u1 IsNot Nothing Then
                        dispName = u1.Name
                        imgName = HtmlHelper.GetUserImagePathOnly(u1, "", False)
                    End If
                End If
                If Not String.IsNullOrEmpty(dispName) Then
                    ' Placeholder {1} is the image source and is attribute-encoded, while {0} is
                    ' the encoded name shown after the image.
                    data = String.Format("<img src=""{1}"" /> {0}", HttpUtility.HtmlEncode(dispName), HttpUtility.HtmlAttributeEncode(imgName))
                End If
            End If
            Return String.Format("<div class='pull-left task-assignee'>{0}</div>", data)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns a status badge only when the plugin info has a non-empty TaskStatus; otherwise the
    ''' result is an empty string, not an empty div.
    ''' </summary>
    Public Shared Function GetGroupChatPluginTaskStatus(xArg As ExtendsChatArgs) As String
        Try
            Dim data As String = String.Empty

            Dim pluginName As String = xArg.PluginName
            Dim TaskStatus As String = ""
            If String.IsNullOrEmpty(pluginName) Then pluginName = PluginServices.GetPluginNameFromKey(xArg.Key)
            Dim info As PluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, xArg.Key, False)
            If info IsNot Nothing Then
                If Not String.IsNullOrEmpty(info.TaskStatus) Then
                    TaskStatus = info.TaskStatus
                End If
            End If
            If Not String.IsNullOrEmpty(TaskStatus) Then
                ' The status is translated before it is encoded. The key and info.TaskColor go
                ' into the id and colour style without encoding, and info is non-null here because
                ' TaskStatus is only set from it.
                data = String.Format("<div  id='gc_st_{1}' class='pull-right taskstatus-assignee show' style='color:{2}' >{0}</div>", HttpUtility.HtmlEncode(ChangeLanguageForText(TaskStatus)), xArg.Key, info.TaskColor)
            End If
            Return data
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns fixed CSS with no interpolation; the commented-out blocks inside it are CSS comments
    ''' and reach the page as text.
    ''' </summary>
    Public Shared Function GetCommonCSS() As String
        Dim style As XElement = New XElement("css",
           <![CDATA[
.task-assignee {
padding-right:10px;
}
.task-assignee img{
border-radius: 50%;
width: 20px;
height: 20px;
vertical-align: text-top;
}
.taskstatus-assignee {
padding-top:4px;
font-size: 10px;
}
.au_topicons .ack-list img {
width:auto;
height:auto;
cursor:pointer;
}
.au_topicons{
left:-42px !important;
z-index:10;
}
.au_topicons li{
padding-top:5px !important;
padding-bottom:5px !important;
}
.topmoreicons{
padding:0px !important;
}
.badges{
background-color: #6f6e6e;
color: #fff;
display: inline-block;
padding: 3px;
text-align: center;
font-size:9px;
position:absolute;
right:0px;
top:-5px;
}
.name-panel .name img{
padding-right:5px;
vertical-align: bottom;
}
/*** Task Notification ***/
.notify-banner{
/*font-family:lato;
font-weight:bold;*/
padding:20px 0px 0px 0px;
margin-top:5px;
font-weight:600;
}
.notify-header{
color:#5B5B5D;
}
.notify-header img{
vertical-align:sub;
padding-right:5px;
}
.notify-detail{
margin-left: 0px;
border-left: solid 3px #2EA64A;
margin-top: 0px;
padding-left: 10px;
cursor:pointer;
}
.notify-taskname {
line-height:20px;
}
.notify-caption, .notify-project{
color:#5B5B5D;
margin-top:10px;
}
.notify-text{
margin-top:4px;
}
.notify-project {
margin-top:12px;
}
.notify-project img{
width:22px;
height:22px;
border-radius: 50%;
vertical-align:middle;
margin-right: 5px;
}
.notify-modifiedby{
color: #5B5B5D;
font-size:11px;
padding-top:10px;
font-style:italic;
}
.notify-text.notify-assignee{
position:relative;
padding-left:30px;
height:25px;
padding-top:5px;
}
.notify-text .middle{
position:absolute;
left:0px;
top:0px;
width:25px;
height:25px;
border-radius: 50%;
}
.custom-theme .notify-task{
background: rgba(255, 255, 255, 0.8);
padding:10px 10px 10px 10px;
/*border-radius:0px 0px 5px 5px;*/
}
.custom-theme .notify_container {
background: rgba(255, 255, 255, 0.8);
padding: 10px;
margin-bottom:1px;
}
.custom-theme .notify-banner{
background: rgba(255, 255, 255, 0.8);
/*border-radius:5px 5px 0px 0px;*/
padding:10px 10px 0px 10px;
}
.custom-theme .msg_time{
color:#5B5B5D;
}
.msg_leftgc.task{
padding:10px 0px;
}
.msg_leftgc .message-data-time{
float:right;
padding-top:1px;
padding-left:10px;
font-weight:normal;
}
.msg_leftgc .message-data-name {
float:right;
padding-left:10px;
font-size:11px;
color:black;
font-weight:normal;
}

    
.notify-banner{
padding-top:5px !important;
margin-top:0px;
clear:both;
width:100%;
}
.notify_container{
float:right;
min-width:200px;
}
.notify_container.notify-context{
float:none;
width:95% !important;
}
.nobg{
background-color:transparent;
margin: 0px;
width:100%;
padding: 5px 0px;
}
.notify-header .msg_time{
float: none;
display: inline;
padding-left: 20px;
padding-top:2px;
}
.message.nobg{
padding-top:10px;
line-height: 13px;
}
.message.nobg .uphoto{
top:5px;
}
.custom-theme .nobg .message-data {
background: rgba(255, 255, 255, 0.8);
display:block;
float:left;
padding:5px 0px 0px 10px;
width:100%;
}
/*** End Task Notification ***/
/*** Video Conference ***/
.vc_reply{
cursor:default;
border-left-color: #3892FF !important;
background-color:transparent !important;
}
.vc_container{
padding-top:3px;
padding-bottom: 3px;
}
.vc_container img{
float:left;
margin-top: 8px;
margin-right: 5px;
}
.vc_container .reply_name{
width:180px;
display:inline-block;
}
.vc_message {
padding-left:40px;
}
.vc_message a{
cursor:pointer;
text-decoration:none;
}
/*** End Video Conference ***/
.user-notify{
background: #dc3545;
padding: 5px 10px;
border-radius: 15px;
color: #ffffff;
clear: both;
white-space: nowrap;
position: fixed;
left:50%;
bottom:5px;
transform: translate(-50%, 0%);
display:none;
}
/**** Voip Notification ****/
/*#voip-notification{
left: 0px;
right: 0px;
bottom:0px;
width: 100%;
position: fixed;
z-index: 1000;
box-sizing: border-box;
background-color:#007bff;
padding:5px;
display:none;
}
#voip-notification .uphoto img {
border-radius: 50%;
vertical-align: middle;
}
#voip-notification .uname{
padding-left:10px;
padding-top:4px;
color:#ffffff;
}
#voip-notification .name {
font-size: 12px;
font-weight: bold;
}
#voip-notification .call-status{
font-size: 11px;
margin-top:4px;
}
#voip-notification .call-buttons{
padding-top:7px;
padding-right:10px;
}
#voip-notification .call-buttons img{
margin-left:5px;
cursor:pointer;
}*/
/**** End Voip Notification ****/
]]>)
        Return style.Value
    End Function

    ''' <summary>
    ''' Builds a comma-separated title from at most count names, each cut to six characters, and
    ''' moves the current user to the end. Example: {"Alexander","Bob","Me"}, where Me is the
    ''' display name, gives "Alexan,Bob,Me". An empty list gives just the current user's name.
    ''' </summary>
    Public Shared Function CreateTitle(gcusers() As String, Optional ByVal count As Integer = 4) As String
        Try
            Dim gcTitle As String = String.Empty
            Dim isCurrUser As Boolean = False
            Dim idx As Integer = 0
            ' The count is lowered only when the list has fewer entries than count, so it never
            ' exceeds the list length and the indexing stays within the list.
            If gcusers.Count < count Then count = gcusers.Count
            If count > 0 Then
                For idx = 0 To (count - 1)
                    ' Entries are trimmed before the comparison, but the display name is compared
                    ' as stored and is case-sensitive.
                    If gcusers(idx).ToString.Trim.Equals(ExClient.Client.Displayname) = False Then
                        gcTitle += Left(gcusers(idx).ToString.Trim, 6) + ","
                    Else
                        isCurrUser = True
                    End If
                Next
            Else
                isCurrUser = True
            End If
            If isCurrUser = True Then
                gcTitle += Left(ExClient.Client.Displayname, 6)
            Else
                ' Without the current user the last name still ends in a comma, which is dropped
                ' here; when the user was found, their name replaces it.
                gcTitle = Left(gcTitle, gcTitle.Length - 1)
            End If

            Return gcTitle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the given member list, or loads one from the log database by key. A null result keeps
    ''' the title "GroupChat", while an empty list yields only the current user's name.
    ''' </summary>
    Public Overloads Shared Function CreateGroupChatTitleFromDB(key As String, Optional ByVal gChatUsers As List(Of GroupChatUser) = Nothing) As String
        Try
            Dim title As String = "GroupChat"
            If gChatUsers Is Nothing Then gChatUsers = OMLOGDB.GetGroupChatUsers(key)
            If gChatUsers IsNot Nothing Then title = CreateTitle((From u In gChatUsers Select u.DisplayName).ToArray)
            Return title
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps content in a msg_leftgc block between separators. Content is inserted raw, and only
    ''' the sender name is encoded.
    ''' </summary>
    Public Overloads Shared Function GetRightSideHtml(content As String, Optional ByVal isTask As Boolean = False, Optional ByVal dt As Date = #1/1/1900#,
                                                      Optional ByVal fName As String = "", Optional ByVal bgID As String = "") As String
        Try
            Dim msgTime As String = String.Empty
            Dim fromName As String = String.Empty
            Dim bgc As String = String.Empty
            If isTask Then
                bgc = "task"
                ' The default date, 1 January 1900, marks that no time was given, so the current
                ' time is shown instead.
                If dt.Year <= 1900 Then dt = Now
                msgTime = String.Format("<span class='message-data-time'>{0}</span>", ToFullDateTimeFormat(dt))
                If Not String.IsNullOrEmpty(fName) Then
                    fromName = String.Format("<span class='message-data-name'>{0}</span>", HttpUtility.HtmlEncode(fName))
                End If
                ' Task content containing "assigned" is handed to the notification renderer and
                ' skips the plain wrapper entirely.
                If content.Contains("assigned") Then
                    Return ICHAT_DESIGN.GetNotificationMessage(bgID, content, dt)
                End If

            End If
            ' bgID becomes a full id attribute, which lands in placeholder {3}; an empty bgID
            ' leaves that spot blank.
            If Not String.IsNullOrEmpty(bgID) Then bgID = String.Format("id='{0}'", bgID)
            Return String.Format("<div class='sep'></div><div {3} class='msg_leftgc {4}'>{0}{1}{2}</div><div class='sep'></div>",
                                  content, msgTime, fromName, bgID, bgc)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Compares against the logged-in client's display name; the return type is undeclared, so the
    ''' Boolean comes back as Object.
    ''' </summary>
    Public Shared Function IsCurrentUser(displayName As String, type As String)
        Try
            Return IsCurrentUser(ExClient.Client.Displayname, displayName, type)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A non-empty type decides alone: "S" gives True and any other value gives False, whatever the
    ''' names are. Only an empty or null type falls back to comparing the names, so type "" with
    ''' equal names is True.
    ''' </summary>
    Public Shared Function IsCurrentUser(myName As String, displayName As String, type As String)
        Try
            Dim isReceiver As Boolean = False
            If Not String.IsNullOrEmpty(type) Then
                isReceiver = type.Equals("S")
            Else
                isReceiver = (displayName = myName)
            End If
            Return isReceiver
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
