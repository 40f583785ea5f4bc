' Borderless form base of the program's windows: own title bar (icon, title, minimise, maximise, close),
' a coloured border (the form's padding shows BackColor) and moving by dragging the title.
Namespace Global.OM.Plugin
    ''' <summary>
    ''' Borderless base form that builds its own title bar in the constructor, recolours it when the
    ''' window gains or loses focus, and resizes itself from its edges by answering the hit-test
    ''' message.
    ''' </summary>
    Public Class frmBorder
        Inherits Form

        Friend WithEvents pnlTitlebar As Panel
        Friend WithEvents lblOMicon As Label
        Friend WithEvents lblTitle As Global.TortaTro.DragLabel
        Friend WithEvents lblMin As Label
        Friend WithEvents lblMax As Label
        Friend WithEvents lblClose As Label

        ''' <summary>While False the window cannot be resized from its edges.</summary>
        Public ENABLE_RESIZE As Boolean = True
        Private _isDark As Boolean
        Private _activeColor As Color
        Private _inactiveColor As Color
        Private _colorsSet As Boolean
        ''' <summary>
        ''' Holds the padding the form had before the first showborder call, so switching between
        ''' embedded and pop-up views restores that border instead of the zero padding of the
        ''' embedded view.
        ''' </summary>
        Private _borderPadding As Padding?
        Private Const WM_NCHITTEST As Integer = &H84
        ''' <summary>
        ''' Width in client pixels of the band along each edge where the pointer resizes the window.
        ''' </summary>
        Private Const GRIP As Integer = 5
        ' Under Mono the form's WindowState never reads back a maximize (the window manager's state does not reach it,
        ' and with none nothing maximizes): there the form keeps it itself, as frmResize does, by its bounds before.
        Private Shared ReadOnly _ownMax As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        ''' <summary>
        ''' Used only under Mono: holds the bounds from before a maximize; HasValue is what counts
        ''' as maximized there, and lblMax_Click restores from it.
        ''' </summary>
        Private _normalBounds As Rectangle?

        Public Sub New()
            InitializeBorder()
        End Sub

        Private Sub InitializeBorder()
            Me.pnlTitlebar = New Panel()
            Me.lblOMicon = New Label()
            Me.lblTitle = New Global.TortaTro.DragLabel()
            Me.lblMin = New Label()
            Me.lblMax = New Label()
            Me.lblClose = New Label()
            ' Layout is suspended while the title bar is built so docking is computed once, after
            ' every child is in place.
            Me.pnlTitlebar.SuspendLayout()
            Me.SuspendLayout()
            Me.lblOMicon.Dock = DockStyle.Left
            Me.lblOMicon.Size = New Size(25, 25)
            Me.lblOMicon.Name = "lblOMicon"
            Me.lblOMicon.ImageAlign = ContentAlignment.MiddleCenter
            Me.lblTitle.Dock = DockStyle.Fill
            Me.lblTitle.Name = "lblTitle"
            Me.lblTitle.ContainerForm = Me
            Me.lblTitle.AutoEllipsis = True
            Me.lblTitle.TextAlign = ContentAlignment.MiddleLeft
            Me.lblTitle.Font = New Font("Segoe UI", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            For Each b As Label In New Label() {Me.lblMin, Me.lblMax, Me.lblClose}
                b.Dock = DockStyle.Right
                b.Size = New Size(25, 25)
                b.ImageAlign = ContentAlignment.MiddleCenter
                b.Cursor = Cursors.Hand
            Next
            Me.lblMin.Name = "lblMin"
            Me.lblMax.Name = "lblMax"
            Me.lblClose.Name = "lblClose"
            Me.pnlTitlebar.Dock = DockStyle.Top
            Me.pnlTitlebar.Size = New Size(300, 25)
            Me.pnlTitlebar.Name = "pnlTitlebar"
            ' Docking runs from the last-added control to the first: lblClose docks at the far
            ' right, then lblMax and lblMin to its left, then the icon at the left edge; lblTitle,
            ' added first, fills what remains. Reordering these Adds changes the button order and
            ' the title's width.
            Me.pnlTitlebar.Controls.Add(Me.lblTitle)
            Me.pnlTitlebar.Controls.Add(Me.lblOMicon)
            Me.pnlTitlebar.Controls.Add(Me.lblMin)
            Me.pnlTitlebar.Controls.Add(Me.lblMax)
            Me.pnlTitlebar.Controls.Add(Me.lblClose)
            Me.Controls.Add(Me.pnlTitlebar)
            ' With no system frame, resizing comes only from the edge hit test in WndProc.
            Me.FormBorderStyle = FormBorderStyle.None
            Me.pnlTitlebar.ResumeLayout(False)
            Me.ResumeLayout(False)
            ' _isDark is still False here, so the light-theme images are shown until SetBGColor
            ' says otherwise.
            SetButtonImages()
        End Sub

        ' The title bar stays last in the z-order, so it docks first and the derived form's filled panel takes the rest.
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            ' This also runs for the Add of pnlTitlebar itself during construction, which the
            ' identity check skips.
            If pnlTitlebar IsNot Nothing AndAlso e.Control IsNot pnlTitlebar Then pnlTitlebar.SendToBack()
        End Sub

        ''' <summary>Hides the minimise and maximise buttons (fixed-size dialogs).</summary>
        Public Sub HideMinMaxButton()
            ' Hiding lblMax also turns off edge resizing (WndProc) and maximizing by
            ' double-clicking the title.
            lblMin.Visible = False
            lblMax.Visible = False
        End Sub

        ''' <summary>Sets the border/title colours for the active and the inactive window and the button images of the theme.</summary>
        Public Sub SetBGColor(isDarkTheme As Boolean, activeColor As Color, inactiveColor As Color)
            Try
                _isDark = isDarkTheme
                _activeColor = activeColor
                _inactiveColor = inactiveColor
                ' Until this flag is set, ApplyColor leaves the colours alone.
                _colorsSet = True
                lblTitle.ForeColor = If(isDarkTheme, Color.WhiteSmoke, Color.Black)
                SetButtonImages()
                ' Colours the form at once for its current activation state, without waiting for
                ' the next Activated or Deactivate event. Any exception is logged, not raised.
                ApplyColor(Form.ActiveForm Is Me)
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>Embedded (isDefaultView True): no title bar and no border. Pop-up: title bar with the given title and the border.</summary>
        Public Sub showborder(isDefaultView As Boolean, title As String)
            Try
                ' The padding is captured only on the first call, whichever view it asks for; for
                ' example, a designer padding of 2 gives 0 when embedded and 2 again on a later
                ' pop-up call.
                If Not _borderPadding.HasValue Then _borderPadding = Me.Padding
                pnlTitlebar.Visible = Not isDefaultView
                Me.Padding = If(isDefaultView, New Padding(0), _borderPadding.Value)
                If Not isDefaultView Then
                    ' The embedded view leaves the title text untouched.
                    lblTitle.Text = title
                    Me.Text = title
                End If
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try
        End Sub

        Private Sub SetButtonImages()
            Dim maxed As Boolean = IsMaximized()
            If _isDark Then
                lblMin.Image = Global.TortaTro.My.Resources.Resources.min2
                ' While maximized, the middle button shows the restore image, so this is called
                ' again after each maximize or restore.
                lblMax.Image = If(maxed, Global.TortaTro.My.Resources.Resources.restore2, Global.TortaTro.My.Resources.Resources.max2)
                lblClose.Image = Global.TortaTro.My.Resources.Resources.close2
            Else
                lblMin.Image = Global.TortaTro.My.Resources.Resources.min3
                lblMax.Image = If(maxed, Global.TortaTro.My.Resources.Resources.restore3, Global.TortaTro.My.Resources.Resources.max3)
                lblClose.Image = Global.TortaTro.My.Resources.Resources.close3
            End If
        End Sub

        ' Until SetBGColor is called the form keeps the colours of its designer.
        Private Sub ApplyColor(active As Boolean)
            If Not _colorsSet Then Return
            Dim c As Color = If(active, _activeColor, _inactiveColor)
            ' The form's BackColor shows through its padding, so this colours both the border and
            ' the title bar.
            Me.BackColor = c
            pnlTitlebar.BackColor = c
        End Sub

        Private Sub frmBorder_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            ApplyColor(True)
        End Sub

        Private Sub frmBorder_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
            ApplyColor(False)
        End Sub

        Private Sub lblMin_Click(sender As Object, e As EventArgs) Handles lblMin.Click
            Me.WindowState = FormWindowState.Minimized
        End Sub

        Private Function IsMaximized() As Boolean
            ' Mono keeps its own maximized state in _normalBounds; elsewhere the form's
            ' WindowState is read.
            Return If(_ownMax, _normalBounds.HasValue, WindowState = FormWindowState.Maximized)
        End Function

        Private Sub lblMax_Click(sender As Object, e As EventArgs) Handles lblMax.Click
            If IsMaximized() Then
                If Not _ownMax Then
                    Me.WindowState = FormWindowState.Normal
                Else
                    Me.Bounds = _normalBounds.Value
                    _normalBounds = Nothing
                End If
            Else
                ' The size limit is the working area of the screen the form is on, so a maximized
                ' borderless form stops at that area instead of covering the whole screen.
                Me.MaximumSize = Screen.FromControl(Me).WorkingArea.Size
                If Not _ownMax Then
                    Me.WindowState = FormWindowState.Maximized
                Else
                    ' Under Mono the maximize is done by hand: the current bounds are saved, then
                    ' the form takes the screen's working area.
                    _normalBounds = Me.Bounds
                    Me.Bounds = Screen.FromControl(Me).WorkingArea
                End If
            End If
            SetButtonImages()
        End Sub

        Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
            Me.Close()
        End Sub

        Private Sub lblTitle_DoubleClick(sender As Object, e As EventArgs) Handles lblTitle.DoubleClick
            ' Double-clicking the title toggles maximize only when the maximize button is shown.
            If lblMax.Visible Then lblMax_Click(sender, e)
        End Sub

        ' A top-level window without a system border is resized from its edges.
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' The base result is computed first and replaced only when the point lies in an edge
            ' band; anywhere else Windows keeps its own answer.
            MyBase.WndProc(m)
            If m.Msg <> WM_NCHITTEST OrElse Not Me.TopLevel OrElse Me.WindowState <> FormWindowState.Normal Then Return
            ' Resizing from the edges needs all of these: resizing enabled, still borderless and
            ' the maximize button visible.
            If Not ENABLE_RESIZE OrElse Me.FormBorderStyle <> FormBorderStyle.None OrElse Not lblMax.Visible Then Return
            Dim lp As Long = m.LParam.ToInt64()
            ' LParam of the hit-test message holds the screen point, with x in the low 16 bits and
            ' y in the high 16 bits, each a signed short.
            Dim sx As Integer = CInt(lp And &HFFFF), sy As Integer = CInt((lp >> 16) And &HFFFF)
            ' Sign extension for screens left of or above the primary one; for example, a low word
            ' of &HFFF6 (65526) becomes x = -10.
            If sx > Short.MaxValue Then sx -= &H10000
            If sy > Short.MaxValue Then sy -= &H10000
            Dim p As Point = Me.PointToClient(New Point(sx, sy))
            ' A point can be near two edges at once; within 5 pixels of both the left and top
            ' edges, both l and t are True.
            Dim l As Boolean = p.X <= GRIP, r As Boolean = p.X >= ClientSize.Width - GRIP
            Dim t As Boolean = p.Y <= GRIP, b As Boolean = p.Y >= ClientSize.Height - GRIP
            Dim hit As Integer = 0
            ' Corners are tested before single edges so a corner point gets a diagonal resize. The
            ' numbers are the standard Win32 hit-test codes: 13/14/16/17 for the corners and
            ' 10/11/12/15 for left, right, top and bottom.
            If t AndAlso l Then
                hit = 13
            ElseIf t AndAlso r Then
                hit = 14
            ElseIf b AndAlso l Then
                hit = 16
            ElseIf b AndAlso r Then
                hit = 17
            ElseIf l Then
                hit = 10
            ElseIf r Then
                hit = 11
            ElseIf t Then
                hit = 12
            ElseIf b Then
                hit = 15
            End If
            ' A hit of 0 means the point is not in an edge band, and the base result stands.
            If hit <> 0 Then m.Result = New IntPtr(hit)
        End Sub
    End Class
End Namespace
