' A dialog for deleting stored message history, either all of it or only messages older than a
' chosen period. The OK label, Ctrl+O and the key handlers call OkClearHistory, which asks for
' confirmation and then calls DeleteLog with a cutoff date or DeleteAllLog. Both delete methods go
' through the month tables from OMLOGDB, and both log and rethrow errors, so a failure skips the
' final Close. The period items added in Load must stay in the same order as the index cases in
' OkClearHistory.
Imports System.Globalization
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO

Public Class frmClearHistory
#Region "Event"
#Region "Delete Log"
    ''' <summary>
    ''' Drops each month table and then the group chat user table. The sync message IDs are cleared
    ''' only after every drop succeeds; a failed drop skips them.
    ''' </summary>
    Private Sub DeleteAllLog()
        Try
            Dim logTableList = Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder()
            ' The tables are fetched in descending order and re-sorted ascending by
            ' MonthTableName, so deletion runs from the lowest name to the highest.
            Dim sortedLogTableList = logTableList.OrderBy(Function(t) t.MonthTableName).ToList()
            For Each logTable In sortedLogTableList

                Modcommon.OMLOGDB.DeleteLogTable(logTable.MonthTableName)
            Next
            Modcommon.OMLOGDB.DeleteLogTable("om_groupchat_user")


            ' Clear LastSyncMessageID
            Actions.ClearLastSyncMessageID()
            Actions.ClearChatRoomLastSyncMessageID()

        Catch ex As Exception
            LogData(ex)
            ' Rethrowing lets OkClearHistory's catch handle the error before Me.Close runs, so the
            ' dialog stays open after a failed delete.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Applies the same cutoff to every month table through DeleteLogbetweenDates, in ascending
    ''' name order.
    ''' </summary>
    Private Sub DeleteLog(ByVal fromdate As DateTime)
        Try
            Dim logTables As String = String.Empty
            Dim logTableList = Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder()
            Dim sortedLogTableList = logTableList.OrderBy(Function(t) t.MonthTableName).ToList()
            For Each logTable In sortedLogTableList
                Modcommon.OMLOGDB.DeleteLogbetweenDates(logTable.MonthTableName, fromdate)

            Next
            ' Group chat users are removed for the range before fromdate, not per month table.
            Modcommon.OMLOGDB.DeleteGroupChatUsers(DateTime.MinValue, fromdate)
        Catch ex As Exception
            ' Errors are logged and passed on, so the caller does not close the dialog.
            LogData(ex)
            Throw
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Disposing on close means a closed instance can't be shown again; a new form is needed each
    ''' time.
    ''' </summary>
    Private Sub frmClearHistory_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Escape closes the form, Ctrl+O confirms and Ctrl+C cancels. This is the same mapping as
    ''' ClearHistoryKeyDown.
    ''' </summary>
    Private Sub frmClearHistory_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                CloseClearHistory()
            End If
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.O
                        OkClearHistory()
                    Case Keys.C
                        CloseClearHistory()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmClearHistory_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        cboMonths.CBox.Items.Add((ChangeLanguageForText("1 month")))
        cboMonths.CBox.Items.Add((ChangeLanguageForText("3 months")))
        cboMonths.CBox.Items.Add((ChangeLanguageForText("6 months")))
        cboMonths.CBox.Items.Add((ChangeLanguageForText("1 Year")))

        ' Preselecting index 0 makes one month the default, so OkClearHistory's Select Case
        ' matches a case unless the item list changes.
        cboMonths.CBox.SelectedIndex = 0

        Me.lblTitle.Text = ChangeLanguageForText("Clear History - " & PRODUCT_NAME)
        Me.lblOkClearHistory.Text = ChangeLanguageForText("Ok")
        Me.lblCancelClearHistory.Text = ChangeLanguageForText("Cancel")
    End Sub

    Private Sub lblOkClearHistory_Click(sender As System.Object, e As System.EventArgs) Handles lblOkClearHistory.Click
        OkClearHistory()
    End Sub

    Private Sub OkClearHistory()
        Try

            If rdbClearMonth.Checked Then
                ' The confirmation text embeds the selected item's localized text, so the message
                ' always matches the chosen period.
                Dim result As DialogResult = MessageBox.Show(ChangeLanguageForText("Messages posted before") & " " & cboMonths.CBox.Text & " " & ChangeLanguageForText("will be deleted") & "." & vbNewLine & ChangeLanguageForText("Are you sure to continue?"), ChangeLanguageForText("Clear History"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                Dim st As String = Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

                If result = System.Windows.Forms.DialogResult.Yes Then
                    Dim d As DateTime = Nothing

                    ' Matches on the selected item position, so these cases must follow the
                    ' order of the items added in Load. An index that matches no case deletes
                    ' nothing, and the dialog still closes.
                    Select Case cboMonths.CBox.SelectedIndex
                        Case 0
                            ' DateTime.Today has a midnight time, so the cutoff is the start of a
                            ' day. AddMonths clamps to the month's length: the 31st minus one
                            ' month lands on the 30th when the earlier month has 30 days.
                            d = DateTime.Today.AddMonths(-1)
                            DeleteLog(d)

                        Case 1
                            d = DateTime.Today.AddMonths(-3)
                            DeleteLog(d)

                        Case 2
                            d = DateTime.Today.AddMonths(-6)
                            DeleteLog(d)

                        Case 3
                            ' Twelve months back matches the "1 Year" item, the fourth item added
                            ' in Load.
                            d = DateTime.Today.AddMonths(-12)
                            DeleteLog(d)

                    End Select
                End If
            Else
                Dim result As DialogResult = MessageBox.Show(ChangeLanguageForText("History will be fully deleted") & "." & vbNewLine & ChangeLanguageForText("Are you sure to continue?"), ChangeLanguageForText("Clear History"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If result = System.Windows.Forms.DialogResult.Yes Then
                    DeleteAllLog()
                    ' Runs only after DeleteAllLog returns without error, replacing the open log
                    ' view's body with a no-history notice.
                    frmViewLog.webViewLog.Document.Body.InnerHtml = ChangeLanguageForText("There is no Message History to display")
                End If
            End If
            ' Reached after Yes or No and after an unmatched index. Only an exception from a
            ' delete skips it.
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCancelClearHistory_Click(sender As System.Object, e As System.EventArgs) Handles lblCancelClearHistory.Click
        CloseClearHistory()
    End Sub

    ''' <summary>
    ''' Closing raises FormClosed, which disposes the form. Failures here are logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub CloseClearHistory()
        Try
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared key handler for both radio buttons. It uses the same mapping as the form's KeyDown,
    ''' so the shortcuts work while either button has focus.
    ''' </summary>
    Private Sub ClearHistoryKeyDown(e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                CloseClearHistory()
            End If
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.O
                        OkClearHistory()
                    Case Keys.C
                        CloseClearHistory()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub rdbClearAll_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles rdbClearAll.KeyDown
        ClearHistoryKeyDown(e)
    End Sub

    Private Sub rdbClearMonth_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles rdbClearMonth.KeyDown
        ClearHistoryKeyDown(e)
    End Sub
#End Region
End Class
