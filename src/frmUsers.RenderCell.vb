Imports System.Drawing.Drawing2D
Imports OM.Common.frmBase
Imports OM.Common.Func
Imports OM.Common.Modcommon
Imports TortaTro.Forms.Sidebar.Users
Imports Newtonsoft.Json
Imports System.Net.Http
Imports OM
Imports OM.Common
Imports TortaTro.frmChatWindow
Imports TortaTro.Functions
Imports TortaTro.frmAnnouncement
Imports TortaTro.frmGroupChat
Imports TortaTro.frmLogin
Imports System.Net.Mail

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paints one list cell by hand. User rows (textcell.User) get a background, an avatar or small
    ''' icon, the name and a second text line. Other rows get a header with an expand image and
    ''' caption. The search flag forces the photo layout even when HIDE_PHOTO is set, and
    ''' RECENT_TAB_SELECTED switches the second line to the chat's last message.
    ''' </summary>
    Private Sub RenderCellText(color1 As Color, color2 As Color, e As DataGridViewCellPaintingEventArgs, dgv As DataGridView, search As Boolean)
        ' xpos is the text's left offset from the cell edge: 55 with photos, 35 without. bubx is a
        ' reused horizontal offset for the chat bullet image.
        Dim xpos As Integer
        Dim bubx As Integer
        Dim bubbleimage As Bitmap = Nothing
        Try
            ' A Nothing FormattedValue throws here and ends in the Catch, so nothing is painted
            ' for that cell.
            Dim txt As String = e.FormattedValue.ToString

            ' Blank cells are skipped entirely: no background, icon or selection is drawn for
            ' them.
            If txt.Trim.Equals("")
                Exit Sub
            End If
            
            Dim len As Integer = txt.Length
            Dim seps() As String
            Dim userstatus As String = ""
            Dim pic As String = ""
            ' xpos is still 0 here, and both branches below replace this location. The vertical
            ' offset is a quarter of the cell height minus 8, so a 60-pixel cell at Y 0 places
            ' text at Y 7.
            Dim textHeightLocation As Point = New Point(e.CellBounds.X + xpos, e.CellBounds.Y + (e.CellBounds.Height / 4) - 8)
            Dim newlinestatus As Boolean = False

            ' Photo layout: text starts 55 pixels in to leave room for the 38-pixel avatar. For a
            ' 60-pixel cell at (0, 0) the name starts at (55, 7).
            If Not HIDE_PHOTO OrElse search Then
                xpos = 55
                textHeightLocation = New Point(e.CellBounds.X + xpos, e.CellBounds.Y + (e.CellBounds.Height / 4) - 8)

            Else
                ' Compact layout: text starts 35 pixels in and the row is forced to 20 pixels
                ' tall. For a 20-pixel cell the offset is 20/4 - 6 = -1 from the cell top.
                xpos = 35
                textHeightLocation = New Point(e.CellBounds.X + xpos, e.CellBounds.Y + (e.CellBounds.Height / 4) - 6)
                dgv.Rows(e.RowIndex).Height = 20
            End If


            ' The fonts are created on every paint and disposed when this Using block ends,
            ' including on Exit Try and on exceptions.
            Using usernamefont As Font = New Font("Segoe UI", 10, FontStyle.Regular),
                  userfont As Font = New Font("Segoe UI", 10, FontStyle.Regular),
                  addgroupfont As Font = New Font("Segoe UI", 10, FontStyle.Bold),
                  lastmessagefont As Font = New Font("Segoe UI", 8, FontStyle.Regular)

            ' clr is the colour of the second text line. lastmessagecolor (orange) marks an unread
            ' last message, and lightcolor is the brown used for status text.
            Dim clr As Color
            Dim ctrlheight As Integer = 0
            Dim isAway As Boolean = False
            Dim lastmessagecolor As Color = Color.Orange
            Dim lightcolor As Color = Color.FromArgb(105, 70, 2)
            ' All row state (tag, user id, chat key, last message, flags) comes from the row's
            ' column 0 cell, whatever column is being painted. A cell of another type makes this
            ' cast throw into the Catch.
            Dim textcell = CType(dgv.Item(0, e.RowIndex), TextAndImageCell)
            Dim user As LUser

            If textcell.User
                ' Field 0 of the split text is the display name, and field 2, when present, is the
                ' secondary text held in pic. seps is only filled here, so every later use of seps
                ' sits inside this User branch.
                seps = Split(txt, TEXT_SEPARATOR)

                If seps.Length > 2 Then
                    pic = seps(2)
                End If

                ' A row counts as away when tagged "OU" or when its cached status is Away. isAway
                ' is taken from the cached status before the lookup below refreshes it.
                isAway = textcell.Tag.Equals("OU")
                If textcell.status = OM.User.UserStatus.Away Then
                    isAway = True
                End If

                ' Only "OU" and "U" rows look up the live user. Its status is written back into
                ' the cell and formatted into userstatus, which stays empty for other tags or an
                ' unknown id.
                If textcell.Tag = "OU" OrElse textcell.Tag = "U" Then

                    user = UserCollection.GetUser(textcell.UserId)    'Get user details by userid
                    If user IsNot Nothing Then
                        textcell.status = user.UserStatus
                        userstatus = GetUserListStatus(user)
                    End If

                End If


                Dim name As String = pic
                ' name starts as the percent-unescaped secondary text, so "On%20leave" becomes "On
                ' leave".
                name = System.Uri.UnescapeDataString(name.Trim())

                ' On the recent tab outside search, a chat key yields the bullet image. A
                ' non-empty last message replaces name after the two StringHelper calls, and
                ' "&#39;" is turned back into an apostrophe.
                If RECENT_TAB_SELECTED AndAlso Not search Then

                    If textcell.ckey IsNot Nothing Then
                        bubbleimage = GetChatBullet(textcell.ckey, textcell)
                    End If
                    If textcell.LastMessage <> "" Then

                        name = textcell.LastMessage
                        name = StringHelper.ReplaceLTamp(name)
                        name = StringHelper.ReplaceGTamp(name)
                        name = Replace(name, "&#39;", "'")

                    End If

                End If

                Dim verificationlength As New SizeF

                verificationlength = New SizeF

                ' The secondary text is measured wrapped to the grid width minus 75. Its width and
                ' height select the pixel nudges further down.
                verificationlength = e.Graphics.MeasureString(pic, lastmessagefont, dgv.Width - 75)

                ' ctrlheight is 70 when the visible rows are taller than the grid, so it scrolls,
                ' and 85 otherwise. It only feeds the network icon helpers.
                If dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                    ctrlheight = 70


                Else
                    ctrlheight = 85

                End If

                ' On the recent tab the measurement is zeroed, so none of the checks below against
                ' specific measured widths can match there.
                If RECENT_TAB_SELECTED AndAlso Not search Then

                    newlinestatus = False
                    verificationlength.Width = 0
                    verificationlength.Height = 0
                End If

                ' With no secondary text or last message, the status text becomes the second line
                ' instead.
                If String.IsNullOrEmpty(name) Then
                    pic = userstatus
                End If
                Dim selectedrow As Boolean = dgv(e.ColumnIndex, e.RowIndex).Selected


                ' Any row marked dblclickrow gets white secondary text, since both of the first
                ' two branches give white. All other rows use ROW_SEL_FORE_COLOR2.
                If selectedrow AndAlso textcell.dblclickrow = True AndAlso _ctrlkeyheld = False Then
                    clr = Color.White

                ElseIf textcell.dblclickrow = True Then
                    clr = Color.White

                Else
                    clr = Template.ROW_SEL_FORE_COLOR2

                End If

                ' At most one background is drawn, because each branch jumps to end_bubble after
                ' painting. Marked or selected rows that are not double-clicked get the template's
                ' dashed border and fill.
                If textcell.mrow OrElse selectedrow Then

                    If Not textcell.dblclickrow = True Then

                        Using p As Pen = New Pen(Template.ROW_SEL_BG_DOT_COLOR)
                            p.DashStyle = Template.ROW_DASH_STYLE
                            Using b As Brush = New LinearGradientBrush(e.CellBounds, Template.ROW_SEL_BG_COLOR, Template.ROW_SEL_BG_COLOR, LinearGradientMode.Vertical)
                                e.Graphics.DrawRectangle(p, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
                                e.Graphics.FillRectangle(b, New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 2, e.CellBounds.Height - 2))
                            End Using
                            ' The GoTo leaves both Using blocks, which still disposes the pen and
                            ' brush.
                            GoTo end_bubble

                        End Using
                    End If

                End If

                ' Only selected rows that are double-clicked reach this branch. They get the solid
                ' blue fill with a dotted border, unless Ctrl is held for multi-selection.
                If selectedrow AndAlso _ctrlkeyheld = False Then

                    Using p As Pen = New Pen(ColorTranslator.FromHtml("#319AFF"))
                        p.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                        Using b As Brush = New SolidBrush(ColorTranslator.FromHtml("#319AFF"))
                            e.Graphics.DrawRectangle(p, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
                            e.Graphics.FillRectangle(b, New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 2, e.CellBounds.Height - 2))
                        End Using
                        GoTo end_bubble
                    End Using
                End If

                ' A double-clicked row keeps its blue fill when it is not selected or Ctrl is
                ' held, this time with a solid border.
                If textcell.dblclickrow Then

                    Using p As Pen = New Pen(ColorTranslator.FromHtml("#319AFF"))
                        Using b As Brush = New SolidBrush(ColorTranslator.FromHtml("#319AFF"))
                            e.Graphics.DrawRectangle(p, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
                            e.Graphics.FillRectangle(b, New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 2, e.CellBounds.Height - 2))
                        End Using

                    End Using

                End If
