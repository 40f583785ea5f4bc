' Handles the events of a log-viewing form that has two tabs, "My Log" and "Central Log", two
' embedded browser controls (webViewLog for the log and WebFilterText for the filter list), a
' user-search dropdown and a timed reminder banner. On load it translates captions, gives each
' browser a blank document if it has none, and caches their mshtml DOMs. It then shows today's log
' when IsTodayLog is set and attaches the dropdown under the filter box. The tab labels share the
' _isMyLogTabSelected and _isCentralLogTabSelected flags for hover colour and underline drawing. A
' reminder starts a System.Timers.Timer whose Elapsed handler runs off the UI thread, so hiding
' the banner is marshalled back with BeginInvoke.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports OM
Imports OM.Chat
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.RD
Imports OM.User
Imports OM.Plugin
Imports OM.VB6

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Custom-painted banner for reminders; its Paint handler draws a rounded fill only while its
    ''' Tag holds "Reminder".
    ''' </summary>
    Public WithEvents lblnotifyRemind As System.Windows.Forms.Label

    ''' <summary>
    ''' The same flag decides the owner in LogUserID and LogUserName, and it is passed to the
    ''' advanced-search parser.
    ''' </summary>
    Public ReadOnly Property IsCentralLogTabSelected
        Get
            Return _isCentralLogTabSelected
        End Get
    End Property

    Public ReadOnly Property LogUserID()
        Get
            Try
                Dim lngUserID As Long = ExClient.Client.UserId
                ' On the central log tab with a user picked (Modcommon.UserID(UserKey) > 0), the log belongs
                ' to that user. Otherwise it is the signed-in client's own log. If an exception is
                ' raised, the property returns Nothing.
                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    lngUserID = Modcommon.UserID(UserKey)
                End If
                Return lngUserID
            Catch ex As Exception
                LogData(ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rule as LogUserID but yields a display name. If the selected central user
    ''' is not found in UserCollection, it falls back to the signed-in client's name. An exception
    ''' makes it return Nothing.
    ''' </summary>
    Public ReadOnly Property LogUserName()
        Get
            Try
                Dim strDisplayName As String = ExClient.Client.Displayname
                Dim lngUserID As Long = ExClient.Client.UserId

                If _isCentralLogTabSelected AndAlso Modcommon.UserID(UserKey) > 0 Then
                    Dim tUser As LUser = UserCollection.GetUser(Modcommon.UserID(UserKey))
                    If tUser IsNot Nothing Then
                        strDisplayName = tUser.Name
                    End If
                End If
                Return strDisplayName

            Catch ex As Exception
                LogData(ex)
            End Try
        End Get
    End Property

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        ' Double buffering is applied to the form and to every child control, because the tab
        ' labels and the banner draw over their own default painting.
        DoubleBufferedToAllControls(Me)
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' When the language is English the designer captions are kept. Otherwise every caption
            ' and tooltip passes through ChangeLanguageForText.
            If OM_LANGUAGE.Equals("English") Then Exit Sub
            lblMyLog.Text = ChangeLanguageForText("My Log")
            lblCentralLog.Text = ChangeLanguageForText("Central Log")

            lblTitle.Text = ChangeLanguageForText("View Log") & " - " & PRODUCT_NAME

            txtSearchLog.Text = ChangeLanguageForText("Search")
            mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
            lblLoading.Text = ChangeLanguageForText("Searching...")
            mnuFiles.Text = ChangeLanguageForText("Files")
            mnuAll.Text = ChangeLanguageForText("All Files")
            mnuMedia.Text = ChangeLanguageForText("Media")
            mnuVideo.Text = ChangeLanguageForText("Audio/Videos")
            mnuStarred.Text = ChangeLanguageForText("Starred")
            mnuLinks.Text = ChangeLanguageForText("Links")
            mnuSelectAllViewLog.Text = ChangeLanguageForText("Select All")
            mnuCopyViewLog.Text = ChangeLanguageForText("Copy")
            mnuPrint.Text = ChangeLanguageForText("Print")
            txtFilterSearch.WaterMarkText = ChangeLanguageForText("Keyword...")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMyLog_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblMyLog.MouseHover
        ' Hover highlights only the tab that is not selected. The selected tab gets its colour
        ' from its Paint handler.
        If Not _isMyLogTabSelected Then lblMyLog.ForeColor = ROW_GROUP_FORE_COLOR
    End Sub

    Private Sub lblMyLog_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblMyLog.MouseLeave
        If Not _isMyLogTabSelected Then lblMyLog.ForeColor = Color.Gray
    End Sub


    Private Sub lblMyLog_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblMyLog.Paint

        Try

            ' The selected tab is underlined 10 px above its bottom, inset 17 px on each side.
            ' ForeColor is set again here, so every repaint keeps the tab highlighted.
            If _isMyLogTabSelected Then
                lblMyLog.ForeColor = ROW_GROUP_FORE_COLOR
                Using p As New Pen(Color.FromArgb(26, 136, 206), 2)
                    e.Graphics.DrawLine(p, 17, lblMyLog.Height - 10, lblMyLog.Width - 17, lblMyLog.Height - 10)
                End Using
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCentralLog_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblCentralLog.MouseHover
        If Not _isCentralLogTabSelected Then lblCentralLog.ForeColor = ROW_GROUP_FORE_COLOR
    End Sub

    Private Sub lblCentralLog_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblCentralLog.MouseLeave
        If Not _isCentralLogTabSelected Then lblCentralLog.ForeColor = Color.Gray
    End Sub

    Private Sub lblCentralLog_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lblCentralLog.Paint
        Try
            If _isCentralLogTabSelected Then
                lblCentralLog.ForeColor = ROW_GROUP_FORE_COLOR
                Using p As New Pen(Color.FromArgb(26, 136, 206), 2)
                    ' The central tab's underline uses insets of 6 px on the left and 5 px on the
                    ' right, so it is wider than the My Log underline on a label of the same
                    ' width.
                    e.Graphics.DrawLine(p, 6, lblCentralLog.Height - 10, lblCentralLog.Width - 5, lblCentralLog.Height - 10)
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.Escape Then
                ' Marks the key as handled so Escape is not processed again after this handler.
                e.Handled = True
                ProcessEscKey()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ProcessEscKey()
        Try
            ' The first Escape only closes an open user dropdown. The form closes on a later
            ' Escape, once the dropdown is hidden.
            If cboSearchUser.Visible Then
                cboSearchUser.HideMe()
            Else
                CloseForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Row counter shared with callers that build rows. ClearwebFilterText resets it to zero.
    ''' </summary>
    Public Sub AddRowcount()
        _rowcount += 1
    End Sub

    Public Function GetRowcount() As Integer
        Return _rowcount
    End Function

    Private Sub CloseForm()
        Me.Close()
        ' Disposes the form's resources straight after closing it.
        Dispose(True)
    End Sub

    '#####################################################
    Public Sub ChangeIsTodayLogLoad(ByVal st As Boolean)
        ' Load reads IsTodayLog, so this must be called before the form loads for ShowLog to run
        ' at startup.
        IsTodayLog = st
    End Sub

    Private Sub HideFooter()
        Try
            ' Despite its name, this only opens the log browser's print dialog.
            webViewLog.ShowPrintDialog()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    '##frmViewLog_Load Event
    '#####################################################
    Private Sub frmViewLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            ChangeLanguage()

            _currentUser = UserServices.GetCurrentUser

            ToolTipLog.SetToolTip(lblDeleteLog, ChangeLanguageForText("Clear Local History"))
            ToolTipLog.SetToolTip(lblPrintLog, ChangeLanguageForText("Print"))
            ToolTipLog.SetToolTip(lblGallery, ChangeLanguageForText("Filter..."))


            StartPosition = FormStartPosition.CenterScreen
            ' Stores the starting state of the maximize/restore button in its Tag.
            lblMax.Tag = "Restore"
            Try

                ' Only runs when no document exists yet. DocumentText and Document.Write both
                ' supply a blank page whose X-UA-Compatible meta asks for the newest IE rendering
                ' mode. The stylesheet is injected into that page afterwards.
                If webViewLog.Document Is Nothing Then
                    webViewLog.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>"
                    webViewLog.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
                    LoadStyleSheet(webViewLog)
                End If

                If WebFilterText.Document Is Nothing Then
                    WebFilterText.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>"
                    WebFilterText.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")


                    LoadUserListStyleSheet(WebFilterText)
                End If

                ' TryCast yields Nothing if the DOM does not expose IHTMLDocument2. Any failure in
                ' this block is logged under "frmViewLog_Load1" and the load carries on.
                _htmlFilterDocument = TryCast(WebFilterText.Document.DomDocument, mshtml.IHTMLDocument2)
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2)
            Catch ex As Exception
                LogData("frmViewLog_Load1", ex)
            End Try


            If IsTodayLog Then
                ShowLog()
            End If

            ' Mouse-wheel input is redirected to the log browser under the key "VLog".
            MouseWheelRedirector.Attach("VLog", webViewLog)
            pnlTab.Visible = False

            ' The tab strip starts hidden. It is shown only when Is_Above_1_9_40_Server is true
            ' and the role is "A" or "M", so other roles never see the central log tab.
            If Is_Above_1_9_40_Server() Then
                Dim strRole As String = ExClient.Client.Role

                If strRole = "A" OrElse strRole = "M" Then
                    pnlTab.Visible = True
                End If
            End If

            ' The dropdown is placed against the filter box. Its top is the filter box height plus
            ' the pnlTop1 height minus 1, so heights of 30 and 40 give 69. Its width matches
            ' pnlTop3.
            Me.Controls.Add(cboSearchUser)


            cboSearchUser.ParentControl = txtFilterSearch
            cboSearchUser.CustomWidth = pnlTop3.Width
            cboSearchUser.CustomTop = txtFilterSearch.Height + pnlTop1.Height + -1
            cboSearchUser.CustomLeft = pnlTop1.Padding.Left + Me.Padding.Left

            cboSearchUser.AppendAt = True


            ' Init comes after every Custom* property and AppendAt are set, and the event handlers
            ' are attached last.
            cboSearchUser.Init()

            AddHandlers()


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Choosing a user in the dropdown re-runs SearchFilter over the current filter text.
    ''' </summary>
    Private Sub OnUserSearchDropDownSelectedValue(name As String)
        Try
            SearchFilter()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the parsed search attributes into the form's fields without running a search. If
    ''' parsing returns Nothing, no field changes.
    ''' </summary>
    Public Sub AssignSearchText(ByVal st As String)
        Try
            Dim searchAttributes As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(st, IsCentralLogTabSelected)

            If searchAttributes Is Nothing Then Exit Sub


            UserKey = searchAttributes.UserKey
            IsFileSearch = searchAttributes.IsFile
            IsAnnouncementSearch = searchAttributes.IsAnnoucement
            IsGroupChatSearch = searchAttributes.IsGroupChat
            LogDays = searchAttributes.Days
            SearchMsg = searchAttributes.Message
            MsgType = searchAttributes.Type

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' With assignTextOnly set, only the box text changes. Otherwise the steps are: parse, reset
    ''' the arrow image, focus the box, close any open advanced search, clear the gallery menu
    ''' checks, then call ShowSearchLog with the parsed values and five trailing False flags.
    ''' </summary>
    Public Sub AssignSearchKeyword(ByVal searchString As String, ByVal Optional assignTextOnly As Boolean = False)
        Try
            txtFilterSearch.TBox.Text = searchString

            If assignTextOnly Then Exit Sub

            Dim searchAttributes As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(searchString, IsCentralLogTabSelected)

            lblarrow.Image = My.Resources.arrow2s
            FocusSearchBox()

            If _ads IsNot Nothing Then
                _ads.CloseAdvancedSearch()
            End If

            UnCheckGalleryMenu(False)
            ShowSearchLog(searchAttributes.UserKey, searchAttributes.Days, searchAttributes.IsFile,
                                      searchAttributes.IsAnnoucement, searchAttributes.Message,
                                      searchAttributes.IsGroupChat, searchAttributes.Type, searchAttributes.IsStarredMsg,
                                      False, False, False, False, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClearwebFilterText()
        Try
            ' Resetting both counters makes row numbering restart when the filter list is
            ' refilled.
            _rowcount = 0
            _rowindex = 0

            If Not WebFilterText.Document.Body.InnerHtml Is Nothing Then
                WebFilterText.Document.Body.InnerHtml = String.Empty

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the double-click flag, time and client position, then selects a word. If the range
    ''' has no text, the range first moves to the click point; otherwise the existing selection
    ''' expands to word boundaries.
    ''' </summary>
    Private Function WebViewLog_mousedoubleclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean

        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New System.Drawing.Point(pEvtObj.clientX, pEvtObj.clientY)
            _doc = CType(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2)
            _sel = _doc.selection
            _rng = CType(_sel.createRange(), mshtml.IHTMLTxtRange)

            If _rng.text Is Nothing Then
                _rng.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
                _rng.expand("word")
                _rng.select()

            Else
                _rng.expand("word")
                _rng.select()

            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

#Region "Notification"
    '############################################
    Private Sub StopRemindNotificationTimer()
        ' Stops the timer, detaches its handler and drops it, so the next
        ' StartRemindNotificationTimer builds a fresh timer.
        If Not _rnotificationTimer Is Nothing Then
            _rnotificationTimer.Stop()
            _rnotificationTimer.Enabled = False
            RemoveHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
            _rnotificationTimer = Nothing
        End If
    End Sub

    Protected Sub StartRemindNotificationTimer()
        ' A timer is created only when none exists. A second reminder shown within the 5000 ms
        ' window does not restart the countdown, so it is hidden when the first interval elapses.
        If _rnotificationTimer Is Nothing Then
            _rnotificationTimer = New System.Timers.Timer
            _rnotificationTimer.Enabled = True
            _rnotificationTimer.Interval = 5000
            AddHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
        End If
    End Sub

    Private Sub lblnotifyRemind_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblnotifyRemind.Paint

        Try
            ' Making the label's own colours transparent leaves only the translucent rounded fill
            ' and the gray text drawn here visible.
            If lblnotifyRemind.Tag.Contains("Reminder") Then
                lblnotifyRemind.BackColor = Color.Transparent
                lblnotifyRemind.ForeColor = Color.Transparent

                ' The text box is offset 6 px right and 1 px down inside the label.
                Dim r As New RectangleF(6, 1, lblnotifyRemind.Width, lblnotifyRemind.Height)

                Using flakBrush As New SolidBrush(Color.FromArgb(75, 215, 215, 215)),
                      textBrush As New SolidBrush(Color.FromArgb(255, 170, 170, 170)),
                      stringFormat As New StringFormat,
                      flakFont As New Font(lblnotifyRemind.Font.Name, lblnotifyRemind.Font.Size, FontStyle.Regular)

                stringFormat.Alignment = StringAlignment.Near

                Using flakPen As New Pen(Color.LightYellow, 1)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(lblnotifyRemind.ClientRectangle.X, lblnotifyRemind.ClientRectangle.Y, lblnotifyRemind.ClientRectangle.Width, lblnotifyRemind.ClientRectangle.Height), flakBrush, 10)
                    e.Graphics.DrawString(lblnotifyRemind.Text, lblnotifyRemind.Font, textBrush, r, stringFormat)
                End Using
                End Using
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub NotificationReminderTimerElapsed()
        Try
            ' Runs on the UI thread via BeginInvoke. Clearing the Tag also turns off the custom
            ' painting.
            StopRemindNotificationTimer()
            lblnotifyRemind.Text = ""
            lblnotifyRemind.Tag = ""
            lblnotifyRemind.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub ThreadRemindNotificationTimerElapsed()
        Try


            ' Skips the marshalling once the form is disposed, because BeginInvoke needs a live
            ' window handle. Any other failure is logged.
            If Me.IsDisposed Then
                Exit Sub
            End If

            Me.BeginInvoke(CType(Sub()
                                     NotificationReminderTimerElapsed()
                                 End Sub, MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the text in the banner and starts the 5-second hide timer.
    ''' </summary>
    Public Sub DisplayReminderNotification(ByVal str As String)

        Try
            lblnotifyRemind.Text = str
            lblnotifyRemind.Tag = "Reminder"

            lblnotifyRemind.TextAlign = ContentAlignment.MiddleLeft
            lblnotifyRemind.Visible = True
            lblnotifyRemind.Padding = New Padding(0, 0, 10, 0)

            lblnotifyRemind.BringToFront()

            ' Font, colour and padding are reset on every call, so the banner looks the same
            ' however the label was last styled.
            lblnotifyRemind.Font = New System.Drawing.Font("Segoe UI", 10.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            lblnotifyRemind.ForeColor = System.Drawing.Color.Gray

            ' Invalidate forces a repaint, which picks up the "Reminder" tag and draws the rounded
            ' banner.
            lblnotifyRemind.Invalidate()

            StartRemindNotificationTimer()


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
#End Region

End Class
