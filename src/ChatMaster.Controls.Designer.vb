Partial Class ChatMaster
    Inherits OM.Plugin.Details

    Friend WithEvents mnuHistory As ContextMenuStrip
    Friend WithEvents mnuToday1 As ToolStripMenuItem
    Friend WithEvents mnuYesterday1 As ToolStripMenuItem
    Friend WithEvents mnuLast3Days1 As ToolStripMenuItem
    Friend WithEvents mnuLast7Days1 As ToolStripMenuItem
    Friend WithEvents mnuLast1Month1 As ToolStripMenuItem
    Friend WithEvents mnuLast3Months1 As ToolStripMenuItem
    Friend WithEvents mnuAllHistory As ToolStripMenuItem
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents TmrAutoCopy As Timer
    Friend WithEvents TmrArrowBlink As Timer
    Friend WithEvents tsSepEditMessage As ToolStripSeparator
    Friend WithEvents pnlViewLog As Panel
    Friend WithEvents lstUserArg As DataGridView
    Friend WithEvents webChat As WebBrowserEx
    Friend WithEvents reqPanel As Panel
    Public WithEvents ChatPanel As Panel
    Friend WithEvents picMicMute As PictureBox
    Friend WithEvents picVideoChat As PictureBox
    Friend WithEvents picVoiceChat As PictureBox
    Friend WithEvents picAudioRec As PictureBox
    Friend WithEvents picSmiley As PictureBox
    Friend WithEvents picVideoconference As PictureBox
    Friend WithEvents picViewDesktop As PictureBox
    Friend WithEvents picText As PictureBox
    Friend WithEvents picMore As PictureBox
    Friend WithEvents picPresetMessage As PictureBox
    Friend WithEvents picBuzz As PictureBox
    Friend WithEvents picSeal As PictureBox
    Friend WithEvents picArrowBlink As PictureBox
    Friend WithEvents picReplyMsgArrow As PictureBox
    Public WithEvents picFileSend As PictureBox
    Public WithEvents picSnip As PictureBox
    Friend WithEvents mnuMoreHistory As ContextMenuStrip
    Friend WithEvents mnuEarlierMessage As ToolStripMenuItem
    Friend WithEvents NHunspellTextBoxExtender1 As NHunspellExtender.NHunspellTextBoxExtender
    Public WithEvents pnlChatToolContainer As Panel
End Class
