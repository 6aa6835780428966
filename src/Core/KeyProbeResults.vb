Namespace Core
''' <summary>
''' Plain mutable holder with auto-implemented properties and no validation, so every string starts
''' as Nothing and every flag as False until set.
''' </summary>
Public Class UsbKeyProbeResult
    Public Property UsbKeyFilePath As String
    Public Property DriveRoot As String
    Public Property KeyId As String
    Public Property Label As String
    Public Property ProfilePath As String
    Public Property ProfileId As String
    Public Property ProfileName As String

    ''' <summary>
    ''' These flags are stored independently and none is derived from another, so whoever fills the
    ''' result must keep them consistent.
    ''' </summary>
    Public Property IsKeyFileValid As Boolean
    Public Property IsLinkedToProfile As Boolean
    Public Property IsSlotUsable As Boolean

    Public Property HardwareBindingRequired As Boolean
    Public Property HardwareBindingFailed As Boolean
    Public Property HardwareSecurityWarning As Boolean

    ''' <summary>
    ''' CanLogin and HasError are plain stored values, not computed from RequiresPin or the validity
    ''' flags above.
    ''' </summary>
    Public Property RequiresPin As Boolean
    Public Property CanLogin As Boolean
    Public Property HasError As Boolean

    Public Property StatusText As String
    Public Property HardwareStatusText As String
    Public Property KeepAliveStatusText As String
End Class

''' <summary>
''' Mirrors UsbKeyProbeResult, but has a key file path instead of a drive root, adds
''' IsProfileFileFound and IsOrphaned, and lacks HardwareBindingRequired.
''' </summary>
Public Class DeviceKeyProbeResult
    Public Property DeviceKeyFilePath As String
    Public Property KeyId As String
    Public Property Label As String
    Public Property ProfilePath As String
    Public Property ProfileId As String
    Public Property ProfileName As String

    ''' <summary>
    ''' A fresh instance reports every check as False, so a flag that was never set reads the same
    ''' as a failed check.
    ''' </summary>
    Public Property IsKeyFileValid As Boolean
    Public Property IsProfileFileFound As Boolean
    Public Property IsOrphaned As Boolean
    Public Property IsLinkedToProfile As Boolean
    Public Property IsSlotUsable As Boolean

    Public Property HardwareBindingFailed As Boolean
    Public Property HardwareSecurityWarning As Boolean

    Public Property RequiresPin As Boolean
    Public Property CanLogin As Boolean
    Public Property HasError As Boolean

    Public Property StatusText As String
    Public Property HardwareStatusText As String
    Public Property KeepAliveStatusText As String
End Class
End Namespace
