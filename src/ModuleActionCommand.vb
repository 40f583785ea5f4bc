' cmd codes of availability messages (ModuleActionType.StatusQuery); values chosen here.
Public Enum ModuleActionCommand
    ' The status that the server holds for the user.
    LoadLocal = 1
End Enum
