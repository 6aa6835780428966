Namespace Models

    ''' <summary>
    ''' File is 0, so an unset item type reads as File.
    ''' </summary>
    Public Enum CollectionItemType
        File
        Folder
    End Enum

End Namespace
