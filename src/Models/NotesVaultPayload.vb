' Defines the serializable content of a notes vault: a root with type marker, version, revision
' and cleanup counters that holds area and category definitions, settings, note entries and
' tombstones for deleted items. Every property has a default, so a freshly constructed root is
' already a complete, empty vault of the current version.
Namespace Models

    Public Class NoteItemPayload

        ''' <summary>
        ''' Each new note gets its own GUID in hyphenated "D" form, and its type label defaults to
        ''' "Notes".
        ''' </summary>
        Public Property Id() As String = Guid.NewGuid().ToString("D")
        Public Property ItemType() As String = "Notes"
        Public Property AreaId() As String = String.Empty
        Public Property AreaNameSnapshot() As String = String.Empty
        Public Property CategoryId() As String = String.Empty
        Public Property CategoryNameSnapshot() As String = String.Empty
        Public Property Title() As String = String.Empty
        ''' <summary>
        ''' Note text is kept as UTF-8 bytes and starts as an empty array rather than Nothing.
        ''' </summary>
        Public Property ContentUtf8() As Byte() = Array.Empty(Of Byte)()
        ''' <summary>
        ''' Both timestamps take the construction time in UTC.
        ''' </summary>
        Public Property CreatedAtUtc() As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc() As DateTime = DateTime.UtcNow

    End Class

    Public Class NotesVaultSettingsPayload

        Public Property PreferredAreaFilterId() As String = String.Empty

    End Class

    Public Class NotesVaultPayload

        Public Const ExpectedPayloadType As String = "HeimdallNotesVault"
        Public Const CurrentVersion As Integer = 1

        ''' <summary>
        ''' Type and version defaults come from the constants above, so a new vault carries
        ''' "HeimdallNotesVault" and version 1.
        ''' </summary>
        Public Property PayloadType() As String = ExpectedPayloadType
        Public Property PayloadVersion() As Integer = CurrentVersion
        Public Property VaultId() As String = String.Empty
        Public Property Revision() As Long = 0
        Public Property CreatedAtUtc() As DateTime = DateTime.UtcNow
        Public Property UpdatedAtUtc() As DateTime = DateTime.UtcNow
        Public Property CleanupGeneration() As Long = 0
        ''' <summary>
        ''' Cleanup state starts at generation 0 with DateTime.MinValue as the last cleanup time.
        ''' </summary>
        Public Property LastCleanupUtc() As DateTime = DateTime.MinValue
        ''' <summary>
        ''' All lists start empty rather than Nothing, so a new vault can be filled without null
        ''' checks.
        ''' </summary>
        Public Property Areas() As List(Of VaultAreaDefinition) = New List(Of VaultAreaDefinition)()
        Public Property Categories() As List(Of VaultCategoryDefinition) = New List(Of VaultCategoryDefinition)()
        Public Property Settings() As NotesVaultSettingsPayload = New NotesVaultSettingsPayload()
        Public Property Entries() As List(Of NoteItemPayload) = New List(Of NoteItemPayload)()
        Public Property Tombstones() As List(Of VaultItemTombstonePayload) = New List(Of VaultItemTombstonePayload)()

    End Class

End Namespace
