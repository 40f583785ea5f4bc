' Adds to ChatMaster WithEvents controls, a window that shows without taking focus, and properties
' for a status icon string and a loaded flag.
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Public WithEvents SplitterEX1 As TortaTro.SplitterEX
    Public WithEvents lblnotifyRemind As System.Windows.Forms.Label
    Public WithEvents mnuCloseTabs As System.Windows.Forms.ContextMenuStrip
    Public WithEvents pnlSendContainer As System.Windows.Forms.Panel
    Private WithEvents txtCmdArgTooltip As System.Windows.Forms.TextBox

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        'This property overrides the regular window activation so that
        'the form does not receive any focus.
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Passes the value straight to _messageStatusIcon without checks, so null or empty strings are
    ''' stored as given.
    ''' </summary>
    Public Property MessageStatusIcon() As String
        Get
            Return _messageStatusIcon
        End Get
        Set(ByVal value As String)
            _messageStatusIcon = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only, so only code inside the class can change the loaded state it reports.
    ''' </summary>
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            Return _loaded
        End Get
    End Property

End Class
