' Plain data classes with no logic of their own: area and category definitions, a settings
' payload, a profile file envelope, the key slots it holds and the profile payload. Categories
' point to an area through AreaId. The envelope keeps its payload as three Base64 strings named
' nonce, cipher and tag. Defaults are set at construction, so a fresh instance already has an id,
' timestamps and empty collections.
Namespace Models

    Public Class VaultAreaDefinition
        ''' <summary>
        ''' The "D" format gives 32 hex digits separated by hyphens, so each new instance gets its
        ''' own id unless one is assigned later.
        ''' </summary>
        Public Property Id As String = Guid.NewGuid().ToString("D")
        Public Property Name As String = String.Empty
        Public Property IsActive As Boolean = True
        Public Property SortOrder As Integer
        ''' <summary>
        ''' CreatedAtUtc and UpdatedAtUtc come from two separate reads of DateTime.UtcNow, so they
        ''' can differ slightly on a new instance.
        ''' </summary>
        Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
    End Class

    Public Class VaultCategoryDefinition
        Public Property Id As String = Guid.NewGuid().ToString("D")
        ''' <summary>
        ''' Empty by default, and nothing here checks that it matches an existing area Id.
        ''' </summary>
        Public Property AreaId As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property IsActive As Boolean = True
        Public Property SortOrder As Integer
        Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
    End Class

    Public Class PasswordVaultSettingsPayload
        Public Property PreferredAreaFilterId As String = String.Empty
    End Class

    Public Class ProfileFileEnvelope
        ''' <summary>
        ''' Magic and both version numbers are fixed defaults, which gives readers of an envelope
        ''' known values to compare against.
        ''' </summary>
        Public Property Magic As String = "HEIMDALL_PROFILE"
        Public Property EnvelopeVersion As Integer = 2
        Public Property PayloadVersion As Integer = 1
        ''' <summary>
        ''' Unlike the definition classes, these strings have no default and stay Nothing until they
        ''' are set.
        ''' </summary>
        Public Property ProfileId As String
        Public Property ProfileName As String
        Public Property DisplayName As String
        Public Property CreatedAtUtc As DateTime
        Public Property UpdatedAtUtc As DateTime
        Public Property LastLoginUtc As DateTime?
        ''' <summary>
        ''' PasswordSlot can be Nothing, while the USB and device slot lists start empty rather than
        ''' Nothing.
        ''' </summary>
        Public Property PasswordSlot As MasterKeySlot
        Public Property UsbKeySlots As New List(Of MasterKeySlot)()
        Public Property DeviceLoginSlots As New List(Of MasterKeySlot)()
        Public Property PayloadNonceBase64 As String
        Public Property PayloadCipherBase64 As String
        Public Property PayloadTagBase64 As String
    End Class

    Public Class MasterKeySlot
        Public Property SlotId As String
        Public Property SlotVersion As Integer = 1
        Public Property PinProtection As SlotPinProtection
        Public Property SlotType As String
        Public Property SlotIndex As Integer
        Public Property DisplayName As String
        Public Property Label As String
        Public Property CreatedAtUtc As DateTime
        Public Property UpdatedAtUtc As DateTime
        Public Property Enabled As Boolean = True
        Public Property Revoked As Boolean = False
        Public Property KeyId As String
        ''' <summary>
        ''' UnlimitedValidity and TimeValidationMode are separate fields with matching defaults, and
        ''' nothing here keeps them consistent with each other or with the nullable dates.
        ''' </summary>
        Public Property ValidFromUtc As DateTime?
        Public Property ValidUntilUtc As DateTime?
        Public Property UnlimitedValidity As Boolean = True
        Public Property TimeValidationMode As String = "Unlimited"
        Public Property InactivityLockEnabled As Boolean = False
        ''' <summary>
        ''' Defaults to 30 even though InactivityLockEnabled starts False.
        ''' </summary>
        Public Property MaxInactiveDays As Integer = 30
        Public Property LastSeenUtc As DateTime?
        Public Property UsbHardwareBindingRequired As Boolean = True
        ''' <summary>
        ''' The KDF fields default to Nothing or 0, so they carry meaning only once they are filled
        ''' in.
        ''' </summary>
        Public Property KdfName As String
        Public Property KdfMemoryKiB As Integer
        Public Property KdfIterations As Integer
        Public Property KdfParallelism As Integer
        Public Property SaltBase64 As String
        Public Property EncryptedSecretBase64 As String
        Public Property NonceBase64 As String
        Public Property TagBase64 As String
    End Class

    Public Class ProfilePayload
        ''' <summary>
        ''' Its default of 1 matches the envelope's PayloadVersion default, but the two properties
        ''' are not linked.
        ''' </summary>
        Public Property PayloadVersion As Integer = 1
        Public Property ProfileId As String
        Public Property ProfileName As String
        Public Property ProfileDescription As String
        Public Property CreatedAtUtc As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow
        ''' <summary>
        ''' Nothing by default, unlike the collections below, which are created empty at
        ''' construction.
        ''' </summary>
        Public Property DefaultFilePasswordBytes As Byte()
        Public Property Settings As New Dictionary(Of String, String)()
        Public Property Favorites As New List(Of String)()
        Public Property KnownPaths As New List(Of String)()
        Public Property Storage As New StorageSettings()
        Public Property PasswordManager As New PasswordManagerSettingsPayload()
        Public Property PasswordManagerPreferences As New PasswordManagerPreferencesPayload()
        Public Property Notes As New NotesSettingsPayload()
        Public Property NotesPreferences As New NotesPreferencesPayload()
        Public Property Urls As New UrlSettingsPayload()
        Public Property UrlPreferences As New UrlPreferencesPayload()
        Public Property QuickCrypt As New QuickCryptProfilePayload()
        Public Property FtpAccounts As New List(Of FtpAccountPayload)()
    End Class

End Namespace
