' Moves the rows of one grid group between the table bound to dgvUsers (userstable) and the hidden
' table Hideuserstable, so a group header can be expanded or collapsed, and finds header rows by
' the text in their first cell. ExpandUserInDataTable and HideUserInDataTable mirror each other.
' Each picks the named group's rows with the same per-group filter, copies them into the other
' table keyed on the cellgrid column, and deletes them from the source. Each then commits both
' tables, re-counts, re-sorts and reselects, and restores the scroll position. Binding on dgvUsers
' is suspended for the whole move.
Imports System
Imports System.Web
Imports System.Data
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.Messaging
Imports System.Text.RegularExpressions
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.Serialization.Formatters.Binary
Imports OM
Imports OM.Common.Func
Imports OM.Common.Constants
Imports OM.Common.Enumeration
Imports System.Linq
Imports System.Web.UI.WebControls

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Group Header Row Index"
    ''' <summary>
    ''' Matches by substring, so a header whose first cell holds "Chat Rooms" plus other text is
    ''' still found; the topmost matching row wins, and no match gives -1.
    ''' </summary>
    Private Function GetChatRoomsIndex(ByVal dgv As DataGridView) As Integer
        Try
            Dim rw As DataGridViewRow = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Chat Rooms")).FirstOrDefault()
            If (rw IsNot Nothing) Then
                Return rw.Index
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Same substring search for a header containing "Groups"; the first such row from the top is
    ''' returned, or -1 when none matches.
    ''' </summary>
    Private Function GetCustomGroupIndex(ByVal dgv As DataGridView) As Integer
        Try
            Dim rw As DataGridViewRow = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Contains("Groups")).FirstOrDefault()
            If (rw IsNot Nothing) Then
                Return rw.Index
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
#End Region

