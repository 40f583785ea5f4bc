' Listing form of a plugin, shown in the main window's right panel; gives the host its tool icons and name.
Namespace Global.OM.Plugin
    ''' <summary>
    ''' The form has no border of its own, set in the constructor, and Init keeps the host, the view
    ''' flag and the path in protected fields for subclasses.
    ''' </summary>
    Public Class List
        Inherits Form

        Public Event FocusList()
        Public Event HideTitle()
        Public Event DisableToolTip()
        Public Event EnableToolTip()

        Protected _host As IPluginHost
        Protected _defaultView As Boolean
        Protected _filePath As String

        Public Property PluginName As String = String.Empty
        Public Property ToolTipText As String = String.Empty
        ''' <summary>
        ''' Shadows hides Form.Icon, which is an Icon, with an Image, so code holding a plain Form
        ''' reference still sees the base Icon.
        ''' </summary>
        Public Shadows Property Icon As Image
        Public Property SelectedIcon As Image
        Public Property AlertIcon As Image
        Public Property SelectedAlertIcon As Image

        Public Sub New()
            Me.FormBorderStyle = FormBorderStyle.None
        End Sub

        Public Overridable Sub Init(host As IPluginHost, defaultView As Boolean, filePath As String)
            _host = host
            _defaultView = defaultView
            _filePath = filePath
        End Sub

        ''' <summary>
        ''' These public subs let code outside the class fire the events, since Visual Basic allows
        ''' RaiseEvent only inside the declaring class.
        ''' </summary>
        Public Sub RaiseEvent_FocusList()
            RaiseEvent FocusList()
        End Sub

        Public Sub RaiseEvent_HideTitle()
            RaiseEvent HideTitle()
        End Sub

        Public Sub RaiseEvent_DisableToolTip()
            RaiseEvent DisableToolTip()
        End Sub

        Public Sub RaiseEvent_EnableToolTip()
            RaiseEvent EnableToolTip()
        End Sub
    End Class
End Namespace
