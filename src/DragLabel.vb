' Title-bar label: dragging it moves ContainerForm; a double click copies the text if asked (the form's DoubleClick handler maximizes/restores).
Public Class DragLabel
    Inherits Label

    ''' <summary>
    ''' Screen position of the cursor at the last move; each move shifts the form by the change
    ''' since then, not since the press.
    ''' </summary>
    Private _dragStart As Point
    Private _dragging As Boolean

    Public Property ContainerForm As Form
    Public Property CopyTextOnDoubleClick As Boolean

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only a single left press on a form in Normal state starts a drag, so the second press of
        ' a double click and a maximized or minimized form never move the window.
        If e.Button = MouseButtons.Left AndAlso e.Clicks = 1 AndAlso ContainerForm IsNot Nothing AndAlso ContainerForm.WindowState = FormWindowState.Normal Then
            _dragging = True
            _dragStart = Cursor.Position
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _dragging OrElse ContainerForm Is Nothing Then Exit Sub
        Dim p As Point = Cursor.Position
        ' Example: form at (100, 50), cursor goes from (300, 60) to (310, 55); the form moves to
        ' (110, 45) and the new cursor point becomes the next reference.
        ContainerForm.Location = New Point(ContainerForm.Left + p.X - _dragStart.X, ContainerForm.Top + p.Y - _dragStart.Y)
        _dragStart = p
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _dragging = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' A double click ends any drag its first press may have started.
        _dragging = False
        Try
            If CopyTextOnDoubleClick AndAlso Not String.IsNullOrEmpty(Text) Then Clipboard.SetText(Text)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
