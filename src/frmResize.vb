' Borderless form base: resizable by dragging its edges (the padding strip around the docked content), and
' raising OnActivated/OnDeactivated, FormResize (after an edge resize) and ChangeRestoreImage (maximized <-> normal).
' Under Mono the form's own WindowState is a cache that the window manager's changes never reach (and with no
' window manager nothing maximizes), so there this form keeps its state itself: maximized is the working area
' of its screen, and minimizing is asked of the window manager.
Public Class frmResize
    Inherits Form

    ''' <summary>
    ''' Raised from the Activated handler, after the Mono state has been corrected.
    ''' </summary>
    Public Shadows Event OnActivated(sender As Object, e As EventArgs)
    Public Event OnDeactivated(sender As Object, e As EventArgs)
    Public Event FormResize(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised only when the state changes between Normal and Maximized. Minimizing never raises it.
    ''' </summary>
    Public Event ChangeRestoreImage()

    ''' <summary>
    ''' The width in pixels of the resize band along each client edge. Four times this (24) is also
    ''' the smallest size allowed while dragging.
    ''' </summary>
    Private Const GRIP As Integer = 6
    ''' <summary>
    ''' None when no edge drag is active. A corner holds two flags, such as Top Or Left.
    ''' </summary>
    Private _resizeEdge As AnchorStyles = AnchorStyles.None
    ''' <summary>
    ''' Kept in screen coordinates because a left or top resize moves the form, which shifts client
    ''' coordinates during the drag.
    ''' </summary>
    Private _resizeStart As Point
    Private _startBounds As Rectangle
    ''' <summary>
    ''' The last non-minimized state reported through ChangeRestoreImage.
    ''' </summary>
    Private _lastState As FormWindowState = FormWindowState.Normal
    ''' <summary>
    ''' True when the Mono.Runtime type exists, that is, when running under Mono.
    ''' </summary>
    Protected Shared ReadOnly _ownState As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
    Private _state As FormWindowState = FormWindowState.Normal
    ''' <summary>
    ''' The state to return to when the window comes back from Minimized.
    ''' </summary>
    Private _stateBeforeMin As FormWindowState = FormWindowState.Normal
    ''' <summary>
    ''' The Normal bounds saved before maximizing, put back on restore.
    ''' </summary>
    Private _normalBounds As Rectangle

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    ''' <summary>
    ''' Shadows, not Overrides: only calls made through a frmResize reference reach this property.
    ''' Calls through a plain Form reference reach the base property.
    ''' </summary>
    Public Shadows Property WindowState As FormWindowState
        Get
            Return If(_ownState, _state, MyBase.WindowState)
        End Get
        Set(value As FormWindowState)
            If Not _ownState Then
                MyBase.WindowState = value
                Exit Property
            End If
            Dim was As FormWindowState = _state
            ' Setting the current state again does nothing.
            If value = was Then Exit Property
            ' The state is stored before Bounds change. The OnResize that follows then reads the
            ' new state and raises ChangeRestoreImage.
            _state = value
            Select Case value
                Case FormWindowState.Minimized
                    _stateBeforeMin = was
                    MyBase.WindowState = FormWindowState.Minimized
                    ' Called directly so Resize handlers run for the minimize even though the
                    ' form's own state is not updated.
                    OnResize(EventArgs.Empty)
                Case Else
                    If was = FormWindowState.Minimized AndAlso IsHandleCreated Then Activate()
                    If value = FormWindowState.Maximized Then
                        ' Bounds are saved only when coming from Normal. Going from Minimized to
                        ' Maximized keeps the bounds saved earlier.
                        If was = FormWindowState.Normal Then _normalBounds = Bounds
                        Bounds = Screen.FromControl(Me).WorkingArea
                    ElseIf was = FormWindowState.Maximized OrElse _stateBeforeMin = FormWindowState.Maximized Then
                        If Not _normalBounds.IsEmpty Then Bounds = _normalBounds
                    End If
            End Select
        End Set
    End Property

    Private Sub frmResize_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Brought back by the window manager (task bar): the state from before minimizing holds again.
        If _ownState AndAlso _state = FormWindowState.Minimized Then _state = _stateBeforeMin
        RaiseEvent OnActivated(Me, e)
    End Sub

    Private Sub frmResize_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        RaiseEvent OnDeactivated(Me, e)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Example: Normal, then Minimized, then Normal raises nothing, because _lastState stays
        ' Normal throughout.
        If WindowState <> FormWindowState.Minimized AndAlso WindowState <> _lastState Then
            _lastState = WindowState
            RaiseEvent ChangeRestoreImage()
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Runs before the base OnLoad, so Load handlers already see the limited MaximizedBounds.
        SetMaximizedBounds()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnMove(e As EventArgs)
        MyBase.OnMove(e)
        ' Recomputed on every move while Normal, so a form dragged to another screen maximizes to
        ' that screen's area.
        If WindowState = FormWindowState.Normal Then SetMaximizedBounds()
    End Sub

    ' A borderless window would cover the task bar when maximized; keep it to the working area of its screen.
    Private Sub SetMaximizedBounds()
        Try
            Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
            Dim screenBounds As Rectangle = Screen.FromControl(Me).Bounds
            ' MaximizedBounds is relative to the screen's own origin. Example: screen bounds
            ' (1920,0,1920,1080) with working area (1920,0,1920,1040) give (0,0,1920,1040).
            MaximizedBounds = New Rectangle(area.X - screenBounds.X, area.Y - screenBounds.Y, area.Width, area.Height)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function EdgeAt(p As Point) As AnchorStyles
        Dim edge As AnchorStyles = AnchorStyles.None
        ' Maximized and minimized windows offer no edges, so they cannot be resized by dragging.
        If WindowState <> FormWindowState.Normal Then Return edge
        If p.X <= GRIP Then edge = edge Or AnchorStyles.Left
        If p.X >= ClientSize.Width - GRIP Then edge = edge Or AnchorStyles.Right
        If p.Y <= GRIP Then edge = edge Or AnchorStyles.Top
        If p.Y >= ClientSize.Height - GRIP Then edge = edge Or AnchorStyles.Bottom
        Return edge
    End Function

    Private Shared Function EdgeCursor(edge As AnchorStyles) As Cursor
        Select Case edge
            Case AnchorStyles.Left, AnchorStyles.Right : Return Cursors.SizeWE
            Case AnchorStyles.Top, AnchorStyles.Bottom : Return Cursors.SizeNS
            ' A corner is hit when the point is within GRIP of two adjacent edges at once.
            Case AnchorStyles.Top Or AnchorStyles.Left, AnchorStyles.Bottom Or AnchorStyles.Right : Return Cursors.SizeNWSE
            Case AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles.Bottom Or AnchorStyles.Left : Return Cursors.SizeNESW
            Case Else : Return Cursors.Default
        End Select
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        _resizeEdge = EdgeAt(e.Location)
        If _resizeEdge = AnchorStyles.None Then Exit Sub
        _resizeStart = Cursor.Position
        _startBounds = Bounds
        ' Capture keeps mouse events coming when a fast drag leaves the form.
        Capture = True
        OnResizeBegin(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _resizeEdge = AnchorStyles.None Then
            Cursor = EdgeCursor(EdgeAt(e.Location))
            Exit Sub
        End If
        Dim dx As Integer = Cursor.Position.X - _resizeStart.X
        Dim dy As Integer = Cursor.Position.Y - _resizeStart.Y
        Dim r As Rectangle = _startBounds
        Dim minW As Integer = Math.Max(MinimumSize.Width, GRIP * 4)
        Dim minH As Integer = Math.Max(MinimumSize.Height, GRIP * 4)
        If (_resizeEdge And AnchorStyles.Right) <> 0 Then r.Width = Math.Max(minW, _startBounds.Width + dx)
        If (_resizeEdge And AnchorStyles.Bottom) <> 0 Then r.Height = Math.Max(minH, _startBounds.Height + dy)
        If (_resizeEdge And AnchorStyles.Left) <> 0 Then
            r.Width = Math.Max(minW, _startBounds.Width - dx)
            ' The right side stays fixed. Example: start (100,100,400,300) and dx = -50 give width
            ' 450 and X = 500 - 450 = 50. A dx of +390 stops at width 24 with X = 476.
            r.X = _startBounds.Right - r.Width
        End If
        If (_resizeEdge And AnchorStyles.Top) <> 0 Then
            r.Height = Math.Max(minH, _startBounds.Height - dy)
            r.Y = _startBounds.Bottom - r.Height
        End If
        Bounds = r
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _resizeEdge = AnchorStyles.None Then Exit Sub
        _resizeEdge = AnchorStyles.None
        Capture = False
        OnResizeEnd(EventArgs.Empty)
        ' Raised once per finished edge drag, after OnResizeEnd.
        RaiseEvent FormResize(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' The cursor is left alone while a resize is still under way.
        If _resizeEdge = AnchorStyles.None Then Cursor = Cursors.Default
    End Sub

End Class
