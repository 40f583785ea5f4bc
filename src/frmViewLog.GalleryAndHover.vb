' Drives the log viewer's gallery filter menu, its Central Log and My Log tabs, and the hover
' images on its toolbar labels. Clicking the gallery label opens a menu, and each menu item clears
' the other checks, checks itself and reloads the log through ShowSearchLog with its own pattern
' of Boolean flags. The two tab handlers share two private selection flags, which ResetTabSelected
' clears. Each tab handler then runs SearchFilter and sets the scope of the user dropdown.
' HaveFilterSearch reads five filter properties, which decides whether a repeated tab click
' reloads and whether CanAutoLoad allows automatic loading.
Imports OM.Common
Imports OM.OMDB.DTO

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    Private Sub lblGallery_Click(sender As Object, e As EventArgs) Handles lblGallery.Click
        Try
            ' The menu is anchored to the label and offset 30 pixels down, so it opens below the
            ' label instead of covering it.
            mnuGallery.Show(lblGallery, New System.Drawing.Point(0, 30))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuAll_Click(sender As Object, e As EventArgs) Handles mnuAll.Click
        Try
            ' Choosing the item that is already checked returns early, so the same view is not
            ' reloaded.
            If mnuAll.Checked Then Exit Sub
            ' The other checks are cleared through UnCheckGalleryMenu before this item is marked.
            UnCheckGalleryMenu(True)
            mnuAll.Checked = True
            ' Only the third argument differs from the Links item: here it is True, there it is
            ' False, while the eleventh is True in both.
            ShowSearchLog("", "ALL", True, False, "", False, "", False, False, False, True, False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuFiles_Click(sender As Object, e As EventArgs) Handles mnuFiles.Click
        Try
            If mnuFiles.Checked Then Exit Sub
            UnCheckGalleryMenu(True)
            mnuFiles.Checked = True
            ' Compared with All, the ninth argument becomes True and the eleventh becomes False,
            ' while the third stays True.
            ShowSearchLog("", "ALL", True, False, "", False, "", False, True, False, False, False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuLinks_Click(sender As Object, e As EventArgs) Handles mnuLinks.Click
        Try
            If mnuLinks.Checked Then Exit Sub
            UnCheckGalleryMenu(True)
            mnuLinks.Checked = True
            ShowSearchLog("", "ALL", False, False, "", False, "", False, False, False, True, False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuMedia_Click(sender As Object, e As EventArgs) Handles mnuMedia.Click
        Try
            If mnuMedia.Checked Then Exit Sub
            UnCheckGalleryMenu(True)
            mnuMedia.Checked = True
            ' Compared with All, the tenth argument becomes True and the eleventh becomes False.
            ShowSearchLog("", "ALL", True, False, "", False, "", False, False, True, False, False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuStarred_Click(sender As Object, e As EventArgs) Handles mnuStarred.Click
        Try
            If mnuStarred.Checked Then Exit Sub
            UnCheckGalleryMenu(True)
            mnuStarred.Checked = True
            ' The third argument is False, and among the last five flags only the thirteenth is
            ' True.
            ShowSearchLog("", "ALL", False, False, "", False, "", False, False, False, False, False, True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuVideo_Click(sender As Object, e As EventArgs) Handles mnuVideo.Click
        Try
            If mnuVideo.Checked Then Exit Sub
            UnCheckGalleryMenu(True)
            mnuVideo.Checked = True
            ' The third argument is False, and among the last five flags only the twelfth is True.
            ShowSearchLog("", "ALL", False, False, "", False, "", False, False, False, False, True, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        ' Each MouseHover handler sets an alternate image and the matching MouseLeave handler
        ' restores the normal one, so both are needed or the label stays highlighted.
        lblCloseSearch.Image = My.Resources.closegc1

    End Sub

    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc

    End Sub
    Private Sub lblSearchDown_MouseHover(sender As Object, e As EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.downarrow2_blue

    End Sub

    Private Sub lblSearchDown_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.downarrow2

    End Sub
    Private Sub lblSearchUp_MouseHover(sender As Object, e As EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.uparrow2_blue

    End Sub

    Private Sub lblSearchUp_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.uparrow2

    End Sub

    Private Sub lblDeleteLog_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteLog.MouseHover
        lblDeleteLog.Image = My.Resources.delete2_blue
    End Sub

    Private Sub lblDeleteLog_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteLog.MouseLeave
        lblDeleteLog.Image = My.Resources.delete2
    End Sub

    Private Sub lblGallery_MouseHover(sender As Object, e As EventArgs) Handles lblGallery.MouseHover
        lblGallery.Image = My.Resources.gallery3_b
    End Sub

    Private Sub lblGallery_MouseLeave(sender As Object, e As EventArgs) Handles lblGallery.MouseLeave
        lblGallery.Image = My.Resources.gallery3
    End Sub

    Private Sub lblPrintLog_MouseHover(sender As Object, e As EventArgs) Handles lblPrintLog.MouseHover
        lblPrintLog.Image = My.Resources.print_blue
    End Sub

    Private Sub lblPrintLog_MouseLeave(sender As Object, e As EventArgs) Handles lblPrintLog.MouseLeave
        lblPrintLog.Image = My.Resources.print_grey
    End Sub

    Private Sub lblSearchIcon_MouseHover(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseHover
        lblSearchIcon.Image = My.Resources.search_icon_3_blue

    End Sub

    Private Sub lblSearchIcon_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseLeave
        lblSearchIcon.Image = My.Resources.search_icon_3

    End Sub

    Private Sub ResetTabSelected()
        Try
            ' Both flags are cleared so that only the tab the caller marks next counts as
            ' selected.
            _isCentralLogTabSelected = False
            _isMyLogTabSelected = False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub lblCentralLog_Click(sender As Object, e As EventArgs) Handles lblCentralLog.Click
        Try
            ' Clicking the tab that is already selected does nothing, unless one of the five
            ' only-filters is set, in which case SearchFilter runs again.
            If _isCentralLogTabSelected AndAlso Not HaveFilterSearch() Then Exit Sub
            ResetTabSelected()
            _isCentralLogTabSelected = True
            ' Only the other tab is greyed here, and this method does not set the colour of the
            ' clicked label.
            lblMyLog.ForeColor = Color.Gray
            lblMyLog.Refresh()
            lblCentralLog.Refresh()
            SearchFilter()
            ' Role "M" without IS_ALL_USERS_CENTRAL_LOG gets AllUsers scope, while any other role,
            ' or "M" with that setting on, gets Team scope.
            If ExClient.Client.Role = "M" AndAlso Not Modcommon.IS_ALL_USERS_CENTRAL_LOG Then
                cboSearchUser.SearchType = UserSearchListDropdown.SearchTypeEnum.AllUsers
            Else
                cboSearchUser.SearchType = UserSearchListDropdown.SearchTypeEnum.Team
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblMyLog_Click(sender As Object, e As EventArgs) Handles lblMyLog.Click
        Try
            If _isMyLogTabSelected AndAlso Not HaveFilterSearch() Then Exit Sub
            ResetTabSelected()
            _isMyLogTabSelected = True
            lblCentralLog.ForeColor = Color.Gray
            lblMyLog.Refresh()
            lblCentralLog.Refresh()
            SearchFilter()
            ' My Log uses Team scope whatever the client's role.
            cboSearchUser.SearchType = UserSearchListDropdown.SearchTypeEnum.Team
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Function HaveFilterSearch() As Boolean
        ' Returns True as soon as any one of the five only-filters is set, for example when only
        ' IsVideoOnly is True.
        Return IsLinkOnly OrElse IsMediaOnly OrElse IsFileOnly OrElse IsStarOnly OrElse IsVideoOnly
    End Function
    Private Function CanAutoLoad() As Boolean
        Dim ret As Boolean
        Try
            ' Auto-loading needs both no search text and no filter. If IsSearchTextAvailable
            ' throws, ret keeps its default of False, so auto-loading is off.
            ret = Not IsSearchTextAvailable() AndAlso Not HaveFilterSearch()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return ret
    End Function
End Class
