Namespace Models
    ''' <summary>
    ''' Root object of the decrypted URL vault payload.
    ''' Contains all areas, categories, payload items, and tombstones in memory.
    ''' </summary>
    Public Class UrlVaultPayload

        ''' <summary>
        ''' Marker for valid Heimdall URL vault payloads.
        ''' </summary>
        Public Const ExpectedPayloadType As String = "HeimdallUrlVault"

        ''' <summary>
        ''' Current supported payload format version.
        ''' </summary>
        Public Const CurrentVersion As Integer = 1

        ''' <summary>
        ''' Logical type of this payload.
        ''' Must be "HeimdallUrlVault" for valid vaults.
        ''' </summary>
        Public Property PayloadType As String = ExpectedPayloadType

        ''' <summary>
        ''' Payload format version for compatibility and migration.
        ''' </summary>
        Public Property PayloadVersion As Integer = CurrentVersion

        ''' <summary>
        ''' Stable identifier for this vault instance.
        ''' </summary>
        Public Property VaultId As String = String.Empty

        ''' <summary>
        ''' Revision number of the vault.
        ''' </summary>
        Public Property Revision As Long = 0

        ''' <summary>
        ''' Timestamp when this vault was initially created (UTC).
        ''' </summary>
        Public Property CreatedAtUtc As Date = DateTime.UtcNow

        ''' <summary>
        ''' Timestamp of the last modification (UTC).
        ''' </summary>
        Public Property UpdatedAtUtc As Date = DateTime.UtcNow

        ''' <summary>
        ''' Increment marker for cleanup operations.
        ''' </summary>
        Public Property CleanupGeneration As Long = 0

        ''' <summary>
        ''' Last cleanup timestamp (UTC).
        ''' </summary>
        Public Property LastCleanupUtc As Date = DateTime.MinValue

        ''' <summary>
        ''' All defined areas.
        ''' </summary>
        Public Property Areas As List(Of VaultAreaDefinition) = New List(Of VaultAreaDefinition)()

        ''' <summary>
        ''' All defined categories.
        ''' </summary>
        Public Property Categories As List(Of VaultCategoryDefinition) = New List(Of VaultCategoryDefinition)()

        ''' <summary>
        ''' URL-specific settings.
        ''' </summary>
        Public Property Settings As UrlVaultSettingsPayload = New UrlVaultSettingsPayload()

        ''' <summary>
        ''' All decrypted entries.
        ''' </summary>
        Public Property Entries As List(Of UrlItemPayload) = New List(Of UrlItemPayload)()

        ''' <summary>
        ''' Deletion markers.
        ''' </summary>
        Public Property Tombstones As List(Of VaultItemTombstonePayload) = New List(Of VaultItemTombstonePayload)()

    End Class

    ''' <summary>
    ''' URL vault specific settings.
    ''' </summary>
    Public Class UrlVaultSettingsPayload

        ''' <summary>
        ''' Preferred area filter ID for the UI.
        ''' </summary>
        Public Property PreferredAreaFilterId As String = String.Empty

    End Class
End Namespace
