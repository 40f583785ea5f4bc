''' <summary>
''' Holds string names identifying the chat window's top icons: add user, notify, exit.
''' </summary>
Class ChatTopIconsType

    Public Const ADD_USER As String = "AddUser"
    Public Const NOTIFY As String = "Notify"
    Public Const CHAT_EXIT As String = "Exit"

End Class
