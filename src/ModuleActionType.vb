' mt codes of availability messages (status history and last status requests); values chosen here, after the codes already in use (2-16).
Public Enum ModuleActionType
    ' A user's status history between the dates fd and td.
    Indexer = 17
    ' A user's last status; cmd tells what to load.
    StatusQuery = 18
End Enum
