Imports System.Drawing.Drawing2D

Public Class DPIHelper

    Public Shared Function GetDPIHeight(orgHeight As Integer) As Integer
        Dim height As Integer
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            ' Scales a height given at the 96 DPI baseline to the screen's vertical DPI, for
            ' example 20 at 144 DPI gives 30.
            height = CInt(orgHeight * g.DpiY / 96.0)
        End Using
        Return height
    End Function

End Class
