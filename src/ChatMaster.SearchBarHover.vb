' Gives five labels a hover effect: each label's MouseHover handler swaps its Image for one
' resource and its MouseLeave handler swaps in another, so the picture toggles as the pointer
' rests on and then leaves the label. The handlers keep no state of their own and change only the
' label's Image.
Imports System.ComponentModel

Partial Class ChatMaster
    Inherits OM.Plugin.Details


    ''' <summary>
    ''' MouseHover fires only after the pointer has rested on the control for the system hover time,
    ''' so the swap comes after a short delay rather than as soon as the pointer enters.
    ''' </summary>
    Private Sub lblCloseSearch_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.Closegc1
    End Sub
    Private Sub lblSearchUp_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.UpArrow2_Blue
    End Sub
    Private Sub lblSearchDown_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.DownArrow2_Blue
    End Sub
    Private Sub lblStarredMsg_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblStarredMsg.MouseHover
        lblStarredMsg.Image = My.Resources.Star1_Blue
    End Sub
    ''' <summary>
    ''' MouseLeave runs even if MouseHover never fired, so this assignment happens on every exit.
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.Closegc
    End Sub
    Private Sub lblStarredMsg_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblStarredMsg.MouseLeave
        lblStarredMsg.Image = My.Resources.Star1
    End Sub
    Private Sub lblSearchUp_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.UpArrow2
    End Sub
    Private Sub lblSearchDown_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.DownArrow2
    End Sub
    Private Sub lblViewLog_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblViewLog.MouseLeave
        lblViewLog.Image = My.Resources.SearchArrow3
    End Sub
    Private Sub lblViewLog_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblViewLog.MouseHover
        lblViewLog.Image = My.Resources.ViewLog_Blue
    End Sub
    ''' <summary>
    ''' WithEvents lets Handles clauses in this class attach handlers to the panels' events.
    ''' </summary>
    Public WithEvents pnlReceive As System.Windows.Forms.Panel
    Public WithEvents pnlChatTool As System.Windows.Forms.Panel

End Class
