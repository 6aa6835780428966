Namespace Services

    ''' <summary>
    ''' What a critical operation is doing; HeimdallOperationService only keeps it as a tag.
    ''' </summary>
    Public Enum HeimdallOperationKind
        EncryptFiles
        CreateArchive
        Decryption
        Rewrap
        ArchiveScan
        ArchiveValidation
        ArchiveExtraction
        FileInformationRead
        CredentialRotation
    End Enum

End Namespace
