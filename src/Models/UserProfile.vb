' Defines a user's persisted profile: version, name, creation time and password-verification data.
' It also holds nested settings for general options, FTP and the password manager. A freshly
' constructed profile has each settings object already created with its defaults.
Namespace Models

Public Class UserProfile
    Public Property Version As Integer = 1
    Public Property UserName As String
    Public Property CreatedAtUtc As DateTime
    ''' <summary>
    ''' Unlike the settings objects below, this has no initializer and stays Nothing until assigned.
    ''' </summary>
    Public Property PasswordVerification As PasswordVerificationInfo

    ' User-Einstellungen (Theme, etc.)
    Public Property Settings As New UserSettings()
    Public Property Ftp As New FtpSettings()
    Public Property PasswordManager As New PasswordManagerSettings()
End Class

''' <summary>
''' Keeps the Base64 salt and hash together with the memory (KiB), iteration and parallelism values
''' stored beside them.
''' </summary>
Public Class PasswordVerificationInfo
    Public Property SaltBase64 As String
    Public Property HashBase64 As String
    Public Property MemoryKiB As Integer
    Public Property Iterations As Integer
    Public Property Parallelism As Integer
End Class

Public Class UserSettings
    Public Property Theme As String = "Dunkel"
    Public Property AutoLockMinutes As Integer = 5
    Public Property UseRandomFileNames As Boolean = True
    Public Property DefaultOutputPath As String = ""
End Class

Public Class FtpSettings
    Public Property Host As String = ""
    ''' <summary>
    ''' Defaults to 21, the standard FTP control port.
    ''' </summary>
    Public Property Port As Integer = 21
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property RemotePath As String = ""
End Class

Public Class PasswordManagerSettings
    Public Property OnlineEnabled As Boolean = False
    Public Property OfflineEnabled As Boolean = True
    Public Property AutoSync As Boolean = False
    Public Property FtpFileName As String = "vault.hpf"
    Public Property LocalFileName As String = "vault_local.hpf"
    ''' <summary>
    ''' The element type is unconstrained Object. The list starts empty.
    ''' </summary>
    Public Property Entries As New List(Of Object) ' Platzhalter
End Class

End Namespace
