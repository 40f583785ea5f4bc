' cmd codes of content-modified messages (mt MessageContentType.MODIFIED_FILE); value chosen here.
Public Enum ContentModifiedOwnerCommand
    ' Ask for the current photo keys of the rooms listed in the body (comma separated).
    UpdatePhotoKey = 1
End Enum