#Region "Expand-Hide Grid Rows"
    ''' <summary>
    ''' Unlike the header helpers, this needs an exact, case-sensitive match of the first cell
    ''' against group, and it always searches dgvUsers; a missing row gives -1.
    ''' </summary>
    Private Function IsGroupRow(ByVal group As String) As Integer

        Try
            Try
                Dim rw As DataGridViewRow = dgvUsers.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString().Equals(group)).FirstOrDefault()
                If (rw IsNot Nothing) Then
                    Return rw.Index
                End If
            Catch ex As Exception
                ' An error during the row scan is reported as "not found" rather than logged.
                Return -1
            End Try
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function
    ''' <summary>
    ''' Moves the group's rows from Hideuserstable back into userstable. Example: expanding
    ''' "Favorites" with hidden rows whose OnlineStatus is 500 and 499 moves only the first; the
    ''' second stays hidden.
    ''' </summary>
    Private Function ExpandUserInDataTable(ByVal groupname As String)
        Dim cmr As CurrencyManager = Me.BindingContext(dgvUsers.DataSource)
        Try
            ' Suspending binding keeps the grid from reacting to each single row added or deleted;
            ' the Finally block resumes it even when a step throws.
            cmr.SuspendBinding()
            ' Saved before the tables change, so the user's scroll position can be put back after
            ' the re-sort.
            Dim pos As Integer = dgvUsers.FirstDisplayedScrollingRowIndex

            'CHECK PRIMARY KEYS ARE PRESENT IN DATATABLE, SO ROWS CANT BE DUPLICATED
            If userstable.PrimaryKey.Length = 0 Then
                ' Keys both tables on cellgrid. With a key, CopyToDataTable loads each row through
                ' that key, merging into an existing row with the same cellgrid instead of
                ' appending a duplicate. Only userstable is checked, so both keys are set together
                ' on first use.
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If

            If groupname.Equals("Offline Users") Then
                Dim QueryR = From r In Hideuserstable Where CellField(r, "UserStatus") = groupname Select r

                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    ' The copy must come before Delete, because a row marked deleted can no longer
                    ' have its values read.
                    Rows.CopyToDataTable(userstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    ' Delete only marks the rows; they leave Hideuserstable when AcceptChanges
                    ' runs below.
                    rowlist.ForEach(Sub(r) r.Delete())
                End If

            ElseIf groupname.Trim().Equals("Favorites") Then
                ' Favorites is the only group name compared after trimming, and membership depends
                ' on OnlineStatus being at least 500, not on UserStatus.
                Dim QueryR = From r In Hideuserstable Where Convert.ToInt32(CellField(r, "OnlineStatus")) >= 500 Select r

                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(userstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If

            ElseIf groupname.Equals("Chat Rooms") Then
                ' Chat rooms are picked by a UserType of 5 or more, whatever their status.
                Dim QueryR = From r In Hideuserstable Where Convert.ToInt64(CellField(r, "UserType")) >= 5 Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(userstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            ElseIf SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                ' When favourites are shown, the group is the custom group that the rows are listed under.
                Dim QueryR = From r In Hideuserstable Where CellField(r, "customgroupname") = groupname Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(userstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            Else
                ' Fallback: groupname is a status group. When OFFLINEUSER_SEPARATEGROUP is set, a
                ' row must also have OnlineStatus below 100, so a row in that status with
                ' OnlineStatus 150 is left where it is.
                Dim Rows As DataRow()
                If OFFLINEUSER_SEPARATEGROUP Then
                    Dim QueryR = From r In Hideuserstable Where Convert.ToInt64(CellField(r, "OnlineStatus")) < 100 AndAlso CellField(r, "UserStatus") = groupname Select r
                    Rows = QueryR.ToArray()
                Else
                    Dim QueryR = From r In Hideuserstable Where CellField(r, "UserStatus").Equals(groupname) Select r
                    Rows = QueryR.ToArray()
                End If
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(userstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            End If

            ' Committing both tables removes the deleted source rows and leaves the copied rows
            ' Unchanged, so the next expand or hide starts from clean row states.
            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()

            ' These calls run only after both tables are committed, so they see the final row
            ' sets.
            ChangeGridRowCount()
            SortGrid()
            ChangeUserSelection(groupname, True)

            Try
                ' Restores the saved top row only when it was past the first row and the table
                ' still has at least that many rows. For example, pos 12 with 30 rows scrolls back
                ' to row 12. A failure here is logged without abandoning the rest of the method.
                If pos > 0 AndAlso userstable.Rows.Count >= pos Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = pos
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            cmr.ResumeBinding()

        Catch ex As Exception
            LogData(ex)
        Finally
            cmr.ResumeBinding()
        End Try
    End Function
    ''' <summary>
    ''' Moves the group's rows from userstable into Hideuserstable using the same per-group filters
    ''' as ExpandUserInDataTable, so rows hidden under a name come back when that same name is
    ''' expanded.
    ''' </summary>
    Private Function HideUserInDataTable(ByVal groupname As String)
        Dim cmr As CurrencyManager = Me.BindingContext(dgvUsers.DataSource)
        Try
            cmr.SuspendBinding()
            Dim pos As Integer = dgvUsers.FirstDisplayedScrollingRowIndex

            'CHECK PRIMARY KEYS ARE PRESENT IN DATATABLE, SO ROWS CANT BE DUPLICATED
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If

            If groupname.Equals("Offline Users") Then
                Dim QueryR = From r In userstable Where CellField(r, "UserStatus") = groupname Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    ' A row already in Hideuserstable with the same cellgrid is merged by key
                    ' rather than added again.
                    Rows.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            ElseIf groupname.Trim().Equals("Favorites") Then
                Dim QueryR = From r In userstable Where Convert.ToInt64(CellField(r, "OnlineStatus")) >= 500 Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            ElseIf groupname.Equals("Chat Rooms") Then
                Dim QueryR = From r In userstable Where Convert.ToInt64(CellField(r, "UserType")) >= 5 Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            ElseIf SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                Dim QueryR = From r In userstable Where CellField(r, "customgroupname") = groupname Select r
                Dim Rows As DataRow() = QueryR.ToArray()
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(Hideuserstable, LoadOption.PreserveChanges)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())
                End If
            Else
                Dim Rows As DataRow()
                If OFFLINEUSER_SEPARATEGROUP Then
                    ' Same OnlineStatus below 100 restriction as in expand, so both methods select
                    ' the same rows for a given name while the flag is unchanged.
                    Dim QueryR = From r In userstable Where Convert.ToInt64(CellField(r, "OnlineStatus")) < 100 AndAlso CellField(r, "UserStatus") = groupname Select r
                    Rows = QueryR.ToArray()
                Else
                    Dim QueryR = From r In userstable Where CellField(r, "UserStatus").Equals(groupname) Select r
                    Rows = QueryR.ToArray()

                End If
                If Rows.Length > 0 Then
                    Rows.CopyToDataTable(Hideuserstable, LoadOption.Upsert)
                    Dim rowlist As List(Of DataRow) = Rows.ToList()
                    rowlist.ForEach(Sub(r) r.Delete())

                End If
            End If

            Hideuserstable.AcceptChanges()
            userstable.AcceptChanges()

            ChangeGridRowCount()
            SortGrid()
            ChangeUserSelection(groupname, True)

            Try
                ' After hiding, the table may hold fewer rows than pos, in which case the scroll
                ' position is left as the grid sets it.
                If pos > 0 AndAlso userstable.Rows.Count >= pos Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = pos
                End If
            Catch ex As Exception
                LogData(ex)
            End Try


            cmr.ResumeBinding()

        Catch ex As Exception
            LogData(ex)
        Finally
            cmr.ResumeBinding()
        End Try
    End Function

#End Region

End Class
