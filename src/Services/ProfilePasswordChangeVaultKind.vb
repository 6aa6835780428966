Namespace Services
    ''' <summary>
    ''' With no explicit values, PasswordManager is 0, Notes 1 and Urls 2.
    ''' </summary>
    Public Enum ProfilePasswordChangeVaultKind
        PasswordManager
        Notes
        Urls
    End Enum
End Namespace
