' Collapses and expands the user groups in the dgvUsers grid by moving rows between userstable,
' which backs the grid, and Hideuserstable, which holds hidden rows until they are brought back.
' CollapseAllUserInDataTable and ExpandAllUserInDataTable mirror each other. Both pick the
' favorites groups or the full group list by tab, record each group in HideGroupHelper, and move
' rows whose cellgrid key carries the group name and a user-type token, then recount, resort and
' restore the scroll position. HideUserRow hides a single group, either through the table path or,
' while dgvFilterUsers is shown, by hiding grid rows directly, and saves the hidden groups as a
' HideGroups setting.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.IO.File
Imports System.Timers
Imports System.Web
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.Common.Func
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports TortaTro.Modcommon
Imports Newtonsoft.Json

Partial Public Class frmUsers
    Inherits Form

#Region "Expand Collapse"

#Region "Collapse Functions"
    ''' <summary>
    ''' Moves the user rows of each group (those carrying an OU, U or CU token) from userstable into
    ''' Hideuserstable, leaving rows without those tokens in place. Binding is suspended for the
    ''' whole move so the grid does not redraw on each deletion. The first displayed row is saved
    ''' first and reapplied after the sort.
    ''' </summary>
    Private Sub CollapseAllUserInDataTable()
        Dim currencyManager1 As CurrencyManager = CType(BindingContext(dgvUsers.DataSource), CurrencyManager)
        Try
            currencyManager1.SuspendBinding()
            Dim scrolltoindex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            ' Both tables get cellgrid as primary key, set together only when userstable has none
            ' yet. CopyToDataTable with a LoadOption merges incoming rows by primary key, so a row
            ' already in the target is updated rather than added twice.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = {Hideuserstable.Columns("cellgrid")}
            End If
            ' Favorites view (neither the all-users nor the recent tab): hide Favorites and each
            ' custom group. Otherwise hide every group from the user service, plus Offline Users
            ' and Chat Rooms.
            If Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                HideGroupHelper.AddGroup("Favorites")
                'Filter Favourites or normal favourites
                Dim row As DataRow() = (From r As DataRow In userstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Favorites" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                If row.Length > 0 Then
                    ' Copy then delete moves the rows. AcceptChanges must follow before the next
                    ' query, since reading Field from a row still marked Deleted throws, and each
                    ' later query scans every row of userstable.
                    row.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    row.ToList().ForEach(Sub(r) r.Delete())
                    userstable.AcceptChanges()
                End If
                ' Custom groups are matched by their customgroupname cell rather than by the group
                ' name inside the cellgrid key.
                Dim GroupInfoList As List(Of CustomGroup) = OMDB.GetCustomGroups
                If GroupInfoList.Count > 0 Then
                    For Each groupInfo As CustomGroup In GroupInfoList
                        HideGroupHelper.AddGroup(groupInfo.CustomGroupName)
                        Dim row1 As DataRow() = (From r As DataRow In userstable.AsEnumerable Where CellField(r, "customgroupname") = groupInfo.CustomGroupName And (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR))).ToArray
                        If row1.Length > 0 Then
                            row1.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                            row1.ToList().ForEach(Sub(r) r.Delete())
                            userstable.AcceptChanges()
                        End If
                    Next
                End If
            Else
                Dim groupinfoList As List(Of GroupInfo) = UserServices.GetGroupList()
                For Each groupInfo As GroupInfo In groupinfoList
                    ' Offline Users is never put in HideGroupHelper; its collapsed state lives in
                    ' _hideofflineusers, set below.
                    If groupInfo.Groupname.Equals("Offline Users") = False Then
                        HideGroupHelper.AddGroup(groupInfo.Groupname)
                    End If
                    Dim row As DataRow() = (From r As DataRow In userstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & groupInfo.Groupname & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                    If row.Length > 0 Then
                        row.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                        row.ToList().ForEach(Sub(r) r.Delete())
                        userstable.AcceptChanges()
                    End If
                Next
                _hideofflineusers = True
                ' Offline group rows are moved only when they carry the OU token.
                Dim offLineRow As DataRow() = (From r As DataRow In userstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Offline Users" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR))).ToArray
                If offLineRow.Length > 0 Then
                    offLineRow.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    offLineRow.ToList().ForEach(Sub(r) r.Delete())
                    userstable.AcceptChanges()
                End If
                'Chat Rooms
                HideGroupHelper.AddGroup("Chat Rooms")
                ' Chat Rooms rows are moved only with the CU token. Their deletions are committed
                ' by the AcceptChanges calls after the branch.
                Dim row4 As DataRow() = (From r As DataRow In userstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Chat Rooms" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                If row4.Length > 0 Then
                    row4.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    row4.ToList().ForEach(Sub(r) r.Delete())
                End If
            End If
            ' Commits the moves on both tables so no rows marked Deleted remain when the grid is
            ' recounted and resorted.
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            ' Scroll restore has its own handler so a failure there is only logged and the rest
            ' still runs. Index 0 is skipped since it is already the top; with 40 rows and a saved
            ' index of 25, row 25 becomes the first shown again.
            Try
                If scrolltoindex > 0 Then
                    If userstable.Rows.Count >= scrolltoindex Then
                        dgvUsers.FirstDisplayedScrollingRowIndex = scrolltoindex
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            currencyManager1.ResumeBinding()
        Catch ex As Exception
            LogData(ex)
        Finally
            ' The Finally block resumes binding even after a logged exception, so the grid is not
            ' left suspended.
            currencyManager1.ResumeBinding()
        End Try
    End Sub
#End Region

#Region "Expand Functions"

    ''' <summary>
    ''' Reverses CollapseAllUserInDataTable. It moves each group's hidden rows from Hideuserstable
    ''' back into userstable and removes the group from HideGroupHelper, with the same suspended
    ''' binding and scroll restore.
    ''' </summary>
    Private Sub ExpandAllUserInDataTable()
        Dim currencyManager1 As CurrencyManager = CType(BindingContext(dgvUsers.DataSource), CurrencyManager)
        Try
            currencyManager1.SuspendBinding()
            Dim scrolltoindex As Integer = dgvUsers.FirstDisplayedScrollingRowIndex
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = {Hideuserstable.Columns("cellgrid")}
            End If
            If Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then
                'Favorites
                HideGroupHelper.RemoveGroup("Favorites")
                Dim Row As DataRow() = (From r As DataRow In Hideuserstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Favorites" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                If Row.Length > 0 Then
                    ' Upsert writes the incoming values to the current version, so a row already
                    ' in userstable under the same cellgrid key is overwritten instead of
                    ' duplicated.
                    Row.CopyToDataTable(userstable, LoadOption.Upsert)
                    Row.ToList().ForEach(Sub(r) r.Delete())
                End If
                ' Committing Hideuserstable removes the deleted rows, so the custom-group queries
                ' below never read a row still marked Deleted.
                userstable.AcceptChanges()
                Hideuserstable.AcceptChanges()

                'Custom Favorites
                Dim GroupInfoList As List(Of CustomGroup) = OMDB.GetCustomGroups
                If GroupInfoList.Count > 0 Then
                    For Each groupInfo As CustomGroup In GroupInfoList
                        HideGroupHelper.RemoveGroup(groupInfo.CustomGroupName)
                        ' Matches on customgroupname just as the collapse did, so rows hidden per
                        ' custom group come back under that group.
                        Dim row1 As DataRow() = (From r As DataRow In Hideuserstable.AsEnumerable Where CellField(r, "customgroupname") = groupInfo.CustomGroupName And (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                        If row1.Length > 0 Then
                            row1.CopyToDataTable(userstable, LoadOption.Upsert)
                            row1.ToList().ForEach(Sub(r) r.Delete())
                            userstable.AcceptChanges()
                            Hideuserstable.AcceptChanges()
                        End If
                    Next
                End If
            Else
                Dim groupinfoList As List(Of GroupInfo) = UserServices.GetGroupList()
                For Each groupInfo As GroupInfo In groupinfoList
                    If groupInfo.Groupname.Equals("Offline Users") = False Then
                        HideGroupHelper.RemoveGroup(groupInfo.Groupname)
                    End If
                    Dim row As DataRow() = (From r As DataRow In Hideuserstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & groupInfo.Groupname & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "U" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                    If row.Length > 0 Then
                        row.CopyToDataTable(userstable, LoadOption.Upsert)
                        row.ToList().ForEach(Sub(r) r.Delete())
                        ' Only Hideuserstable is committed per group because only it is queried
                        ' again in this loop. The rows added to userstable are committed after the
                        ' branch.
                        Hideuserstable.AcceptChanges()
                    End If
                Next
                ' Clears the offline flag set by the collapse or by HideUserRow, then brings back
                ' the Offline Users rows.
                _hideofflineusers = False
                Dim offLineRow As DataRow() = (From r As DataRow In Hideuserstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Offline Users" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "OU" & TXTSEPARATOR))).ToArray
                If offLineRow.Length > 0 Then
                    offLineRow.CopyToDataTable(userstable, LoadOption.Upsert)
                    offLineRow.ToList().ForEach(Sub(r) r.Delete())
                End If
                ' Committed before the Chat Rooms query, which scans Hideuserstable again.
                Hideuserstable.AcceptChanges()
                'Chat Rooms
                HideGroupHelper.RemoveGroup("Chat Rooms")
                Dim row4 As DataRow() = (From r As DataRow In Hideuserstable.AsEnumerable Where r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "Chat Rooms" & TXTSEPARATOR) AndAlso (r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR) OrElse r.Field(Of String)("cellgrid").Contains(TXTSEPARATOR & "CU" & TXTSEPARATOR))).ToArray
                If row4.Length > 0 Then
                    row4.CopyToDataTable(userstable, LoadOption.Upsert)
                    row4.ToList().ForEach(Sub(r) r.Delete())
                End If
            End If
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()
            ChangeGridRowCount()
            SortGrid()
            Try
                If scrolltoindex > 0 Then
                    If userstable.Rows.Count >= scrolltoindex Then
                        dgvUsers.FirstDisplayedScrollingRowIndex = scrolltoindex
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            currencyManager1.ResumeBinding()
        Catch ex As Exception
            LogData(ex)
        Finally
            currencyManager1.ResumeBinding()
        End Try
    End Sub
#End Region

#End Region

#Region "Show Hide Group Function"

    ''' <summary>
    ''' Hides the group named by group. With dgvFilterUsers hidden, it records the group and hands
    ''' the row work to HideUserInDataTable. With it shown, it hides matching grid rows in place and
    ''' sets each matched cell's Expand to False. Errors are logged, and no value is returned.
    ''' </summary>
    Private Function HideUserRow(dgv As DataGridView, group As String)
        Dim rCoun As Integer = 0
        Dim SettingsList As New List(Of Settings)
        Try
            If dgvFilterUsers.Visible = False Then
                ' Offline Users is tracked by _hideofflineusers alone and is never added to
                ' HideGroupHelper or the saved settings.
                If group.Equals("Offline Users") Then
                    _hideofflineusers = True
                End If
                If HideGroupHelper.CheckGroupExists(group) = False AndAlso Not group.Equals("Offline Users") Then
                    HideGroupHelper.AddGroup(group)
                    ' The saved HideGroups value is taken from HideGroupHelper.GetGroups after
                    ' this group is added. It is saved only when the group was not already
                    ' recorded.
                    Dim setting As New Settings With {.Type = "HideGroups", .BigValue = (HideGroupHelper.GetGroups)}
                    SettingsList.Add(setting)
                    OMDB.SaveSettings(SettingsList)
                End If
                HideUserInDataTable(group)
            Else
                ' Online Users and Online UsersF are matched by the cell's Tag being U rather than
                ' by group name. The function exits after this loop, so the group-name loop below
                ' is skipped.
                If group = "Online Users" OrElse group = "Online UsersF" Then
                    For Each r As DataGridViewRow In dgv.Rows
                        ' rCoun tracks the row index alongside the For Each. The first column's
                        ' cell is read as a TextAndImageCell for its tag, group and User flag, and
                        ' only rows with the User flag set are hidden.
                        Dim textandimgcell As TextAndImageCell = dgv(0, rCoun)
                        If textandimgcell.Tag = "U" AndAlso textandimgcell.User Then
                            dgv.Rows(rCoun).Visible = False
                            ' Registration is checked on each matching row, so the group is added
                            ' and saved only while CheckGroupExists reports it absent.
                            If HideGroupHelper.CheckGroupExists(group) = False AndAlso Not group.Equals("Offline Users") Then
                                HideGroupHelper.AddGroup(group)
                                Dim setting As New Settings With {.Type = "HideGroups", .BigValue = (HideGroupHelper.GetGroups)}
                                SettingsList.Add(setting)
                                OMDB.SaveSettings(SettingsList)
                            End If
                            textandimgcell.Expand = False
                        End If
                        rCoun += 1
                    Next

                    Exit Function
                End If
                ' Other groups are matched by the cell's group name against group. Rows whose User
                ' flag is unset stay visible.
                For Each r As DataGridViewRow In dgv.Rows
                    Dim textandimgcell As TextAndImageCell = dgv(0, rCoun)
                    Dim strGroup As String = textandimgcell.GroupName
                    If SHOW_FAVOURITE_USERS = True AndAlso Not dgvFilterUsers.Visible AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED AndAlso Not textandimgcell.CustomGroupId.Equals("") Then
                        strGroup = textandimgcell.CustomChatGroupName
                    End If
                    If strGroup = group AndAlso textandimgcell.User Then
                        dgv.Rows(rCoun).Visible = False
                        If HideGroupHelper.CheckGroupExists(group) = False AndAlso Not group.Equals("Offline Users") Then
                            HideGroupHelper.AddGroup(group)
                            Dim setting As New Settings With {.Type = "HideGroups", .BigValue = (HideGroupHelper.GetGroups)}
                            SettingsList.Add(setting)
                            OMDB.SaveSettings(SettingsList)
                        End If
                        textandimgcell.Expand = False
                    End If
                    rCoun += 1
                Next
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

End Class
