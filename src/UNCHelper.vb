' Network (UNC) form of a local path: a mapped drive's share, else the machine's administrative share (\\PC\C$\...).
Imports System.Runtime.InteropServices
Imports System.Text

Public NotInheritable Class UNCHelper
    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetGetConnection(localName As String, remoteName As StringBuilder, ByRef length As Integer) As Integer
    End Function

    Public Shared Function GetUNCPath(path As String) As String
        If String.IsNullOrEmpty(path) OrElse path.Length < 2 OrElse path(1) <> ":"c OrElse Not Char.IsLetter(path(0)) Then Return path
        Dim drive As String = path.Substring(0, 2)
        Try
            Dim sb As New StringBuilder(512)
            Dim length As Integer = sb.Capacity
            If WNetGetConnection(drive, sb, length) = 0 Then Return sb.ToString().TrimEnd("\"c) & path.Substring(2)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' no network provider here: use the administrative share
        End Try
        Return "\\" & Environment.MachineName & "\" & Char.ToUpper(path(0)) & "$" & path.Substring(2)
    End Function
End Class
