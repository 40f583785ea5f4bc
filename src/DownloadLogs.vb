' A dialog that lets the user pick how far back to download history from the server, starts that
' download, then shows its progress and outcome. On load it fills the range combo box, and the
' Process click maps the chosen item to a month count passed to RequestDownloadLogs. Progress and
' status updates come in through UpdateProgressBar, ChangeProgressTitle and DownloadFileCompleted,
' which post to the form's UI thread with BeginInvoke so they can be called from any thread.
' OnChangeProgressTitle swaps the visible panel and buttons for each status. Ok closes the dialog
' and refreshes the main view, and Cancel stops the download and closes it.
Imports OM.Common

Partial Public Class DownloadLogs

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Moddoublebuffer.DoubleBuffered(Me.pnlDaysSelection)
        Moddoublebuffer.DoubleBuffered(Me.pnlProgress)
    End Sub
    Private Sub DownloadLogs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        HideMinMaxButton()
        ' LoadDays translates its own items, so the order of these two calls does not matter.
        ChangeLanguage()
        LoadDays()
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' When the language is English, the label texts set in the designer are kept.
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            Me.lblTitle.Text = ChangeLanguageForText("Download History From Server") & " - " & PRODUCT_NAME
            Me.lblDays.Text = ChangeLanguageForText("Days")
            Me.lblDownload.Text = ChangeLanguageForText("Process")
            Me.lblCancel.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The item order matters: index 0, "1 Month", is the default, and lblProcess_Click maps each
    ''' item's English text back to a month count.
    ''' </summary>
    Private Sub LoadDays()
        Try
            With Me.cboMonth.CBox.Items
                .Add(ChangeLanguageForText("1 Month"))
                .Add(ChangeLanguageForText("3 Months"))
                .Add(ChangeLanguageForText("6 Months"))
                .Add(ChangeLanguageForText("One Year"))
                .Add(ChangeLanguageForText("All"))
            End With
            Me.cboMonth.CBox.SelectedIndex = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDownload.Click
        Try
            Dim offlineMonths As String = ""
            Dim Months As Short
            ' The translated item is turned back into English and title-cased, so "3 months"
            ' becomes "3 Months" and matches a Case below.
            offlineMonths = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(ChangeEnglishText(Me.cboMonth.CBox.SelectedItem.ToString))
            ' If nothing matches, Months keeps its default of 0, the same value as "All".
            Select Case offlineMonths
                Case "1 Month"
                    Months = 1
                Case "3 Months"
                    Months = 3
                Case "6 Months"
                    Months = 6
                Case "One Year"
                    Months = 12
                Case "All"
                    Months = 0
            End Select

            ' Disabling the button stops a second request while one is running.
            Me.lblDownload.Enabled = False

            ' The selected month count is the only argument that changes; the others are fixed for
            ' this dialog.
            RequestDownloadLogs(Months, True, True, True, False, Nothing, #1/1/1900#, #1/1/1900#, "")
            Application.DoEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub OnUpdateProgressBar(ByVal progress As Short)
        Try
            ' A value outside the bar's Minimum..Maximum throws, and the exception is logged.
            Me.pbarDownloadLogs.Value = progress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub UpdateProgressBar(ByVal progress As Short)
        Try
            ' The update is queued and runs later on the UI thread. Exceptions from queuing it,
            ' for example on a disposed form, are ignored without logging.
            Me.BeginInvoke(New MethodInvoker(Sub() OnUpdateProgressBar(progress)))
        Catch ex As Exception

        End Try
    End Sub
    Public Sub IncreaseProgressBarValue()
        Try
            ' Incrementing past Maximum throws, and the exception is logged.
            Me.pbarDownloadLogs.Value += 1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ResetProgressBarValue()
        Me.pbarDownloadLogs.Value = 0
    End Sub
    Public Sub SetProgressBarMaxValue(ByVal val As Short)
        Me.pbarDownloadLogs.Maximum = val
        ' The value is reset after the new maximum is set, so the bar starts empty.
        Me.pbarDownloadLogs.Value = 0
    End Sub
    Public Sub DownloadFileCompleted()
        ChangeProgressTitle(DownloadLogStatusEnum.FinishedLogDownload)
    End Sub
    Private Sub HidePanels()
        Me.pnlDaysSelection.Visible = False
        Me.pnlProgress.Visible = False
    End Sub
    Private Sub HideButtons()
        Me.lblDownload.Visible = False
        Me.lblCancel.Visible = False
        Me.lblOk.Visible = False
    End Sub
    Private Sub SetControlsForProcess()
        Try
            HidePanels()
            HideButtons()
            Me.pnlProgress.Visible = True
            Me.lblCancel.Visible = True
            If Me.pbarDownloadLogs.Visible = False Then Me.pbarDownloadLogs.Visible = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub OnChangeProgressTitle(ByVal val As DownloadLogStatusEnum)
        Try
            Application.DoEvents()
            Dim text As String
            Select Case val
                Case DownloadLogStatusEnum.StartLogDownload
                    SetControlsForProcess()
                    text = ChangeLanguageForText("Logs Downloading...")
                Case DownloadLogStatusEnum.FinishedLogDownload
                    ' UpdateProgressBar only queues the set to 100, so the reset below runs first
                    ' and the bar ends at 100. If Maximum is below 100, that queued set fails and
                    ' is logged.
                    UpdateProgressBar(100)
                    text = ChangeLanguageForText("Logs Downloaded From Server")
                    ResetProgressBarValue()
                Case DownloadLogStatusEnum.StartProcessFile
                    SetControlsForProcess()
                    text = ChangeLanguageForText("Processing...")
                Case DownloadLogStatusEnum.FinishedProcessFile
                    HideButtons()
                    Me.lblOk.Visible = True
                    text = ChangeLanguageForText("Successfully Downloaded Logs!")
                    Me.pbarDownloadLogs.Visible = False
                Case DownloadLogStatusEnum.NoLogs
                    ' The progress panel is shown for its title label, and Ok is the only button
                    ' left.
                    SetControlsForProcess()
                    HideButtons()
                    Me.lblOk.Visible = True
                    text = ChangeLanguageForText("No Logs in Server!")
                    Me.pbarDownloadLogs.Visible = False
            End Select
            ' For a status with no Case, text stays Nothing and the label is cleared.
            Me.lblProgressTitle.Text = text
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ChangeProgressTitle(ByVal val As DownloadLogStatusEnum)
        ' The call returns before the UI changes and has no exception handling of its own.
        Me.BeginInvoke(New MethodInvoker(Sub() OnChangeProgressTitle(val)))
    End Sub
    Private Sub lblOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOk.Click
        Try
            ' The dialog is disposed before the flag is flipped and the main view is refreshed.
            CloseForm()
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then My.Forms.frmUsers.ShowRecentUsers("")
            DEFAULTVIEW = Not DEFAULTVIEW
            My.Forms.frmMain.ChangeDefaultView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancel.Click
        CancelDownloadLogs()
        CloseForm()
    End Sub
    Public Sub CloseForm()
        Try
            Me.Hide()
            ' After disposal, BeginInvoke on this form throws. UpdateProgressBar ignores that, but
            ' ChangeProgressTitle passes it to its caller.
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
