' Defines the serializable content of a password vault, with the same root layout as the notes
' vault but its own settings type, VaultItemPayload entries and version 5. Defaults make a new
' instance an empty vault of the current version.
Namespace Models

    Public Class PasswordVaultPayload

        Public Const ExpectedPayloadType As String = "HeimdallPasswordVault"
        ''' <summary>
        ''' New payloads get version 5 through the PayloadVersion default.
        ''' </summary>
        Public Const CurrentVersion As Integer = 5

        Public Property PayloadType() As String = ExpectedPayloadType
        Public Property PayloadVersion() As Integer = CurrentVersion
        Public Property VaultId() As String = String.Empty
        Public Property Revision() As Long = 0
        Public Property CreatedAtUtc() As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc() As DateTime = DateTime.UtcNow
        Public Property CleanupGeneration() As Long = 0
        Public Property LastCleanupUtc() As DateTime = DateTime.MinValue
        Public Property Areas() As List(Of VaultAreaDefinition) = New List(Of VaultAreaDefinition)()
        Public Property Categories() As List(Of VaultCategoryDefinition) = New List(Of VaultCategoryDefinition)()
        Public Property Settings() As PasswordVaultSettingsPayload = New PasswordVaultSettingsPayload()
        ''' <summary>
        ''' Entries and tombstones both start as empty lists.
        ''' </summary>
        Public Property Entries() As List(Of VaultItemPayload) = New List(Of VaultItemPayload)()
        Public Property Tombstones() As List(Of VaultItemTombstonePayload) = New List(Of VaultItemTombstonePayload)()

    End Class

End Namespace