end_bubble:

                ' Compact layout: a small tag icon replaces the avatar, or for other rows the
                ' network icon helpers run.
                If HIDE_PHOTO AndAlso Not search Then

                    If textcell.Tag = "CU" Then

                        e.Graphics.DrawImageUnscaled(My.Resources.hash_10, e.CellBounds.X + 25, e.CellBounds.Y + 4) 'Nested group chat
                    ElseIf textcell.Tag = "GC" Then 'Add Group Sign


                        e.Graphics.DrawImage(My.Resources.c_gc_10, e.CellBounds.X + 24, e.CellBounds.Y + 4, 10, 10)

                    ElseIf textcell.Tag = "A" Then

                        e.Graphics.DrawImage(My.Resources.announcementrecent2, e.CellBounds.X + 25, e.CellBounds.Y + 4, 11, 12)

                    ElseIf IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing Then

                        ' ShowNetworkIcon returns a shifted text location so the name clears the
                        ' icon.
                        textHeightLocation = ShowNetworkIcon(e, textcell, textHeightLocation)

                    Else

                        HideNetworkIcon(e, textcell, textHeightLocation)

                    End If


                Else


                    ' Photo layout: avatars are scaled to 38 by 38. "GC" images are drawn
                    ' unscaled, nudged further in when they are 26 pixels wide or less.
                    If textcell.Tag.Equals("CU") OrElse textcell.Tag.Equals("CG") Then
                        e.Graphics.DrawImage(textcell.Image, e.CellBounds.X + 7, e.CellBounds.Y + 8, 38, 38)
                    ElseIf textcell.Tag.Equals("GC") Then

                        If textcell.Image.Width <= 26 Then
                            e.Graphics.DrawImageUnscaled(textcell.Image, e.CellBounds.X + 13 + 2, e.CellBounds.Y + 10 + 3)
                        Else
                            e.Graphics.DrawImageUnscaled(textcell.Image, e.CellBounds.X + 6 + 1, e.CellBounds.Y + 8)
                        End If

                    Else
                        e.Graphics.DrawImage(textcell.Image, e.CellBounds.X + 7, e.CellBounds.Y + 7, 38, 38)
                    End If
                    ' Network icons accompany the photo only for tags other than "CU", "CG", "GC"
                    ' and "A". The icon is shown only for rows with a device image that are not
                    ' away.
                    If Not textcell.Tag.Equals("CU") AndAlso Not textcell.Tag.Equals("CG") AndAlso Not textcell.Tag.Equals("GC") AndAlso Not textcell.Tag.Equals("A") Then

                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                            ShowNetworkIconWithPhoto(e, textcell, dgv, search, newlinestatus, verificationlength, ctrlheight)
                        Else
                            HideNetworkIconWithPhoto(e, textcell, dgv, search, newlinestatus, verificationlength, ctrlheight)
                        End If

                    End If
                End If

                ' Line breaks in the name become spaces so it stays on one line, and recent-tab
                ' rows get the acknowledgement icon.
                If RECENT_TAB_SELECTED Then

                    seps(0) = seps(0).Replace(ControlChars.CrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                    ShowAcknowledgementIcon(e, textcell, dgv)

                End If

                ' In the compact recent view, users with a status get 7 more pixels of indent.
                If RECENT_TAB_SELECTED AndAlso HIDE_PHOTO AndAlso Not search AndAlso Not userstatus.Equals("") Then

                    textHeightLocation.X += 7
                End If


                ' With photos, a grid narrower than 250 and one specific short measured width, the
                ' name moves up 4 pixels.
                If verificationlength.Height < 28 AndAlso CInt(Math.Truncate(verificationlength.Width)) = 134 AndAlso dgv.Width < 250 AndAlso Not HIDE_PHOTO Then
                    textHeightLocation = New Point(textHeightLocation.X, textHeightLocation.Y - 4)
                End If


                ' Compact rows with a device image, other than "U", gain one pixel of indent.
                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso HIDE_PHOTO AndAlso textcell.Tag <> "U" Then
                    textHeightLocation.X += 1
                End If
                Dim seps0 As String
                seps0 = seps(0)
                ' When the chat has unread acknowledgements and the name is wider than the cell
                ' minus 100 pixels, AcknowledgeNameTrim gives the shortened text to draw. seps(0)
                ' itself is left unchanged.
                If textcell.ckey IsNot Nothing AndAlso AckUnreadMessageCollection.CheckUserExists(textcell.ckey) Then
                    Dim s2 As System.Drawing.Size
                    s2 = New Size

                    s2 = TextRenderer.MeasureText(seps(0), userfont)

                    If s2.Width > (e.CellBounds.Width - 100) Then
                        seps0 = AcknowledgeNameTrim(seps(0), s2, userfont, e.CellBounds.Width)
                    End If

                End If
                ' Name colour follows the secondary-text rule: white for double-clicked rows, the
                ' deactivated colour for away users or a literal "Offline" status, otherwise the
                ' normal row colour.
                If selectedrow AndAlso textcell.dblclickrow = True AndAlso _ctrlkeyheld = False Then
                    TextRenderer.DrawText(e.Graphics, seps0, userfont, textHeightLocation, Color.White)

                ElseIf textcell.dblclickrow = True Then
                    TextRenderer.DrawText(e.Graphics, seps0, userfont, textHeightLocation, Color.White)

                ElseIf isAway OrElse userstatus.Equals("Offline") Then
                    TextRenderer.DrawText(e.Graphics, seps0, userfont, textHeightLocation, Template.ROW_SEL_FORE_DEACTIVE_COLOR)

                Else
                    TextRenderer.DrawText(e.Graphics, seps0, userfont, textHeightLocation, Template.ROW_SEL_FORE_COLOR)
                End If
                Dim measurement0 As System.Drawing.Size
                measurement0 = New Size
                ' Positions after the name are based on this width of the full name seps(0).
                measurement0 = TextRenderer.MeasureText(seps(0), userfont)


                ' The compact layout puts everything on one line: the second text starts right
                ' after the name, 4 pixels lower.
                If HIDE_PHOTO AndAlso Not search Then

                    Dim point As New Point(textHeightLocation.X + measurement0.Width, textHeightLocation.Y + 4)

                    ' Off the recent tab, a status other than online or offline is shown in
                    ' parentheses after the name, for tags other than "CU", "GC" and "A". With the
                    ' name at X 35 and 80 pixels wide and a 40-pixel status, the next text starts
                    ' at 35 + 80 + 40 + 2 = 157.
                    If Not RECENT_TAB_SELECTED AndAlso Not userstatus.Equals(ChangeLanguageForText("Online")) AndAlso Not userstatus.ToLower.Contains(ChangeLanguageForText("offline  |")) AndAlso Not userstatus.Equals(ChangeLanguageForText("Offline")) AndAlso Not textcell.Tag.Equals("CU") AndAlso Not textcell.Tag.Equals("GC") AndAlso Not textcell.Tag.Equals("A") Then

                        TextRenderer.DrawText(e.Graphics, "(" + userstatus + ")", lastmessagefont, point, lightcolor)
                        Dim s As Size
                        s = New Size

                        s = TextRenderer.MeasureText(userstatus, lastmessagefont)
                        point = New System.Drawing.Point(textHeightLocation.X + measurement0.Width + Convert.ToInt32(s.Width) + 2, textHeightLocation.Y + 4)

                    End If

                    ' Chat rooms off the recent tab show their member count. Any count of one or
                    ' fewer uses the singular word, so 0 shows "0 Member".
                    If textcell.Tag.Equals("CU") AndAlso Not RECENT_TAB_SELECTED Then

                        If textcell.chatroomUserscount > 1 Then
                            TextRenderer.DrawText(e.Graphics, textcell.chatroomUserscount & " " & ChangeLanguageForText("Members"), lastmessagefont, point, clr)
                        Else
                            TextRenderer.DrawText(e.Graphics, textcell.chatroomUserscount & " " & ChangeLanguageForText("Member"), lastmessagefont, point, clr)
                        End If

                    End If

                    ' A non-blank name shows the last message on the recent tab, otherwise the
                    ' secondary text pic.
                    If Not name.Trim.Equals("") Then


                        If RECENT_TAB_SELECTED AndAlso Not textcell.LastMessage.Equals("") AndAlso Not search Then

                            ' An unread message is drawn in orange, 5 pixels right when a device
                            ' icon shows and 5 pixels left otherwise.
                            If textcell.NewMessage Then

                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                    point = New Point(point.X + 5, point.Y)
                                Else
                                    point = New Point(point.X - 5, point.Y)
                                End If

                                TextRenderer.DrawText(e.Graphics, " " & name, lastmessagefont, point, lastmessagecolor)  'Draw Last Message Text

                            ElseIf bubbleimage IsNot Nothing Then

                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then

                                    bubx = 50

                                Else

                                    bubx = 37
                                End If
                                If Not textcell.Tag.Equals("A") Then

                                    If bubbleimage.Height >= 9 Then
                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 5, 6, 8)
                                    Else
                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 7, 5, 5)
                                    End If
                                End If


                                TextRenderer.DrawText(e.Graphics, " " & name, lastmessagefont, point, clr)

                            Else


                                point = New Point(point.X - 5, point.Y)
                                TextRenderer.DrawText(e.Graphics, " " & name, lastmessagefont, point, clr)

                            End If

                        Else
                            ' Outside the recent-tab case, the secondary text follows the name
                            ' with a leading space.
                            TextRenderer.DrawText(e.Graphics, " " & pic, lastmessagefont, point, clr)

                        End If
                    End If

                Else

                    ' Two-line layout, used with photos or in search. NoPrefix keeps "&" literal
                    ' and WordEllipsis trims overflow. On the recent tab with the filter grid
                    ' hidden, right-to-left text is drawn right to left.
                    Dim flags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordEllipsis
                    If RECENT_TAB_SELECTED AndAlso Not dgvFilterUsers.Visible AndAlso IsRTL(name, False) Then
                        flags = flags Or TextFormatFlags.RightToLeft
                    End If
                    ' The second line's box sits 22 pixels below the name, is 28 pixels tall and
                    ' is 70 pixels narrower than the grid. A device icon pushes it 28 pixels in,
                    ' or 15 for away users.
                    Dim rect As New Rectangle(textHeightLocation.X + 12, textHeightLocation.Y + 22, dgv.Width - 70, 28)
                    If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing Then
                        rect = New Rectangle(textHeightLocation.X + 28, textHeightLocation.Y + 22, dgv.Width - 70, 28)

                        If isAway Then
                            rect = New Rectangle(textHeightLocation.X + 15, textHeightLocation.Y + 22, dgv.Width - 70, 28)
                        End If


                    End If
                    ' point anchors the second line for the tag branches below, 13 pixels in and
                    ' 20 below the name.
                    Dim point As New Point(textHeightLocation.X + 13, textHeightLocation.Y + 20)


                    ' Away users and plain online or offline statuses take this path for non-group
                    ' tags, and Exit Try ends the paint after drawing. Group tags fall through to
                    ' the tag branches further down.
                    If isAway OrElse userstatus.Equals(ChangeLanguageForText("Online")) OrElse userstatus.Equals(ChangeLanguageForText("Offline")) Then


                        If Not textcell.Tag.Equals("CU") AndAlso Not textcell.Tag.Equals("CG") AndAlso Not textcell.Tag.Equals("GC") Then

                            ' OrElse binds looser than AndAlso, so this holds for a measured width
                            ' of 134 alone, or for 145 only when the grid is wider than 255 and
                            ' the text is shorter than 25. A width of 145 in a 240-pixel grid
                            ' fails.
                            If CInt(Math.Truncate(verificationlength.Width)) = 134 OrElse CInt(Math.Truncate(verificationlength.Width)) = 145 AndAlso dgv.Width > 255 AndAlso verificationlength.Height < 25 Then


                                ' Grids narrower than 216 pull the box to 13 in and 17 down.
                                ' Scrolling grids with the 145 width push it to 27 in and 23 down.
                                If dgv.Width < 216 Then

                                    rect = New Rectangle(textHeightLocation.X + 13, textHeightLocation.Y + 17, dgv.Width - 70, 28)

                                ElseIf dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) AndAlso CInt(Math.Truncate(verificationlength.Width)) = 145 Then

                                    rect = New Rectangle(textHeightLocation.X + 27, textHeightLocation.Y + 23, dgv.Width - 70, 28)
                                End If

                                If RECENT_TAB_SELECTED AndAlso Not textcell.LastMessage.Equals("") AndAlso Not search Then


                                    If textcell.NewMessage Then

                                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                            point = New Point(point.X + 5, point.Y)
                                        Else
                                            point = New Point(point.X - 5, point.Y)
                                        End If


                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, lastmessagecolor, flags)

                                    ElseIf bubbleimage IsNot Nothing Then


                                        ' The bullet is drawn unscaled at (50, 27) in the cell,
                                        ' beside the last message.
                                        e.Graphics.DrawImageUnscaled(bubbleimage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                    Else

                                        point = New Point(point.X - 5, point.Y)
                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                    End If
                                Else
                                    ' Off the recent tab, or without a last message, the secondary
                                    ' text fills the box.
                                    TextRenderer.DrawText(e.Graphics, pic, lastmessagefont, rect, clr, flags)

                                End If
                            Else


                                ' For other measured widths on the recent tab, each case rebuilds
                                ' rect for its own icon arrangement before drawing.
                                If RECENT_TAB_SELECTED AndAlso Not textcell.LastMessage.Equals("") AndAlso Not search Then


                                    If newlinestatus Then
                                        rect = New Rectangle(textHeightLocation.X + 13, textHeightLocation.Y + 24, dgv.Width - 70, 28)
                                    End If


                                    ' Unread messages start 28 pixels in with a device icon and 14
                                    ' without, 21 below the name.
                                    If textcell.NewMessage Then

                                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                            rect = New Rectangle(textHeightLocation.X + 28, textHeightLocation.Y + 21, dgv.Width - 70, 28)

                                        Else
                                            rect = New Rectangle(textHeightLocation.X + 14, textHeightLocation.Y + 21, dgv.Width - 70, 28)

                                        End If

                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, lastmessagecolor, flags)


                                    ElseIf bubbleimage IsNot Nothing Then

                                        ' With a bullet, the text box starts 22 pixels in unless a
                                        ' case below replaces it.
                                        rect = New Rectangle(textHeightLocation.X + 22, textHeightLocation.Y + 21, dgv.Width - 70, 28)

                                        If newlinestatus Then

                                            rect = New Rectangle(textHeightLocation.X + 22, textHeightLocation.Y + 23, dgv.Width - 70, 28)

                                            If bubbleimage.Height >= 9 Then
                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 63, e.CellBounds.Y + 24, bubbleimage.Width, bubbleimage.Height)
                                                rect = New Rectangle(textHeightLocation.X + 25, textHeightLocation.Y + 24, dgv.Width - 70, 28)
                                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)
                                            Else

                                                If bubbleimage.Height >= 9 Then
                                                    e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 63, e.CellBounds.Y + 27, bubbleimage.Width, bubbleimage.Height)
                                                Else
                                                    e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 63, e.CellBounds.Y + 29, 5, 5)
                                                End If
                                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                            End If

                                        Else

                                            ' A bullet at least 9 pixels tall for away or offline
                                            ' users sits 70 pixels in, or 85 with a device icon.
                                            ' It is 3 pixels lower when its width is not 7.
                                            If bubbleimage.Height >= 9 Then
                                                If textcell.status = OM.User.UserStatus.Away OrElse textcell.status = OM.User.UserStatus.Offline Then

                                                    If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then

                                                        bubx = 85

                                                    Else
                                                        bubx = 70


                                                    End If

                                                    If bubbleimage.Width = 7 Then
                                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx + 2, e.CellBounds.Y + 29, bubbleimage.Width, bubbleimage.Height)
                                                        rect = New Rectangle(textHeightLocation.X + 28, textHeightLocation.Y + 21, dgv.Width - 70, 28)
                                                    Else
                                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx + 2, e.CellBounds.Y + 32, bubbleimage.Width, bubbleimage.Height)
                                                        rect = New Rectangle(textHeightLocation.X + 28, textHeightLocation.Y + 21, dgv.Width - 70, 28)
                                                    End If

                                                Else
                                                    ' Other statuses place the bullet at 70 or 87 pixels
                                                    ' in. The shared _bubbledash flag drops it one pixel
                                                    ' once and is then cleared, so later paints use Y
                                                    ' 30.
                                                    If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then

                                                        bubx = 87

                                                    Else
                                                        bubx = 70

                                                    End If
                                                    If _bubbledash Then
                                                        _bubbledash = False
                                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 31, bubbleimage.Width, bubbleimage.Height)

                                                    Else
                                                        e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 30, bubbleimage.Width, bubbleimage.Height)


                                                    End If

                                                End If

                                                ' The text box then starts after the bullet, 27
                                                ' pixels in or 43 with a device icon, 23 below the
                                                ' name.
                                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then

                                                    bubx = 43

                                                Else

                                                    bubx = 27
                                                End If
                                                rect = New Rectangle(textHeightLocation.X + bubx, textHeightLocation.Y + 23, dgv.Width - 70, 28)

                                            Else

                                                ' A bullet shorter than 9 pixels is drawn at 5 by 5,
                                                ' 72 pixels in, with the text 25 in.
                                                rect = New Rectangle(textHeightLocation.X + 25, textHeightLocation.Y + 19, dgv.Width - 70, 28)
                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 72, e.CellBounds.Y + 31, 5, 5)

                                            End If

                                            TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                        End If
                                    Else
                                        ' Without an unread message or a bullet, text starts 15
                                        ' in, or 28 when a device icon shows for a user who is not
                                        ' away.
                                        If Not newlinestatus Then
                                            rect = New Rectangle(textHeightLocation.X + 15, textHeightLocation.Y + 22, dgv.Width - 70, 28)
                                        End If
                                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                            rect = New Rectangle(textHeightLocation.X + 28, textHeightLocation.Y + 22, dgv.Width - 70, 28)

                                        End If
                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                    End If
                                Else
                                    TextRenderer.DrawText(e.Graphics, pic, lastmessagefont, rect, clr, flags)

                                End If
                            End If

                            ' Exit Try jumps past the tag branches below, and the Using block
                            ' still disposes the fonts.
                            Exit Try

                        End If

                    End If

                    ' Users with nothing else to show draw pic in the light status colour; pic
                    ' holds the status text whenever name was empty.
                    If String.IsNullOrEmpty(name) AndAlso Not textcell.Tag.Equals("CU") AndAlso Not textcell.Tag.Equals("CG") AndAlso Not textcell.Tag.Equals("GC") Then

                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing Then
                            point = New Point(textHeightLocation.X + 27, textHeightLocation.Y + 22)

                        Else
                            point = New Point(textHeightLocation.X + 12, textHeightLocation.Y + 22)

                        End If

                        TextRenderer.DrawText(e.Graphics, pic, lastmessagefont, point, lightcolor)

                    ElseIf textcell.Tag.Equals("CU") OrElse textcell.Tag.Equals("CG") Then

                        point = New Point(textHeightLocation.X + 3, textHeightLocation.Y + 20)

                        If RECENT_TAB_SELECTED AndAlso Not textcell.LastMessage.Equals("") AndAlso Not search Then


                            If textcell.NewMessage Then

                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                    point = New Point(textHeightLocation.X + 13, textHeightLocation.Y + 20)

                                    ' With a device icon, unread text moves 10 pixels right, but
                                    ' rows with a chat room id return to 3 pixels in.
                                    If Not textcell.chatroomid.Equals("") Then
                                        point = New Point(textHeightLocation.X + 3, textHeightLocation.Y + 20)
                                    End If
                                End If

                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, lastmessagecolor)

                            ElseIf bubbleimage IsNot Nothing Then

                                e.Graphics.DrawImageUnscaled(bubbleimage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, clr)

                            Else
                                point = New Point(textHeightLocation.X, textHeightLocation.Y + 20)
                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, clr)

                            End If

                        Else
                            If textcell.chatroomUserscount > 1 Then
                                TextRenderer.DrawText(e.Graphics, textcell.chatroomUserscount & " " & ChangeLanguageForText("Members"), lastmessagefont, point, clr)
                            Else
                                TextRenderer.DrawText(e.Graphics, textcell.chatroomUserscount & " " & ChangeLanguageForText("Member"), lastmessagefont, point, clr)
                            End If


                        End If

                    ElseIf textcell.Tag.Equals("GC") Then

                        point = New Point(textHeightLocation.X + 3, textHeightLocation.Y + 20)

                        ' "GC" rows draw a second line only on the recent tab outside search, and
                        ' have none in other views.
                        If RECENT_TAB_SELECTED AndAlso Not search Then

                            If textcell.NewMessage Then

                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                    point = New Point(textHeightLocation.X + 13, textHeightLocation.Y + 20)
                                End If

                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, lastmessagecolor)

                            ElseIf bubbleimage IsNot Nothing Then

                                e.Graphics.DrawImageUnscaled(bubbleimage, e.CellBounds.X + 50, e.CellBounds.Y + 27)
                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, clr)

                            Else

                                point = New Point(textHeightLocation.X, textHeightLocation.Y + 20)
                                TextRenderer.DrawText(e.Graphics, name, lastmessagefont, point, clr)

                            End If

                        End If


                    Else

                        ' The remaining rows carry a custom status. Offline users go to the final
                        ' branch, which draws pic or, when pic is empty, name.
                        If Not textcell.status = OM.User.UserStatus.Offline Then

                            Dim extend = ""
                            ' The trailing space makes the measured status width include the gap
                            ' before the following text.
                            userstatus = $"{userstatus} "

                            Dim mesruser As Size
                            mesruser = TextRenderer.MeasureText(userstatus, lastmessagefont)

                            ' When the measured width plus the status width equals 134, the line
                            ' drops 4 pixels.
                            If CInt(Math.Truncate(verificationlength.Width)) + Convert.ToInt32(mesruser.Width) = 134 Then
                                point = New Point(point.X, point.Y + 4)
                            End If
                            ' rect spans the whole cell width from the status position and is 40
                            ' pixels tall.
                            rect = New Rectangle(point.X, point.Y, e.CellBounds.Width, 40)

                            ' GetStatusPadding supplies the prefix drawn before pic when the last
                            ' message is not shown.
                            extend = GetStatusPadding(userstatus, point, dgv, mesruser, lastmessagefont)


                            ' The status itself is drawn only off the recent tab or in search, 14
                            ' pixels further in when a device icon is present.
                            If Not RECENT_TAB_SELECTED OrElse search Then

                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing Then
                                    point = New Point(point.X + 14, point.Y + 2)
                                Else
                                    point = New Point(point.X, point.Y + 3)
                                End If
                                TextRenderer.DrawText(e.Graphics, userstatus, lastmessagefont, point, lightcolor)
                            End If

                            Dim pstatus = New Point(point.X + mesruser.Width, point.Y)


                            If RECENT_TAB_SELECTED AndAlso Not textcell.LastMessage.Equals("") AndAlso Not search Then

                                ' Acknowledgement chats get the 16-pixel icon in the cell's
                                ' top-right corner.
                                If textcell.IsAcknowledgement Then
                                    e.Graphics.DrawImageUnscaled(My.Resources.ack_icon1, e.CellBounds.Left + e.CellBounds.Width - 25, e.CellBounds.Top + 1, 16, 16)

                                End If

                                ' Unread messages are drawn in orange in the tall box, shifted 18
                                ' pixels right and 2 down for a device icon on a user who is not
                                ' away.
                                If textcell.NewMessage Then

                                    rect = New Rectangle(rect.X, rect.Y, rect.Width, rect.Height)

                                    If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then

                                        rect = New Rectangle(rect.X + 18, rect.Y + 2, rect.Width, rect.Height)

                                    End If

                                    TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, lastmessagecolor, flags)

                                Else


                                    ' Read messages start 9 pixels left of the status position,
                                    ' and each bullet case then moves the box right past the
                                    ' bullet.
                                    rect = New Rectangle(rect.X - 9, rect.Y, rect.Width, rect.Height)


                                    If bubbleimage IsNot Nothing Then

                                        ' "A" rows draw the bullet at 10 by 12 and move the text
                                        ' 14 pixels right.
                                        If textcell.Tag.Equals("A") Then

                                            rect = New Rectangle(rect.X + 14, rect.Y, rect.Width, rect.Height)

                                            e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 60, e.CellBounds.Y + 25, 10, 12)
                                            TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                        ElseIf newlinestatus Then
                                            rect = New Rectangle(rect.X + 28, rect.Y + 4, rect.Width, rect.Height)

                                            If bubbleimage.Height >= 9 Then

                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 63, e.CellBounds.Y + 27, bubbleimage.Width, bubbleimage.Height)
                                            Else
                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + 63, e.CellBounds.Y + 27, 5, 5)

                                            End If
                                            TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                        Else

                                            ' Other bullets push the text 20 pixels right. A tall
                                            ' bullet sits 72 pixels in, or 86 with a device icon,
                                            ' and the box rises 4 when the measured width is
                                            ' exactly 134 for a user who is not offline.
                                            rect = New Rectangle(rect.X + 20, rect.Y + 2, rect.Width, rect.Height)

                                            If bubbleimage.Height >= 9 Then

                                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway Then
                                                    rect = New Rectangle(rect.X + 18, rect.Y, rect.Width, rect.Height)

                                                    If textcell.status <> OM.User.UserStatus.Offline AndAlso verificationlength.Width = 134 Then

                                                        rect = New Rectangle(rect.X, rect.Y - 4, rect.Width, rect.Height)
                                                    End If

                                                    bubx = 86
                                                Else

                                                    If textcell.status <> OM.User.UserStatus.Offline AndAlso verificationlength.Width = 134 Then

                                                        rect = New Rectangle(rect.X + 5, rect.Y - 4, rect.Width, rect.Height)
                                                    Else

                                                        rect = New Rectangle(rect.X + 5, rect.Y, rect.Width, rect.Height)
                                                    End If
                                                    bubx = 72
                                                End If

                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 30, bubbleimage.Width, bubbleimage.Height)
                                            Else
                                                ' Short bullets are drawn 5 by 5, at 72 or 86 pixels
                                                ' in.
                                                bubx = If(IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso Not isAway, 86, 72)
                                                e.Graphics.DrawImage(bubbleimage, e.CellBounds.X + bubx, e.CellBounds.Y + 31, 5, 5)

                                            End If
                                            TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)

                                        End If

                                    Else
                                        ' Without a bullet the box moves 1 down and is then
                                        ' shifted right: 24 with a device icon, 11 without the
                                        ' IP-range feature, or 9 with the feature but no device
                                        ' image. It rises 3 for the measured width 134.
                                        rect = New Rectangle(rect.X, rect.Y + 1, rect.Width, rect.Height)


                                        If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso bubbleimage IsNot Nothing AndAlso Not isAway Then

                                            rect = New Rectangle(rect.X + 23, rect.Y + 1, rect.Width, rect.Height)

                                        ElseIf IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing AndAlso bubbleimage Is Nothing AndAlso Not isAway Then

                                            If verificationlength.Width = 134 Then
                                                rect = New Rectangle(rect.X + 24, rect.Y - 3, rect.Width, rect.Height)

                                            Else
                                                rect = New Rectangle(rect.X + 24, rect.Y + 2, rect.Width, rect.Height)

                                            End If


                                        ElseIf Not IS_ENABLED_IP_RANGE AndAlso bubbleimage Is Nothing Then

                                            If verificationlength.Width = 134 Then

                                                rect = New Rectangle(rect.X + 11, rect.Y - 3, rect.Width, rect.Height)
                                            Else

                                                rect = New Rectangle(rect.X + 11, rect.Y, rect.Width, rect.Height)


                                            End If

                                        ElseIf IS_ENABLED_IP_RANGE AndAlso bubbleimage Is Nothing AndAlso textcell.DeviceImage Is Nothing AndAlso Not isAway Then

                                            rect = New Rectangle(rect.X + 9, rect.Y + 2, rect.Width, rect.Height)

                                        End If

                                        TextRenderer.DrawText(e.Graphics, name, lastmessagefont, rect, clr, flags)
                                    End If

                                End If
                            Else
                                ' Off the recent tab, the status padding and secondary text are
                                ' drawn, 17 pixels in with a device icon.
                                If IS_ENABLED_IP_RANGE AndAlso textcell.DeviceImage IsNot Nothing Then
                                    rect = New Rectangle(rect.X + 17, rect.Y + 1, rect.Width, rect.Height)

                                Else
                                    rect = New Rectangle(rect.X, rect.Y + 3, rect.Width, rect.Height)
                                End If
                                TextRenderer.DrawText(e.Graphics, extend & pic, lastmessagefont, rect, clr, flags)

                            End If

                        Else

                            ' Offline users show the secondary text, falling back to name when pic
                            ' is empty.
                            If Not String.IsNullOrEmpty(name) Then


                                Dim pnt = New Point(point.X, point.Y)

                                If pic.Equals("") Then
                                    pic = name
                                End If
                                TextRenderer.DrawText(e.Graphics, pic, lastmessagefont, pnt, clr)

                            End If
                        End If

                    End If
                End If

            Else

                ' Header rows reuse the template's dashed selection background when marked or
                ' selected.
                If textcell.mrow OrElse dgv(e.ColumnIndex, e.RowIndex).Selected Then

                    Using p As Pen = New Pen(Template.ROW_SEL_BG_DOT_COLOR)
                        p.DashStyle = Template.ROW_DASH_STYLE
                        Using b As Brush = New LinearGradientBrush(e.CellBounds, Template.ROW_SEL_BG_COLOR, Template.ROW_SEL_BG_COLOR, LinearGradientMode.Vertical)
                            e.Graphics.DrawRectangle(p, New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height - 1))
                            e.Graphics.FillRectangle(b, New Rectangle(e.CellBounds.X + 1, e.CellBounds.Y + 1, e.CellBounds.Width - 2, e.CellBounds.Height - 2))
                        End Using
                    End Using

                End If

                ' The expand image sits 2 pixels lower when the header is expanded.
                If textcell.Expand Then
                    e.Graphics.DrawImage(textcell.Image, e.CellBounds.X + 5, e.CellBounds.Y + 5, 12, 12)
                Else
                    e.Graphics.DrawImage(textcell.Image, e.CellBounds.X + 5, e.CellBounds.Y + 3, 12, 12)
                End If

                If Not tip Is Nothing Then

                    ' "C" headers show an add icon when chat room creation is enabled. It is blue
                    ' while the tooltip is active and faded by opacityvalue, and both the resource
                    ' bitmap and the faded copy are disposed after drawing.
                    If textcell.Tag = "C" AndAlso ENABLED_CREATE_CHATROOM Then

                        If tip.Active Then

                            Using src As Bitmap = My.Resources.add2_blue, img As Image = OM.Common.Modcommon.ChangeOpacity(src, opacityvalue)
                                e.Graphics.DrawImageUnscaled(img, e.CellBounds.Left + e.CellBounds.Width - 25, e.CellBounds.Top + 1, 16, 16)
                            End Using
                        Else

                            Using src As Bitmap = My.Resources.add2, img As Image = OM.Common.Modcommon.ChangeOpacity(src, opacityvalue)
                                e.Graphics.DrawImageUnscaled(img, e.CellBounds.Left + e.CellBounds.Width - 25, e.CellBounds.Top + 1, 16, 16)
                            End Using


                        End If
                    End If
                End If

                ' Two leading spaces indent the trimmed caption.
                txt = "  " & txt.Trim()
                Dim drawTextLocation As Point
                Dim groupxpos As Integer

                If HIDE_PHOTO AndAlso Not search Then
                    groupxpos = 10
                Else
                    groupxpos = 10
                End If

                ' Both layouts start headers 10 pixels in. A 60-pixel header puts the text at Y +
                ' 15 - 5 = Y + 10.
                drawTextLocation = New Point(e.CellBounds.X + groupxpos, e.CellBounds.Y + (e.CellBounds.Height / 4) - 5)


                ' Headers tagged "O" use the offline group colour, and all others use the normal
                ' group colour.
                If dgv.Item(e.ColumnIndex, e.RowIndex).Tag = "O" Then
                    TextRenderer.DrawText(e.Graphics, txt, usernamefont, drawTextLocation, Template.ROW_OFFINE_GROUP_FORE_COLOR, TextFormatFlags.NoPrefix)
                Else
                    TextRenderer.DrawText(e.Graphics, txt, usernamefont, drawTextLocation, Template.ROW_GROUP_FORE_COLOR, TextFormatFlags.NoPrefix)
                End If
              
            End If
            End Using


        Catch ex As Exception
            ' Any failure while painting is logged and the rest of the cell is left unpainted. The
            ' fonts are already disposed by the Using block.
            LogData(ex)

        End Try
    End Sub

End Class
