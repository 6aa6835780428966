Namespace Models
    ''' <summary>
    ''' Decrypted item data for a password manager entry.
    ''' This structure is only held in memory, never persisted in plaintext.
    ''' </summary>
    Public Class VaultItemPayload

        ''' <summary>
        ''' Unique item identifier.
        ''' </summary>
        Public Property Id As String = Guid.NewGuid().ToString("D")

        ''' <summary>
        ''' Item category (e.g. "PasswordManager").
        ''' </summary>
        Public Property ItemType As String = "PasswordManager"

        ''' <summary>
        ''' Identifier of the area (profile, project, etc.) to which this item belongs.
        ''' </summary>
        Public Property AreaId As String = String.Empty

        ''' <summary>
        ''' Cached display name of the area (snapshot, may be outdated if the area gets renamed).
        ''' </summary>
        Public Property AreaNameSnapshot As String = String.Empty

        ''' <summary>
        ''' Identifier of the category within the area (e.g. "Shopping", "Social Media").
        ''' </summary>
        Public Property CategoryId As String = String.Empty
        ''' <summary>
        ''' Cached display name of the category, a snapshot like AreaNameSnapshot; nothing in this
        ''' class updates it when the category is renamed.
        ''' </summary>
        Public Property CategoryNameSnapshot As String = String.Empty

        ''' <summary>
        ''' Title of the entry (e.g. "Amazon.de" or "PayPal").
        ''' </summary>
        Public Property Title As String = String.Empty

        ''' <summary>
        ''' Username or login name for this account.
        ''' </summary>
        Public Property UserName As String = String.Empty

        ''' <summary>
        ''' Email address associated with this account.
        ''' </summary>
        Public Property Email As String = String.Empty

        ''' <summary>
        ''' URL of the associated website or service.
        ''' </summary>
        Public Property Url As String = String.Empty

        ''' <summary>
        ''' UTF-8 encoded password for this account.
        ''' Only held in memory, never persisted in plaintext.
        ''' </summary>
        Public Property SecretUtf8 As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' Optional UTF-8 encoded PIN separate from the main password.
        ''' Only held in memory, never persisted in plaintext.
        ''' </summary>
        Public Property PinUtf8 As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' UTF-8 encoded Base32 secret for generating TOTP codes.
        ''' Only held in memory, never persisted in plaintext.
        ''' </summary>
        Public Property TotpSecretUtf8 As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' UTF-8 encoded list of backup codes.
        ''' Only held in memory, never persisted in plaintext.
        ''' </summary>
        Public Property RecoveryCodesUtf8 As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' Free text notes for this account.
        ''' </summary>
        Public Property Notes As String = String.Empty

        ''' <summary>
        ''' Timestamp when this entry was initially created (UTC).
        ''' </summary>
        Public Property CreatedAtUtc As DateTime = DateTime.UtcNow

        ''' <summary>
        ''' Timestamp of the last modification (UTC).
        ''' </summary>
        Public Property UpdatedAtUtc As DateTime = DateTime.UtcNow

    End Class
End Namespace
