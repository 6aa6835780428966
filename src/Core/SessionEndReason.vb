Namespace Core
    ''' <summary>
    ''' Members have implicit values: Logout 0, ProfileChange 1, Timeout 2, in declaration order.
    ''' </summary>
    Public Enum SessionEndReason
        Logout
        ProfileChange
        Timeout
    End Enum
End Namespace
