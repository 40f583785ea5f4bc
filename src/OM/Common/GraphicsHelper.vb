' Rounded rectangles for owner-drawn controls.
Imports System.Drawing.Drawing2D

Namespace Global.OM.Common

    ''' <summary>
    ''' Only shared members; the private constructor prevents instances.
    ''' </summary>
    Public NotInheritable Class GraphicsHelper

        Private Sub New()
        End Sub

        Private Shared Function RoundedPath(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath
            ' The diameter is twice the radius but no more than the shorter side and at least 1.
            ' For example, a 30×20 rectangle with radius 15 gives d = 20, so the short sides
            ' become half circles.
            Dim d As Integer = Math.Max(1, Math.Min(radius * 2, Math.Min(rect.Width, rect.Height)))
            path.AddArc(rect.X, rect.Y, d, d, 180, 90)
            path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
            path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
            path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
            ' Consecutive arcs are joined by straight lines, and CloseFigure adds the last
            ' straight edge.
            path.CloseFigure()
            Return path
        End Function

        Public Shared Sub FillRoundedRectangle(ByVal g As Graphics, ByVal rect As Rectangle, ByVal brush As Brush, ByVal radius As Integer)
            ' The caller's smoothing mode is saved and restored so the Graphics object is returned
            ' as it was given.
            Dim mode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = RoundedPath(rect, radius)
                g.FillPath(brush, path)
            End Using
            g.SmoothingMode = mode
        End Sub

        ''' <summary>Border of a rounded rectangle drawn inside rect (one pixel in from the right and bottom edges).</summary>
        Public Shared Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal pen As Pen, ByVal rect As Rectangle, ByVal radius As Integer)
            Dim mode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = RoundedPath(New Rectangle(rect.X, rect.Y, rect.Width - 1, rect.Height - 1), radius)
                g.DrawPath(pen, path)
            End Using
            g.SmoothingMode = mode
        End Sub

        ''' <summary>Border of a rounded rectangle built from four arcs and the lines between them.</summary>
        Public Shared Sub DrawRoundedRectangleByAddArc(ByVal g As Graphics, ByVal pen As Pen, ByVal rect As Rectangle, ByVal radius As Integer)
            Dim mode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Here d is not clamped to the rectangle's size. The lines run on rect.Right and
            ' rect.Bottom, one pixel beyond the last pixel inside the rectangle.
            Dim d As Integer = Math.Max(1, radius * 2)
            g.DrawArc(pen, rect.X, rect.Y, d, d, 180, 90)
            g.DrawLine(pen, rect.X + radius, rect.Y, rect.Right - radius, rect.Y)
            g.DrawArc(pen, rect.Right - d, rect.Y, d, d, 270, 90)
            g.DrawLine(pen, rect.Right, rect.Y + radius, rect.Right, rect.Bottom - radius)
            g.DrawArc(pen, rect.Right - d, rect.Bottom - d, d, d, 0, 90)
            g.DrawLine(pen, rect.Right - radius, rect.Bottom, rect.X + radius, rect.Bottom)
            g.DrawArc(pen, rect.X, rect.Bottom - d, d, d, 90, 90)
            g.DrawLine(pen, rect.X, rect.Bottom - radius, rect.X, rect.Y + radius)
            g.SmoothingMode = mode
        End Sub

    End Class

End Namespace
