Namespace Services
    ''' <summary>
    ''' Values follow declaration order, so None is 0 and the default value.
    ''' </summary>
    Public Enum ProfilePasswordChangeRecoveryMode
        None
        Rollback
        CleanupOnly
    End Enum
End Namespace
