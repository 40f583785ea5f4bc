' Sets up the user-list form: the constructor turns on double buffering for the form, its controls
' and both user grids, and the Load handler applies language, tooltip settings, filter-grid setup,
' colours and event handlers. Embedded browsers get styles and script injected through the mshtml
' interfaces. The fields hold selection, tab and display state for the form, and Dispose undoes
' the mouse-wheel redirection, the recent-list timer and the handlers.
Imports System.Threading.Timer
Imports mshtml
Imports OM.Common
Imports OM.Packet

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Override Events"

#End Region

#Region "Variables"

    Public Hideuserstable As New DataTable
    Public userstable As New DataTable
    Public SelIndex As Integer = -1
    Public Selrowkey As String = ""
    Public SeloldIndex As Integer = -1
    Public TXTSEPARATOR As String = "|^|"
    Public ActiveChat As String = String.Empty
    Public Reload As Boolean = False
    Public Refreshchatroom As Boolean = False
    Private _bubbledash As Boolean = False
    Private _selrow As Boolean = False
    Private currentgroup As Boolean = False
    Private _Tabclickcount As Integer = 0
    Private _rindex As Integer = -1
    Private _cmove As Integer = -1
    Private opacityvalue As Single = Single.Parse(0.3)
    Private _ctrlkeyheld As Boolean = False
    Private _rightbutton As Boolean = False
    Private _recenttopkey As String = ""
    Private _hideofflineusers As Boolean = False
    ''' <summary>
    ''' Keys are row indexes of the visible grid; GetcontrolSelectionUsers turns each back into an
    ''' Integer row.
    ''' </summary>
    Private _ctrlSelectedUsers As New Hashtable
    Public changegrid As Boolean = True
    Private tip As New ToolTip

    Private rkey As String = String.Empty

    Private _scrollbarToggleValue As Int16 = -1

#End Region

#Region "Constructor "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DoubleBufferedDatagrid(dgvUsers, True)
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvUsers)
        Moddoublebuffer.DoubleBuffered(dgvFilterUsers)

    End Sub

#End Region

#Region "Form Event"

    ''' <summary>
    ''' Exceptions thrown by SetStyleSheet handlers are logged here and not passed to the caller.
    ''' </summary>
    Public Sub LoadStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            RaiseEvent SetStyleSheet(wBrowser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim bodyStl As Object
            ' Needs a loaded document. createStyleSheet adds an empty sheet at index 0, and
            ' setting cssText replaces its whole content with the shared styles.
            bodyStl = CType(CType(wBrowser.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0), IHTMLStyleSheet2)
            bodyStl.cssText = HtmlHelper.GetStyles
            ' Indexing the first head element fails when the page has none, and that error is only
            ' logged.
            Dim head = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim s As HtmlElement = wBrowser.Document.CreateElement("script")
            ' The script body is set through IHTMLScriptElement.text before the element is
            ' appended to head.
            Dim element As IHTMLScriptElement = DirectCast(s.DomElement, IHTMLScriptElement)
            element.text = HtmlHelper.GetJavascript
            head.AppendChild(s)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmUsers_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Try

            ' Runs first, so text is localised before the grids and colours are set up.
            ChangeLanguage()

            dgvUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
            dgvUsers.ShowCellToolTips = False
            dgvFilterUsers.ShowCellToolTips = False
            tip.Active = False
            UserToolTip.InitialDelay = 100
            ToggleUserToolTip()
            InitializeFilterUserGrid()
            ' The redirector is attached only on older systems, but Dispose detaches it
            ' unconditionally.
            If (UserAndSystemInfo.IsLatestOS() = False) Then
                MouseWheelRedirector.Attach(dgvUsers)
                MouseWheelRedirector.Attach(dgvFilterUsers)
            End If
            SetTemplateColor()
            AddHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub SetTemplateColor()
        ' SuspendLayout and ResumeLayout sit outside the Try, so layout resumes even if a colour
        ' assignment throws.
        Me.SuspendLayout()
        Try
            dgvUsers.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterUsers.BackgroundColor = Template.LEFT_BG_COLOR
            dgvUsers.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvFilterUsers.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            PnlFavouriteTab.BackColor = Template.LEFT_BG_COLOR
            lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            lblNouser.BackColor = Template.LEFT_BG_COLOR
            lblCreateGroup.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Collects the Jid of every Ctrl-selected row from column 0 of whichever grid is visible. For
    ''' example, keys 2 and 5 give the Jids of rows 2 and 5, in the Hashtable's key order. On an
    ''' exception it logs and returns Nothing.
    ''' </summary>
    Public Function GetcontrolSelectionUsers() As ArrayList
        Try
            Dim al = New ArrayList()
            Dim dgvVisible As DataGridView = GetDataGridVisible()
            For Each key In _ctrlSelectedUsers.Keys
                Dim userJid As Jid = Nothing
                userJid = CType(dgvVisible(0, CInt(key.ToString())), TextAndImageCell).Key
                al.Add(userJid)
            Next

            Return al
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The wheel redirectors are detached before the grids they point at are disposed. The timer is
    ''' then stopped and the handlers are removed.
    ''' </summary>
    Private Sub frmUsers_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Disposed
        Try
            MouseWheelRedirector.Detach(dgvUsers)
            MouseWheelRedirector.Detach(dgvFilterUsers)
            dgvUsers.Dispose()
            dgvFilterUsers.Dispose()
            StopRecentRefreshTimer()
            RemoveHandlers()
        Catch ex As Exception
            LogData("frmUsers_Disposed", ex)
        End Try
    End Sub

#End Region

End Class
