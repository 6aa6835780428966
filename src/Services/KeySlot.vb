Namespace Services
''' <summary>
''' Optionen beim Anlegen eines USB-Key-Slots.
''' Enthält die Zeitvalidierungs- und Inaktivitätseinstellungen.
''' </summary>
Public Class UsbKeySlotCreationOptions
    Public Property Label As String
    ''' <summary>
    ''' Nothing leaves the bound unset; DateTime? does not enforce DateTimeKind.Utc.
    ''' </summary>
    Public Property ValidFromUtc As DateTime?
    Public Property ValidUntilUtc As DateTime?
    ''' <summary>
    ''' Default matches TimeValidationMode "Unlimited", but the class does not keep the two in step.
    ''' </summary>
    Public Property UnlimitedValidity As Boolean = True
    Public Property TimeValidationMode As String = "Unlimited"
    Public Property InactivityLockEnabled As Boolean = False
    ''' <summary>
    ''' Stays 30 even while InactivityLockEnabled is False.
    ''' </summary>
    Public Property MaxInactiveDays As Integer = 30
    ''' <summary>
    ''' Wenn diese Option aktiv ist, wird der Key-Slot enger an einen konkreten Datenträger gebunden.
    ''' </summary>
    Public Property UsbHardwareBindingRequired As Boolean = True
    Public Property KeyId As String
End Class


''' <summary>
''' Optionen beim Anlegen eines geräte-lokalen Login-Slots neben dem aktuellen USB-Datenträger.
''' Anders als bei UsbKeySlotCreationOptions existiert hier keine Hardware-Bindung;
''' der Slot ermöglicht den Login mit demselben Passwort auf einem anderen Rechner.
''' </summary>
Public Class DeviceLoginSlotCreationOptions
    ''' <summary>
    ''' These fields mirror UsbKeySlotCreationOptions without a shared base type, so a change to one
    ''' class does not reach the other.
    ''' </summary>
    Public Property Label As String
    Public Property ValidFromUtc As DateTime?
    Public Property ValidUntilUtc As DateTime?
    Public Property UnlimitedValidity As Boolean = True
    Public Property TimeValidationMode As String = "Unlimited"
    Public Property InactivityLockEnabled As Boolean = False
    Public Property MaxInactiveDays As Integer = 30
    Public Property KeyId As String
End Class

End Namespace
