' Acts as the COM-visible bridge that the wall page's script calls. Each method forwards to
' frmMain or to the owning OfficeWall, and any exception is swallowed so no error reaches the page
' script.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports OM.Plugin

<ComVisible(True)>
<PermissionSetAttribute(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class WallScriptHelper
    Friend WithEvents sfdMoveFile As SaveFileDialog
    Dim _oWall As OfficeWall
    Public Sub New(ByVal oWall As OfficeWall)
        Me._oWall = oWall
    End Sub
    Public Sub Notify(cnt As Short)
        Try
            frmMain.AddServerPluginTopNotify("OutputWall", cnt)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub PostNotify(cnt As Short)
        Try
            frmMain.AddWallPostNotify(cnt)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub Refresh()
        Try
            ' Passing False keeps the cache; if the wall is already loaded, LoadWall returns
            ' without doing anything.
            Me._oWall.LoadWall(False)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The err text is not used; the call only triggers OfficeWall.InvalidToken.
    ''' </summary>
    Public Sub InvalidToken(err As String)
        Try
            Me._oWall.InvalidToken()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub togglewindow(ByVal val As String)
        Try
            _oWall.ToggleWindow()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub wallImagePopup(ByVal images As String, ByVal imgIdx As Short)
        Try
            If String.IsNullOrEmpty(images) Then Exit Sub
            Dim iPopup As New WallImagePopup
            ' Show comes first because the popup's Load handler builds the document and injects
            ' imagePopupScript, which AssignImage then calls.
            iPopup.Show()
            iPopup.AssignImage(images, imgIdx)
            iPopup.BringToFront()
        Catch ex As Exception
        End Try
    End Sub

End Class
