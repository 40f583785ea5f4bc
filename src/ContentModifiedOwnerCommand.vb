' cmd codes of content-modified messages (mt MessageContentType.MODIFIED_FILE); value chosen here.
Public Enum ContentModifiedOwnerCommand
    ' Rooms' photo keys: asked for (the rooms listed in the body, comma separated), or told (from the room, its new key as body).
    UpdatePhotoKey = 1
End Enum
