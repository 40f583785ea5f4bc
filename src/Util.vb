' Registries of the program's open windows and workers, keyed by chat/plugin key, and the loaded language texts.
Public Module Util
    Public ReadOnly ChatForms As New Hashtable
    Public ReadOnly GroupChatForms As New Hashtable
    Public ReadOnly ChatBottomForms As New Hashtable
    Public ReadOnly AnnouncementForms As New Hashtable
    Public ReadOnly MailForms As New Hashtable
    Public ReadOnly NotesForms As New Hashtable
    Public ReadOnly ReminderForms As New Hashtable
    Public ReadOnly TaskForms As New Hashtable
    Public ReadOnly DeskForms As New Hashtable
    Public ReadOnly PluginForms As New Hashtable
    Public ReadOnly PropertyForms As New Hashtable
    Public ReadOnly FileWorkers As New Hashtable
    Public ReadOnly LanguageText As New Hashtable

    ''' <summary>The file transfer windows; the same table as OM.File.Util.FileForms.</summary>
    Public ReadOnly Property FileForms As Hashtable
        Get
            Return OM.File.Util.FileForms
        End Get
    End Property

    ''' <summary>The form stored under key in forms, or Nothing.</summary>
    Public Function FindFormByNeighbourKey(key As String, forms As Hashtable) As Object
        If String.IsNullOrEmpty(key) OrElse forms Is Nothing OrElse Not forms.ContainsKey(key) Then Return Nothing
        Return forms(key)
    End Function
End Module
