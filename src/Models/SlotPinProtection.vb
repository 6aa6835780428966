' Holds the persisted state of a slot key's PIN protection: a version, mode, salt, wrapped and
' recovery forms of the slot, and failed-attempt and lockout data.
Namespace Models

''' <summary>
''' Persistiert den Schutz des XChaCha-Slot-Keys mit PIN/Override.
''' </summary>
Public Class SlotPinProtection
    Public Property Version As Integer = 1
    Public Property Mode As SlotPinMode
    Public Property Salt As String
    Public Property WrappedSlot As String
    Public Property RecoverySlot As String
    Public Property FailedAttempts As Integer
    ''' <summary>
    ''' Nullable, so a record can carry no lockout time at all.
    ''' </summary>
    Public Property LockedUntilUtc As DateTime?
    Public Property RequiresProfilePassword As Boolean
End Class

End Namespace
