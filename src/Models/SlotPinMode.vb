Namespace Models
    ''' <summary>
    ''' What a wrong slot PIN causes. The values are stored in the profile file and bound into the
    ''' PIN data's AAD; there is no 0 member, so an unset value is refused.
    ''' </summary>
    Public Enum SlotPinMode
        Delay = 1
        TimedLock = 2
        ProfileLock = 3
        Paranoia = 4
    End Enum
End Namespace
