Namespace Services
    ''' <summary>
    ''' NotRequired is listed first, so it has value 0 and is the default.
    ''' </summary>
    Public Enum ProfilePasswordChangeCheckState
        NotRequired
        Ready
        Failed
    End Enum
End Namespace
