' cmd codes of command messages (mt 5) that the program addresses to itself; value chosen here, apart from the codes already in use.
Public Enum CommandType
    ' Load the files of the view log (sent to the own jid when the offline files are downloaded).
    ViewFilesLog = 140
End Enum
