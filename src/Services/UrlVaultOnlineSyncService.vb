' Keeps a password-encrypted URL vault in step with a copy on an FTP, FTPS or SFTP server, and can
' replace the local file with the server copy or purge tombstones locally and online. Each public
' Async method runs a blocking worker on the thread pool. That worker validates settings and
' dispatches on the protocol to a transport routine, which pulls the remote file into memory. For
' a sync, both vaults are decrypted and merged into the local payload, which is saved if its
' content changed and uploaded when either side differed. Failures come back as result messages,
' not exceptions.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports WPFLernenUI.Heimdall.Models

Namespace Services
''' <summary>
''' Holds no instance state: apart from two constants, every member is Shared, and the private
''' constructor below blocks instantiation, so concurrent calls share no fields of this class.
''' </summary>
Public NotInheritable Class UrlVaultOnlineSyncService

    ''' <summary>
    ''' Upper bound on a downloaded vault, 64 MiB (67,108,864 bytes). ReadStreamToLimitedBytes
    ''' enforces it while reading an FTP stream, and ToLimitedByteArray enforces it after an SFTP
    ''' download has finished. Both throw InvalidDataException when it is exceeded.
    ''' </summary>
    Private Const MaxOnlineVaultBytes As Long = 64L * 1024L * 1024L
    ''' <summary>
    ''' Item type stamped onto every entry and tombstone cloned into a merged vault, whatever the
    ''' source record carried.
    ''' </summary>
    Private Const UrlVaultItemType As String = "Url"

    ''' <summary>
    ''' Which kind of record stands for an item id on one side of the merge. When a side has neither
    ''' kind, BuildEventState returns Nothing rather than a state with None.
    ''' </summary>
    Private Enum UrlEventKind
        None = 0
        Entry = 1
        Tombstone = 2
    End Enum

    ''' <summary>
    ''' Tags each area or category record with the vault it came from. This lets canonical-id choice
    ''' prefer local records and lets each side's id map be filled separately.
    ''' </summary>
    Private Enum StructureSource
        Local = 0
        Online = 1
    End Enum

    ''' <summary>
    ''' The single candidate one side offers for an item id: either its live entry or its tombstone,
    ''' together with the UTC timestamp that ChooseWinningState compares against the other side.
    ''' </summary>
    Private NotInheritable Class UrlEventState
        Public Property Kind As UrlEventKind
        Public Property TimestampUtc As Date
        Public Property Entry As UrlItemPayload
        Public Property Tombstone As VaultItemTombstonePayload
    End Class

    ''' <summary>
    ''' A cloned area plus its origin. MergeAreas keeps these in a list whose indices act as the
    ''' union-find nodes.
    ''' </summary>
    Private NotInheritable Class AreaMergeRecord
        Public Property Source As StructureSource
        Public Property Area As VaultAreaDefinition
    End Class

    ''' <summary>
    ''' A cloned category, already pointing at its final area id, plus its origin. MergeCategories
    ''' uses the list indices as union-find nodes.
    ''' </summary>
    Private NotInheritable Class CategoryMergeRecord
        Public Property Source As StructureSource
        Public Property Category As VaultCategoryDefinition
    End Class

    ''' <summary>
    ''' Private constructor, so the class is reachable only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs SyncOnlineVault on the thread pool so network and file I/O do not block the caller. The
    ''' worker catches exceptions itself, so the task completes with a result object carrying the
    ''' message instead of faulting.
    ''' </summary>
    Public Shared Function SyncOnlineVaultAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As Task(Of UrlVaultOnlineSyncResult)

        Return Task.Run(Function() SyncOnlineVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function

    ''' <summary>
    ''' Thread-pool wrapper for AdoptOnlineVaultAsLocal. Errors arrive as the result's Message, not
    ''' as a faulted task.
    ''' </summary>
    Public Shared Function AdoptOnlineVaultAsLocalAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As Task(Of UrlVaultOnlineSyncResult)

        Return Task.Run(Function() AdoptOnlineVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function

    ''' <summary>
    ''' Thread-pool wrapper for CleanupTombstonesOnline. It returns a maintenance result rather than
    ''' a sync result, because the cleanup ends with a local tombstone purge.
    ''' </summary>
    Public Shared Function CleanupTombstonesOnlineAsync(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As Task(Of UrlVaultMaintenanceResult)

        Return Task.Run(Function() CleanupTombstonesOnline(storage, onlineFileName, localVaultFilePath, masterPasswordBytes))
    End Function

    Private Shared Function SyncOnlineVault(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        ' Early exits return this object with only Message filled in.
        Dim result As New UrlVaultOnlineSyncResult()

        Try
            Dim validationError As String = Nothing
            ' Settings and the local file are checked before the password, so a misconfigured
            ' profile reports its configuration problem first.
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationError) Then
                result.Message = validationError
                Return result
            End If

            ' The password bytes are only passed on here. Further down they decrypt both vaults
            ' and re-encrypt the merged one.
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            ' Matching trims and upper-cases the protocol, so " sftp " selects SFTP. A missing or
            ' empty protocol takes the FTP branch, where TLS stays off because CreateFtpRequest
            ' enables it only for FTPS.
            Select Case If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
                Case "SFTP"
                    Return SyncSftpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case "FTPS", "FTP", ""
                    Return SyncFtpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case Else
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & storage.OnlineProtocol
                    Return result
            End Select

        Catch ex As Exception
            ' Any exception from validation, transport or merging becomes the result's message, so
            ' nothing escapes into the task.
            result.Message = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Same validation and protocol dispatch as SyncOnlineVault, but the transport routine
    ''' overwrites the local file with the server bytes instead of merging them.
    ''' </summary>
    Private Shared Function AdoptOnlineVaultAsLocal(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        Dim result As New UrlVaultOnlineSyncResult()

        Try
            Dim validationError As String = Nothing
            ' The local vault must exist even though it is about to be replaced. Its current
            ' contents become the backup copy made before overwriting.
            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationError) Then
                result.Message = validationError
                Return result
            End If

            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            Select Case If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
                Case "SFTP"
                    Return AdoptSftpVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case "FTPS", "FTP", ""
                    Return AdoptFtpVaultAsLocal(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

                Case Else
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & storage.OnlineProtocol
                    Return result
            End Select

        Catch ex As Exception
            result.Message = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Same validation and dispatch as the sync worker, leading to routines that sync first and
    ''' purge tombstones afterwards.
    ''' </summary>
    Private Shared Function CleanupTombstonesOnline(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultMaintenanceResult

        Dim result As New UrlVaultMaintenanceResult()

        Try
            Dim validationError As String = Nothing

            If Not ValidateArguments(storage, onlineFileName, localVaultFilePath, validationError) Then
                result.Message = validationError
                Return result
            End If

            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                result.Message = "Masterpasswort der aktiven Sitzung fehlt."
                Return result
            End If

            ' Each branch runs a full sync before purging, so deletions from both sides are merged
            ' into the local file before any tombstone is discarded.
            Select Case If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()

                Case "SFTP"
                    Return CleanupSftpTombstones(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes
                    )

                Case "FTPS", "FTP", ""
                    Return CleanupFtpTombstones(
                        storage,
                        onlineFileName,
                        localVaultFilePath,
                        masterPasswordBytes
                    )

                Case Else
                    result.Message = "Online-Protokoll wird nicht unterstützt: " & storage.OnlineProtocol
                    Return result

            End Select

        Catch ex As Exception
            result.Message = ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Checks the settings in a fixed order and reports only the first failure through
    ''' failureReason. A result of True leaves failureReason as Nothing.
    ''' </summary>
    Private Shared Function ValidateArguments(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        ByRef failureReason As String
    ) As Boolean

        failureReason = Nothing

        If storage Is Nothing Then
            failureReason = "StorageSettings fehlen."
            Return False
        End If

        If String.IsNullOrWhiteSpace(storage.OnlineHost) Then
            failureReason = "Online-Host fehlt."
            Return False
        End If

        If String.IsNullOrWhiteSpace(storage.OnlineUserName) Then
            failureReason = "Online-Benutzername fehlt."
            Return False
        End If

        ' Ports outside 1 to 65535 are rejected here rather than surfacing later as a Uri or
        ' socket error.
        If storage.OnlinePort <= 0 OrElse storage.OnlinePort > 65535 Then
            failureReason = "Online-Port ist ungültig."
            Return False
        End If

        If String.IsNullOrWhiteSpace(onlineFileName) Then
            failureReason = "Online-Dateiname fehlt."
            Return False
        End If

        ' Every operation needs an existing local vault file. A first upload sends this file
        ' unchanged as the initial online copy.
        If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse Not File.Exists(localVaultFilePath) Then
            failureReason = "Lokale URL-Vault wurde nicht gefunden."
            Return False
        End If

        Select Case If(storage.OnlineProtocol, String.Empty).Trim().ToUpperInvariant()
            Case "SFTP"
                ' SFTP accepts either a password or a key path. When a key path is set, the file
                ' must exist, and CreateSftpClient then authenticates with the key alone.
                If String.IsNullOrWhiteSpace(storage.OnlinePassword) AndAlso String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) Then
                    failureReason = "Für SFTP fehlt Passwort oder SSH-Key."
                    Return False
                End If

                If Not String.IsNullOrWhiteSpace(storage.SshPrivateKeyPath) AndAlso Not File.Exists(storage.SshPrivateKeyPath) Then
                    failureReason = "SSH-Key-Datei wurde nicht gefunden."
                    Return False
                End If

            ' Every other protocol value, including unsupported ones, needs a password here. An
            ' unsupported protocol with a password passes this check and is rejected later by the
            ' caller's Select Case.
            Case Else
                If String.IsNullOrWhiteSpace(storage.OnlinePassword) Then
                    failureReason = "Online-Passwort fehlt."
                    Return False
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Decrypts the local file and the downloaded bytes with the same master password, merges the
    ''' online vault into the local payload, and saves it when the merged content differs. It does
    ''' not upload anything itself; it sets OnlineUploadRequired so the transport routine can send
    ''' the saved local file.
    ''' </summary>
    Private Shared Function MergeOnlineBytesIntoLocalFile(
        localVaultFilePath As String,
        onlineEncryptedBytes As Byte(),
        masterPasswordBytes As Byte(),
        remoteDisplayPath As String
    ) As UrlVaultOnlineSyncResult

        ' ExistsAlready is set because callers reach this method only after finding the remote
        ' file.
        Dim result As New UrlVaultOnlineSyncResult() With {
            .ExistsAlready = True,
            .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
        }

        Dim localVault As UrlVaultPayload = Nothing
        Dim onlineVault As UrlVaultPayload = Nothing
        Dim loadError As String = Nothing

        Try
            ' Das lokale Vault-File bleibt exakt bei seinem Namen. Der Online-Inhalt wird nur
            ' im RAM eingelesen. StorageSettings.OnlineFileName spielt hier bewusst keine Rolle.
            If Not UrlVaultFileService.LoadVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, loadError) Then
                result.Message = "Lokale URL-Vault konnte nicht gelesen werden: " & loadError
                Return result
            End If

            ' The online vault is decrypted from memory only; this method writes no copy of it to
            ' disk.
            If Not UrlVaultFileService.LoadVaultWithPasswordFromBytes(onlineEncryptedBytes, masterPasswordBytes, onlineVault, loadError) Then
                result.Message = "Online-URL-Vault konnte nicht aus dem RAM gelesen werden: " & loadError
                Return result
            End If

            ' Ids are trimmed here and compared case-insensitively below.
            result.LocalVaultId = If(localVault.VaultId, String.Empty).Trim()
            result.OnlineVaultId = If(onlineVault.VaultId, String.Empty).Trim()

            ' Both ids must be non-blank and equal. Otherwise the vaults are treated as unrelated
            ' and the method returns before merging or saving, with Success never set and
            ' IsVaultIdMismatch flagged for the caller.
            If String.IsNullOrWhiteSpace(result.LocalVaultId) OrElse
               String.IsNullOrWhiteSpace(result.OnlineVaultId) OrElse
               Not String.Equals(result.LocalVaultId, result.OnlineVaultId, StringComparison.OrdinalIgnoreCase) Then

                result.IsVaultIdMismatch = True
                result.Message = "Online-URL-Vault vorhanden, aber VaultId passt nicht zur lokalen URL-Vault. Kein Abgleich."
                Return result
            End If

            ' Replaces null collections with empty ones so the counts and the merge can iterate
            ' without null checks.
            NormalizeVaultCollections(localVault)
            NormalizeVaultCollections(onlineVault)

            result.LocalEntryCount = localVault.Entries.Count
            result.OnlineEntryCount = onlineVault.Entries.Count
            result.LocalTombstoneCount = localVault.Tombstones.Count
            result.OnlineTombstoneCount = onlineVault.Tombstones.Count

            ' The fingerprints taken before the merge are compared with the merged fingerprint to
            ' judge each side separately. For example, if online only adds one entry, the merged
            ' vault differs from the local one (localChanged true) but equals the online one
            ' (onlineChanged false).
            Dim localFingerprint As String = BuildSemanticFingerprint(localVault)
            Dim onlineFingerprint As String = BuildSemanticFingerprint(onlineVault)

            ' Mutates localVault in place so that it becomes the merged vault. The entry objects
            ' of onlineVault are also rewritten during remapping.
            MergeVaultPayload(localVault, onlineVault)

            Dim mergedFingerprint As String = BuildSemanticFingerprint(localVault)

            Dim localChanged As Boolean = Not String.Equals(localFingerprint, mergedFingerprint, StringComparison.Ordinal)
            Dim onlineChanged As Boolean = Not String.Equals(onlineFingerprint, mergedFingerprint, StringComparison.Ordinal)

            ' The file is rewritten only when the merged content differs semantically from what
            ' was loaded, so an already current local file stays untouched.
            If localChanged Then
                If Not UrlVaultFileService.SaveVaultWithPassword(localVaultFilePath, masterPasswordBytes, localVault, loadError) Then
                    result.Message = "Gemergte lokale URL-Vault konnte nicht gespeichert werden: " & loadError
                    Return result
                End If

                result.LocalChanged = True
            End If

            ' An upload is requested when either side differed from the merged state. If only
            ' online differed, the untouched local file already holds the merged content, so it
            ' can be uploaded as it is.
            result.OnlineUploadRequired = onlineChanged OrElse localChanged
            result.OnlineChanged = result.OnlineUploadRequired
            result.FinalLocalEntryCount = localVault.Entries.Count
            result.FinalLocalTombstoneCount = localVault.Tombstones.Count
            result.Success = True
            result.Message = BuildSyncMessage(result)

            Return result

        Finally
            UrlVaultFileService.ClearSensitiveData(localVault)
            UrlVaultFileService.ClearSensitiveData(onlineVault)
        End Try
    End Function

    ''' <summary>
    ''' Merges onlineVault into localVault. Areas go first because categories are keyed by final
    ''' area id, and categories go before entries because entries are rewritten to canonical area
    ''' and category ids. Only then are entries and tombstones resolved per item id by timestamp.
    ''' </summary>
    Private Shared Sub MergeVaultPayload(localVault As UrlVaultPayload, onlineVault As UrlVaultPayload)
        ' Each map sends an area id, as it appears on its side, to the canonical id of its merged
        ' group. MergeAreas fills both maps.
        Dim localAreaIdMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim onlineAreaIdMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim mergedAreas As List(Of VaultAreaDefinition) = MergeAreas(
            localVault.Areas,
            onlineVault.Areas,
            localAreaIdMap,
            onlineAreaIdMap
        )

        Dim localCategoryIdMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim onlineCategoryIdMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim mergedCategories As List(Of VaultCategoryDefinition) = MergeCategories(
            localVault.Categories,
            onlineVault.Categories,
            mergedAreas,
            localAreaIdMap,
            onlineAreaIdMap,
            localCategoryIdMap,
            onlineCategoryIdMap
        )

        ' Entries on both sides are rewritten to the merged structure before winners are picked,
        ' so whichever side wins already refers to ids that exist in the merged areas and
        ' categories.
        RemapEntriesToMergedStructure(localVault.Entries, localAreaIdMap, localCategoryIdMap, mergedAreas, mergedCategories)
        RemapEntriesToMergedStructure(onlineVault.Entries, onlineAreaIdMap, onlineCategoryIdMap, mergedAreas, mergedCategories)
        ' Only localVault.Settings is kept in the merged payload, so only the local preferred area
        ' filter is remapped.
        RemapPreferredAreaFilter(localVault.Settings, localAreaIdMap, mergedAreas)

        Dim localTombstones As IEnumerable(Of VaultItemTombstonePayload) = localVault.Tombstones
        Dim onlineTombstones As IEnumerable(Of VaultItemTombstonePayload) = onlineVault.Tombstones

        ' Only the side with the higher CleanupGeneration contributes tombstones; equal
        ' generations keep both sets. Example: local generation 3 and online 2 drop every online
        ' tombstone, so only local tombstones and both sides' entries compete.
        If localVault.CleanupGeneration > onlineVault.CleanupGeneration Then
            onlineTombstones = Enumerable.Empty(Of VaultItemTombstonePayload)()
        ElseIf onlineVault.CleanupGeneration > localVault.CleanupGeneration Then
            localTombstones = Enumerable.Empty(Of VaultItemTombstonePayload)()
        End If

        ' Per-side lookups by id, each reduced to the newest record per id by ToEntryMap and
        ' ToTombstoneMap.
        Dim localEntries As Dictionary(Of String, UrlItemPayload) = ToEntryMap(localVault.Entries)
        Dim onlineEntries As Dictionary(Of String, UrlItemPayload) = ToEntryMap(onlineVault.Entries)
        Dim localTombstoneMap As Dictionary(Of String, VaultItemTombstonePayload) = ToTombstoneMap(localTombstones)
        Dim onlineTombstoneMap As Dictionary(Of String, VaultItemTombstonePayload) = ToTombstoneMap(onlineTombstones)

        ' Every id seen on either side, as an entry or a tombstone, compared case-insensitively
        ' like the maps.
        Dim allIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each id As String In localEntries.Keys
            allIds.Add(id)
        Next
        For Each id As String In onlineEntries.Keys
            allIds.Add(id)
        Next
        For Each id As String In localTombstoneMap.Keys
            allIds.Add(id)
        Next
        For Each id As String In onlineTombstoneMap.Keys
            allIds.Add(id)
        Next

        Dim mergedEntries As New List(Of UrlItemPayload)()
        Dim mergedTombstones As New List(Of VaultItemTombstonePayload)()

        ' Ids are processed in case-insensitive order, so the merged entry and tombstone lists
        ' come out sorted by id.
        For Each id As String In allIds.OrderBy(Function(value) value, StringComparer.OrdinalIgnoreCase)
            ' Each side first settles its own entry-versus-tombstone conflict, then the two
            ' results are compared. Example: a local entry updated at 10:00 against an online
            ' tombstone deleted at 11:00 yields the tombstone, so the entry disappears from the
            ' merged vault.
            Dim localState As UrlEventState = BuildEventState(id, localEntries, localTombstoneMap)
            Dim onlineState As UrlEventState = BuildEventState(id, onlineEntries, onlineTombstoneMap)
            Dim winner As UrlEventState = ChooseWinningState(localState, onlineState)

            If winner Is Nothing Then
                Continue For
            End If

            ' Each id ends up either as an entry or as a tombstone, never both. The winner is
            ' cloned, so the merged lists share no objects or note buffers with the loaded
            ' payloads.
            If winner.Kind = UrlEventKind.Entry AndAlso winner.Entry IsNot Nothing Then
                mergedEntries.Add(CloneEntry(winner.Entry))
            ElseIf winner.Kind = UrlEventKind.Tombstone AndAlso winner.Tombstone IsNot Nothing Then
                mergedTombstones.Add(CloneTombstone(winner.Tombstone))
            End If
        Next

        ' Replacing the lists turns localVault into the merged result. Generation and last-cleanup
        ' time take the larger value of the two sides.
        localVault.Entries = mergedEntries
        localVault.Tombstones = mergedTombstones
        localVault.Areas = mergedAreas
        localVault.Categories = mergedCategories
        localVault.CleanupGeneration = Math.Max(localVault.CleanupGeneration, onlineVault.CleanupGeneration)
        localVault.LastCleanupUtc = MaxUtc(localVault.LastCleanupUtc, onlineVault.LastCleanupUtc)

        If localVault.Settings Is Nothing Then
            localVault.Settings = New UrlVaultSettingsPayload()
        End If
    End Sub

    ''' <summary>
    ''' Resolves one side's state for an id from its entry and tombstone maps, or returns Nothing if
    ''' the side has neither. When both exist, timestamps are normalized to UTC before comparing.
    ''' </summary>
    Private Shared Function BuildEventState(
        id As String,
        entryMap As Dictionary(Of String, UrlItemPayload),
        tombMap As Dictionary(Of String, VaultItemTombstonePayload)
    ) As UrlEventState

        Dim entry As UrlItemPayload = Nothing
        Dim tombstone As VaultItemTombstonePayload = Nothing

        entryMap.TryGetValue(id, entry)
        tombMap.TryGetValue(id, tombstone)

        If entry Is Nothing AndAlso tombstone Is Nothing Then
            Return Nothing
        End If

        If tombstone Is Nothing Then
            Return New UrlEventState With {
                .Kind = UrlEventKind.Entry,
                .TimestampUtc = NormalizeUtc(entry.UpdatedAtUtc),
                .Entry = entry
            }
        End If

        If entry Is Nothing Then
            Return New UrlEventState With {
                .Kind = UrlEventKind.Tombstone,
                .TimestampUtc = NormalizeUtc(tombstone.DeletedAtUtc),
                .Tombstone = tombstone
            }
        End If

        ' A tombstone at or after the entry's last update wins, with equal times counting as
        ' deleted. Example: an entry updated at 12:00 with a tombstone at 11:00 stays alive,
        ' because it was edited after the deletion.
        If NormalizeUtc(tombstone.DeletedAtUtc) >= NormalizeUtc(entry.UpdatedAtUtc) Then
            Return New UrlEventState With {
                .Kind = UrlEventKind.Tombstone,
                .TimestampUtc = NormalizeUtc(tombstone.DeletedAtUtc),
                .Tombstone = tombstone
            }
        End If

        Return New UrlEventState With {
            .Kind = UrlEventKind.Entry,
            .TimestampUtc = NormalizeUtc(entry.UpdatedAtUtc),
            .Entry = entry
        }
    End Function

    ''' <summary>
    ''' The later timestamp wins across sides, so deletions and edits compete on the same clock: an
    ''' online edit at 11:00 beats a local tombstone at 10:30. A side without the id loses to any
    ''' state on the other side.
    ''' </summary>
    Private Shared Function ChooseWinningState(localState As UrlEventState, onlineState As UrlEventState) As UrlEventState
        If localState Is Nothing Then
            Return onlineState
        End If

        If onlineState Is Nothing Then
            Return localState
        End If

        If localState.TimestampUtc > onlineState.TimestampUtc Then
            Return localState
        End If

        If onlineState.TimestampUtc > localState.TimestampUtc Then
            Return onlineState
        End If

        ' Gleiche Zeit: lokale Änderung gewinnen lassen. Nach Upload konvergieren beide Seiten.
        Return localState
    End Function

    ''' <summary>
    ''' Collects valid area records from both sides and groups them with a union-find. Records
    ''' sharing a trimmed id or a trimmed name, both case-insensitive, join one group, including
    ''' transitive links. Each group becomes one area whose id comes from ChooseCanonicalAreaRecord
    ''' and whose other fields come from ChooseNewestAreaRecord.
    ''' </summary>
    Private Shared Function MergeAreas(
        localAreas As IEnumerable(Of VaultAreaDefinition),
        onlineAreas As IEnumerable(Of VaultAreaDefinition),
        localIdMap As Dictionary(Of String, String),
        onlineIdMap As Dictionary(Of String, String)
    ) As List(Of VaultAreaDefinition)

        Dim records As New List(Of AreaMergeRecord)()

        For Each area As VaultAreaDefinition In If(localAreas, Enumerable.Empty(Of VaultAreaDefinition)())
            ' Areas without an id or name are dropped. Categories and entries that point at them
            ' then find no mapping.
            If area Is Nothing OrElse String.IsNullOrWhiteSpace(area.Id) OrElse String.IsNullOrWhiteSpace(area.Name) Then
                Continue For
            End If

            records.Add(New AreaMergeRecord() With {
                .Source = StructureSource.Local,
                .Area = CloneArea(area)
            })
        Next

        For Each area As VaultAreaDefinition In If(onlineAreas, Enumerable.Empty(Of VaultAreaDefinition)())
            If area Is Nothing OrElse String.IsNullOrWhiteSpace(area.Id) OrElse String.IsNullOrWhiteSpace(area.Name) Then
                Continue For
            End If

            records.Add(New AreaMergeRecord() With {
                .Source = StructureSource.Online,
                .Area = CloneArea(area)
            })
        Next

        If records.Count = 0 Then
            Return New List(Of VaultAreaDefinition)()
        End If

        ' The union-find forest over record indices, where each record starts as its own root.
        Dim parents As Integer() = New Integer(records.Count - 1) {}
        For index As Integer = 0 To parents.Length - 1
            parents(index) = index
        Next

        Dim idIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim nameIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ' The first record seen for an id or a name is remembered, and later records with the same
        ' key are joined to it. Local records come first in the list, so they register first.
        For index As Integer = 0 To records.Count - 1
            Dim area As VaultAreaDefinition = records(index).Area
            Dim idKey As String = area.Id.Trim()
            Dim nameKey As String = area.Name.Trim()

            Dim existing As Integer
            If idIndexMap.TryGetValue(idKey, existing) Then
                UnionRoots(parents, index, existing)
            Else
                idIndexMap(idKey) = index
            End If

            If nameIndexMap.TryGetValue(nameKey, existing) Then
                UnionRoots(parents, index, existing)
            Else
                nameIndexMap(nameKey) = index
            End If
        Next

        ' Groups are keyed by root index. FindRoot compresses paths as it walks, so later lookups
        ' get shorter.
        Dim groups As New Dictionary(Of Integer, List(Of Integer))()
        For index As Integer = 0 To records.Count - 1
            Dim root As Integer = FindRoot(parents, index)
            Dim group As List(Of Integer) = Nothing
            If Not groups.TryGetValue(root, group) Then
                group = New List(Of Integer)()
                groups(root) = group
            End If
            group.Add(index)
        Next

        Dim result As New List(Of VaultAreaDefinition)()

        ' Example: local {Id a1, Name Work, 10:00} and online {Id b7, Name work, 11:00} share a
        ' name and form one group. The canonical id is a1, because local records are preferred;
        ' the fields come from the newer online record; and both a1 (local map) and b7 (online
        ' map) point to a1.
        For Each group As List(Of Integer) In groups.Values
            Dim canonicalIndex As Integer = ChooseCanonicalAreaRecord(records, group)
            Dim newestIndex As Integer = ChooseNewestAreaRecord(records, group)

            Dim canonicalId As String = records(canonicalIndex).Area.Id.Trim()
            Dim merged As VaultAreaDefinition = CloneArea(records(newestIndex).Area)
            ' Only the id is overwritten. Name, sort order and active flag stay those of the
            ' newest record.
            merged.Id = canonicalId
            result.Add(merged)

            ' Every member's original id is mapped, so two local areas joined by name both map to
            ' the same canonical id.
            For Each index As Integer In group
                Dim sourceId As String = records(index).Area.Id.Trim()
                If records(index).Source = StructureSource.Local Then
                    localIdMap(sourceId) = canonicalId
                Else
                    onlineIdMap(sourceId) = canonicalId
                End If
            Next
        Next

        ' Dictionary enumeration order is not relied on. The result is sorted by sort order, then
        ' by name in the current culture, then by id.
        Return result _
            .OrderBy(Function(area) area.SortOrder) _
            .ThenBy(Function(area) If(area.Name, String.Empty), StringComparer.CurrentCultureIgnoreCase) _
            .ThenBy(Function(area) area.Id, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Same union-find merge as MergeAreas, but categories are joined by id or by the pair of final
    ''' area id and name. Equally named categories in areas that were merged together therefore
    ''' collapse into one. Categories whose area did not survive the area merge never become
    ''' records.
    ''' </summary>
    Private Shared Function MergeCategories(
        localCategories As IEnumerable(Of VaultCategoryDefinition),
        onlineCategories As IEnumerable(Of VaultCategoryDefinition),
        finalAreas As IEnumerable(Of VaultAreaDefinition),
        localAreaIdMap As Dictionary(Of String, String),
        onlineAreaIdMap As Dictionary(Of String, String),
        localCategoryIdMap As Dictionary(Of String, String),
        onlineCategoryIdMap As Dictionary(Of String, String)
    ) As List(Of VaultCategoryDefinition)

        ' Canonical ids of the merged areas, used to accept only categories that point at a
        ' surviving area.
        Dim finalAreaIds As New HashSet(Of String)(
            (If(finalAreas, Enumerable.Empty(Of VaultAreaDefinition)())) _
                .Where(Function(area) area IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(area.Id)) _
                .Select(Function(area) area.Id),
            StringComparer.OrdinalIgnoreCase
        )

        Dim records As New List(Of CategoryMergeRecord)()

        AddCategoryMergeRecords(records, localCategories, StructureSource.Local, localAreaIdMap, finalAreaIds)
        AddCategoryMergeRecords(records, onlineCategories, StructureSource.Online, onlineAreaIdMap, finalAreaIds)

        If records.Count = 0 Then
            Return New List(Of VaultCategoryDefinition)()
        End If

        Dim parents As Integer() = New Integer(records.Count - 1) {}
        For index As Integer = 0 To parents.Length - 1
            parents(index) = index
        Next

        Dim idIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim areaNameIndexMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For index As Integer = 0 To records.Count - 1
            Dim category As VaultCategoryDefinition = records(index).Category
            Dim idKey As String = category.Id.Trim()
            ' A key such as "a1|Links". Because AreaId already holds the final area id, categories
            ' under different original ids of one merged area still match by name.
            Dim areaNameKey As String = category.AreaId.Trim() & "|" & category.Name.Trim()

            Dim existing As Integer
            If idIndexMap.TryGetValue(idKey, existing) Then
                UnionRoots(parents, index, existing)
            Else
                idIndexMap(idKey) = index
            End If

            If areaNameIndexMap.TryGetValue(areaNameKey, existing) Then
                UnionRoots(parents, index, existing)
            Else
                areaNameIndexMap(areaNameKey) = index
            End If
        Next

        Dim groups As New Dictionary(Of Integer, List(Of Integer))()
        For index As Integer = 0 To records.Count - 1
            Dim root As Integer = FindRoot(parents, index)
            Dim group As List(Of Integer) = Nothing
            If Not groups.TryGetValue(root, group) Then
                group = New List(Of Integer)()
                groups(root) = group
            End If
            group.Add(index)
        Next

        Dim result As New List(Of VaultCategoryDefinition)()

        For Each group As List(Of Integer) In groups.Values
            ' Same split as for areas: the id prefers local records, and the content comes from
            ' the most recently updated record.
            Dim canonicalIndex As Integer = ChooseCanonicalCategoryRecord(records, group)
            Dim newestIndex As Integer = ChooseNewestCategoryRecord(records, group)

            Dim canonicalId As String = records(canonicalIndex).Category.Id.Trim()
            Dim merged As VaultCategoryDefinition = CloneCategory(records(newestIndex).Category)
            merged.Id = canonicalId
            result.Add(merged)

            For Each index As Integer In group
                Dim sourceId As String = records(index).Category.Id.Trim()
                If records(index).Source = StructureSource.Local Then
                    localCategoryIdMap(sourceId) = canonicalId
                Else
                    onlineCategoryIdMap(sourceId) = canonicalId
                End If
            Next
        Next

        ' Sorted by final area id, then sort order, then name in the current culture, then id.
        Return result _
            .OrderBy(Function(category) category.AreaId, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(category) category.SortOrder) _
            .ThenBy(Function(category) If(category.Name, String.Empty), StringComparer.CurrentCultureIgnoreCase) _
            .ThenBy(Function(category) category.Id, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Adds cloned categories of one side with AreaId rewritten to the canonical area id. A
    ''' category is skipped if its id, area id or name is blank, or if that side's area map has no
    ''' entry for its trimmed area id, which happens when the area was dropped in MergeAreas.
    ''' </summary>
    Private Shared Sub AddCategoryMergeRecords(
        records As List(Of CategoryMergeRecord),
        categories As IEnumerable(Of VaultCategoryDefinition),
        source As StructureSource,
        areaIdMap As Dictionary(Of String, String),
        finalAreaIds As HashSet(Of String)
    )

        For Each category As VaultCategoryDefinition In If(categories, Enumerable.Empty(Of VaultCategoryDefinition)())
            If category Is Nothing OrElse
               String.IsNullOrWhiteSpace(category.Id) OrElse
               String.IsNullOrWhiteSpace(category.AreaId) OrElse
               String.IsNullOrWhiteSpace(category.Name) Then

                Continue For
            End If

            Dim finalAreaId As String = Nothing
            If Not areaIdMap.TryGetValue(category.AreaId.Trim(), finalAreaId) Then
                Continue For
            End If

            If Not finalAreaIds.Contains(finalAreaId) Then
                Continue For
            End If

            Dim cloned As VaultCategoryDefinition = CloneCategory(category)
            cloned.AreaId = finalAreaId

            records.Add(New CategoryMergeRecord() With {
                .Source = source,
                .Category = cloned
            })
        Next
    End Sub

    ''' <summary>
    ''' Rewrites each entry in place. Area and category ids first go through that side's id maps. A
    ''' category found in the final list then overrides the entry's area with the category's area,
    ''' and finally the name snapshots are refreshed from the final definitions. Ids that match no
    ''' map and no definition are kept as they are.
    ''' </summary>
    Private Shared Sub RemapEntriesToMergedStructure(
        entries As IEnumerable(Of UrlItemPayload),
        areaIdMap As Dictionary(Of String, String),
        categoryIdMap As Dictionary(Of String, String),
        finalAreas As IEnumerable(Of VaultAreaDefinition),
        finalCategories As IEnumerable(Of VaultCategoryDefinition)
    )

        If entries Is Nothing Then
            Return
        End If

        ' Canonical ids are unique, because records sharing a trimmed id were unioned into one
        ' group, so ToDictionary meets no duplicate keys.
        Dim areasById As Dictionary(Of String, VaultAreaDefinition) =
            (If(finalAreas, Enumerable.Empty(Of VaultAreaDefinition)())) _
                .Where(Function(area) area IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(area.Id)) _
                .ToDictionary(Function(area) area.Id, Function(area) area, StringComparer.OrdinalIgnoreCase)

        Dim categoriesById As Dictionary(Of String, VaultCategoryDefinition) =
            (If(finalCategories, Enumerable.Empty(Of VaultCategoryDefinition)())) _
                .Where(Function(category) category IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(category.Id)) _
                .ToDictionary(Function(category) category.Id, Function(category) category, StringComparer.OrdinalIgnoreCase)

        For Each entry As UrlItemPayload In entries
            If entry Is Nothing Then
                Continue For
            End If

            Dim oldAreaId As String = If(entry.AreaId, String.Empty).Trim()
            Dim newAreaId As String = Nothing
            If Not String.IsNullOrWhiteSpace(oldAreaId) AndAlso areaIdMap.TryGetValue(oldAreaId, newAreaId) Then
                entry.AreaId = newAreaId
            End If

            Dim oldCategoryId As String = If(entry.CategoryId, String.Empty).Trim()
            Dim newCategoryId As String = Nothing
            If Not String.IsNullOrWhiteSpace(oldCategoryId) AndAlso categoryIdMap.TryGetValue(oldCategoryId, newCategoryId) Then
                entry.CategoryId = newCategoryId
            End If

            Dim category As VaultCategoryDefinition = Nothing
            ' The category decides the area. Example: an online entry with area b7 and category
            ' c3, mapped to a1 and c1, where c1 belongs to a1, ends with a1, c1 and both snapshots
            ' taken from the merged definitions.
            If Not String.IsNullOrWhiteSpace(entry.CategoryId) AndAlso categoriesById.TryGetValue(entry.CategoryId, category) Then
                entry.CategoryId = category.Id
                entry.CategoryNameSnapshot = If(category.Name, String.Empty)
                entry.AreaId = category.AreaId
            End If

            Dim area As VaultAreaDefinition = Nothing
            If Not String.IsNullOrWhiteSpace(entry.AreaId) AndAlso areasById.TryGetValue(entry.AreaId, area) Then
                entry.AreaId = area.Id
                entry.AreaNameSnapshot = If(area.Name, String.Empty)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the preferred area filter pointing at a surviving area. A mapped id is replaced by its
    ''' canonical id; an unmapped id is kept only if a final area has exactly that id; anything
    ''' else, including a blank value, becomes an empty string.
    ''' </summary>
    Private Shared Sub RemapPreferredAreaFilter(
        settings As UrlVaultSettingsPayload,
        areaIdMap As Dictionary(Of String, String),
        finalAreas As IEnumerable(Of VaultAreaDefinition)
    )

        If settings Is Nothing Then
            Return
        End If

        Dim oldPreferredAreaId As String = If(settings.PreferredAreaFilterId, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(oldPreferredAreaId) Then
            settings.PreferredAreaFilterId = String.Empty
            Return
        End If

        Dim newPreferredAreaId As String = Nothing
        If areaIdMap.TryGetValue(oldPreferredAreaId, newPreferredAreaId) Then
            settings.PreferredAreaFilterId = newPreferredAreaId
            Return
        End If

        Dim directMatch As Boolean = (If(finalAreas, Enumerable.Empty(Of VaultAreaDefinition)())) _
            .Any(Function(area) area IsNot Nothing AndAlso
                     String.Equals(area.Id, oldPreferredAreaId, StringComparison.OrdinalIgnoreCase))

        settings.PreferredAreaFilterId = If(directMatch, oldPreferredAreaId, String.Empty)
    End Sub

    ''' <summary>
    ''' The canonical id goes first to any local record, then to the most recently updated one, then
    ''' to the smaller id. Preferring local ids means areas that only existed locally keep the ids
    ''' the local entries already use.
    ''' </summary>
    Private Shared Function ChooseCanonicalAreaRecord(records As List(Of AreaMergeRecord), group As IEnumerable(Of Integer)) As Integer
        Return group _
            .OrderBy(Function(index) If(records(index).Source = StructureSource.Local, 0, 1)) _
            .ThenByDescending(Function(index) NormalizeUtc(records(index).Area.UpdatedAtUtc)) _
            .ThenBy(Function(index) records(index).Area.Id, StringComparer.OrdinalIgnoreCase) _
            .First()
    End Function

    ''' <summary>
    ''' The content source is the most recently updated record, with local winning ties and then the
    ''' smaller id. This mirrors the tie rule that ChooseWinningState applies to entries.
    ''' </summary>
    Private Shared Function ChooseNewestAreaRecord(records As List(Of AreaMergeRecord), group As IEnumerable(Of Integer)) As Integer
        Return group _
            .OrderByDescending(Function(index) NormalizeUtc(records(index).Area.UpdatedAtUtc)) _
            .ThenBy(Function(index) If(records(index).Source = StructureSource.Local, 0, 1)) _
            .ThenBy(Function(index) records(index).Area.Id, StringComparer.OrdinalIgnoreCase) _
            .First()
    End Function

    ''' <summary>
    ''' Same ordering as ChooseCanonicalAreaRecord, applied to category records.
    ''' </summary>
    Private Shared Function ChooseCanonicalCategoryRecord(records As List(Of CategoryMergeRecord), group As IEnumerable(Of Integer)) As Integer
        Return group _
            .OrderBy(Function(index) If(records(index).Source = StructureSource.Local, 0, 1)) _
            .ThenByDescending(Function(index) NormalizeUtc(records(index).Category.UpdatedAtUtc)) _
            .ThenBy(Function(index) records(index).Category.Id, StringComparer.OrdinalIgnoreCase) _
            .First()
    End Function

    ''' <summary>
    ''' Same ordering as ChooseNewestAreaRecord, applied to category records.
    ''' </summary>
    Private Shared Function ChooseNewestCategoryRecord(records As List(Of CategoryMergeRecord), group As IEnumerable(Of Integer)) As Integer
        Return group _
            .OrderByDescending(Function(index) NormalizeUtc(records(index).Category.UpdatedAtUtc)) _
            .ThenBy(Function(index) If(records(index).Source = StructureSource.Local, 0, 1)) _
            .ThenBy(Function(index) records(index).Category.Id, StringComparer.OrdinalIgnoreCase) _
            .First()
    End Function

    ''' <summary>
    ''' Walks to the root and halves the path on the way by pointing each visited node at its
    ''' grandparent.
    ''' </summary>
    Private Shared Function FindRoot(parents As Integer(), index As Integer) As Integer
        Dim root As Integer = index

        Do While parents(root) <> root
            parents(root) = parents(parents(root))
            root = parents(root)
        Loop

        Return root
    End Function

    ''' <summary>
    ''' Attaches the larger root index under the smaller one, so a group's root is its lowest index.
    ''' Joining two indices that are already in one group does nothing.
    ''' </summary>
    Private Shared Sub UnionRoots(parents As Integer(), leftIndex As Integer, rightIndex As Integer)
        Dim leftRoot As Integer = FindRoot(parents, leftIndex)
        Dim rightRoot As Integer = FindRoot(parents, rightIndex)

        If leftRoot = rightRoot Then
            Return
        End If

        If leftRoot < rightRoot Then
            parents(rightRoot) = leftRoot
        Else
            parents(leftRoot) = rightRoot
        End If
    End Sub

    ''' <summary>
    ''' Indexes entries by id case-insensitively, skipping null entries and blank ids. For duplicate
    ''' ids the later UpdatedAtUtc wins; on a tie, the record listed later replaces the earlier one.
    ''' </summary>
    Private Shared Function ToEntryMap(entries As IEnumerable(Of UrlItemPayload)) As Dictionary(Of String, UrlItemPayload)
        Dim result As New Dictionary(Of String, UrlItemPayload)(StringComparer.OrdinalIgnoreCase)

        If entries Is Nothing Then
            Return result
        End If

        For Each entry As UrlItemPayload In entries
            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.Id) Then
                Continue For
            End If

            Dim existing As UrlItemPayload = Nothing
            If Not result.TryGetValue(entry.Id, existing) OrElse NormalizeUtc(entry.UpdatedAtUtc) >= NormalizeUtc(existing.UpdatedAtUtc) Then
                result(entry.Id) = entry
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Same rules as ToEntryMap, keyed on DeletedAtUtc: the later deletion wins, and the record
    ''' listed later wins a tie.
    ''' </summary>
    Private Shared Function ToTombstoneMap(tombstones As IEnumerable(Of VaultItemTombstonePayload)) As Dictionary(Of String, VaultItemTombstonePayload)
        Dim result As New Dictionary(Of String, VaultItemTombstonePayload)(StringComparer.OrdinalIgnoreCase)

        If tombstones Is Nothing Then
            Return result
        End If

        For Each tombstone As VaultItemTombstonePayload In tombstones
            If tombstone Is Nothing OrElse String.IsNullOrWhiteSpace(tombstone.Id) Then
                Continue For
            End If

            Dim existing As VaultItemTombstonePayload = Nothing
            If Not result.TryGetValue(tombstone.Id, existing) OrElse NormalizeUtc(tombstone.DeletedAtUtc) >= NormalizeUtc(existing.DeletedAtUtc) Then
                result(tombstone.Id) = tombstone
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Replaces each null collection and null settings object with an empty instance. Existing
    ''' collections are left as they are, including any null elements inside them.
    ''' </summary>
    Private Shared Sub NormalizeVaultCollections(vault As UrlVaultPayload)
        If vault Is Nothing Then
            Return
        End If

        If vault.Entries Is Nothing Then
            vault.Entries = New List(Of UrlItemPayload)()
        End If

        If vault.Tombstones Is Nothing Then
            vault.Tombstones = New List(Of VaultItemTombstonePayload)()
        End If

        If vault.Areas Is Nothing Then
            vault.Areas = New List(Of VaultAreaDefinition)()
        End If

        If vault.Categories Is Nothing Then
            vault.Categories = New List(Of VaultCategoryDefinition)()
        End If

        If vault.Settings Is Nothing Then
            vault.Settings = New UrlVaultSettingsPayload()
        End If
    End Sub

    ''' <summary>
    ''' Builds a canonical text of the fields that count as content: cleanup state, then entries,
    ''' tombstones, areas and categories, each sorted by id, with timestamps written as UTC ticks.
    ''' Fields left out, such as name snapshots, CreatedAtUtc, ItemType and settings, do not enter
    ''' the comparison, so a difference in them alone triggers neither a save nor an upload.
    ''' </summary>
    Private Shared Function BuildSemanticFingerprint(vault As UrlVaultPayload) As String
        If vault Is Nothing Then
            Return String.Empty
        End If

        ' Normalizing here mutates the vault, so null collections become empty before they are
        ' sorted.
        NormalizeVaultCollections(vault)

        Dim parts As New List(Of String)()
        ' Prefixes such as CG:, LC:, E| and T| keep lines of different record kinds from ever
        ' matching each other.
        parts.Add("CG:" & vault.CleanupGeneration.ToString(CultureInfo.InvariantCulture))
        parts.Add("LC:" & NormalizeUtc(vault.LastCleanupUtc).Ticks.ToString(CultureInfo.InvariantCulture))

        ' A note enters only as its SHA-256 hash, so the fingerprint string never carries the note
        ' bytes themselves.
        For Each entry As UrlItemPayload In vault.Entries.OrderBy(Function(value) value.Id, StringComparer.OrdinalIgnoreCase)
            parts.Add(
                "E|" &
                entry.Id & "|" &
                NormalizeUtc(entry.UpdatedAtUtc).Ticks.ToString(CultureInfo.InvariantCulture) & "|" &
                If(entry.AreaId, String.Empty) & "|" &
                If(entry.CategoryId, String.Empty) & "|" &
                If(entry.Title, String.Empty) & "|" &
                If(entry.Url, String.Empty) & "|" &
                ComputeByteHash(entry.NoteUtf8)
            )
        Next

        For Each tombstone As VaultItemTombstonePayload In vault.Tombstones.OrderBy(Function(value) value.Id, StringComparer.OrdinalIgnoreCase)
            parts.Add(
                "T|" &
                tombstone.Id & "|" &
                NormalizeUtc(tombstone.DeletedAtUtc).Ticks.ToString(CultureInfo.InvariantCulture) & "|" &
                NormalizeUtc(tombstone.SourceUpdatedAtUtc).Ticks.ToString(CultureInfo.InvariantCulture)
            )
        Next

        For Each area As VaultAreaDefinition In vault.Areas.OrderBy(Function(value) value.Id, StringComparer.OrdinalIgnoreCase)
            parts.Add(
                "A|" &
                area.Id & "|" &
                If(area.Name, String.Empty) & "|" &
                area.IsActive.ToString() & "|" &
                area.SortOrder.ToString(CultureInfo.InvariantCulture) & "|" &
                NormalizeUtc(area.UpdatedAtUtc).Ticks.ToString(CultureInfo.InvariantCulture)
            )
        Next

        For Each category As VaultCategoryDefinition In vault.Categories.OrderBy(Function(value) value.Id, StringComparer.OrdinalIgnoreCase)
            parts.Add(
                "C|" &
                category.Id & "|" &
                If(category.AreaId, String.Empty) & "|" &
                If(category.Name, String.Empty) & "|" &
                category.IsActive.ToString() & "|" &
                category.SortOrder.ToString(CultureInfo.InvariantCulture) & "|" &
                NormalizeUtc(category.UpdatedAtUtc).Ticks.ToString(CultureInfo.InvariantCulture)
            )
        Next

        Return String.Join(Environment.NewLine, parts)
    End Function

    ''' <summary>
    ''' Returns the uppercase hex SHA-256 of the bytes, treating null as empty, so a null note and
    ''' an empty note hash the same. The raw hash buffer is zeroed in Finally after conversion.
    ''' </summary>
    Private Shared Function ComputeByteHash(value As Byte()) As String
        Dim bytes As Byte() = If(value, Array.Empty(Of Byte)())
        Dim hash As Byte() = Nothing

        Try
            Using sha As SHA256 = SHA256.Create()
                hash = sha.ComputeHash(bytes)
            End Using

            Return BitConverter.ToString(hash).Replace("-", String.Empty)
        Finally
            SecureZeroSafe(hash)
        End Try
    End Function

    ''' <summary>
    ''' Picks the user message in priority order: initial creation first, then "already in step"
    ''' when nothing changed on either side, then a summary with the final local counts.
    ''' </summary>
    Private Shared Function BuildSyncMessage(result As UrlVaultOnlineSyncResult) As String
        If result.Created Then
            Return "Online-URL-Vault wurde initial erstellt."
        End If

        If Not result.LocalChanged AndAlso Not result.OnlineUploadRequired Then
            Return "URL-Sync abgeschlossen. Lokal und online waren bereits auf demselben Stand."
        End If

        Return "URL-Sync abgeschlossen. Einträge lokal: " & result.FinalLocalEntryCount.ToString(CultureInfo.InvariantCulture) &
               ", Tombstones: " & result.FinalLocalTombstoneCount.ToString(CultureInfo.InvariantCulture) & "."
    End Function

    ''' <summary>
    ''' Replaces the local vault file with the downloaded ciphertext. The bytes are decrypted only
    ''' to check that the master password opens them and that they carry a VaultId; the file written
    ''' holds the original encrypted bytes, not a re-encryption.
    ''' </summary>
    Private Shared Function AdoptOnlineBytesAsLocalFile(
        localVaultFilePath As String,
        onlineEncryptedBytes As Byte(),
        masterPasswordBytes As Byte(),
        remoteDisplayPath As String
    ) As UrlVaultOnlineSyncResult

        Dim result As New UrlVaultOnlineSyncResult() With {
            .ExistsAlready = True,
            .RemoteDisplayPath = If(remoteDisplayPath, String.Empty)
        }

        Dim onlineVault As UrlVaultPayload = Nothing
        Dim loadError As String = Nothing

        Try
            If Not UrlVaultFileService.LoadVaultWithPasswordFromBytes(
                onlineEncryptedBytes,
                masterPasswordBytes,
                onlineVault,
                loadError
            ) Then
                result.Message = "Online-URL-Vault konnte nicht aus dem RAM geprüft werden: " & loadError
                Return result
            End If

            result.OnlineVaultId = If(onlineVault.VaultId, String.Empty).Trim()
            ' The counts describe the adopted vault, because it becomes the local one.
            result.FinalLocalEntryCount = If(onlineVault.Entries, New List(Of UrlItemPayload)()).Count
            result.FinalLocalTombstoneCount = If(onlineVault.Tombstones, New List(Of VaultItemTombstonePayload)()).Count

            ' A vault without an id is refused before the local file is touched.
            If String.IsNullOrWhiteSpace(result.OnlineVaultId) Then
                result.Message = "Online-URL-Vault enthält keine gültige VaultId."
                Return result
            End If

            ' The backup is copied before the overwrite, so a failure while writing still leaves
            ' the previous contents at LocalBackupPath.
            Dim localBackupPath As String = CreateLocalMismatchBackup(localVaultFilePath)

            If File.Exists(localVaultFilePath) Then
                File.Copy(localVaultFilePath, localBackupPath, True)
                result.LocalBackupPath = localBackupPath
            End If

            ' For a bare file name GetDirectoryName is empty, so nothing is created and the
            ' relative path resolves against the current directory.
            Dim directoryPath As String = Path.GetDirectoryName(localVaultFilePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            File.WriteAllBytes(localVaultFilePath, onlineEncryptedBytes)

            result.Success = True
            result.LocalChanged = True
            result.AdoptedOnlineAsLocal = True
            result.Message = "Online-URL-Vault wurde als lokale Arbeitsdatei eingebunden."

            Return result

        Catch ex As Exception
            ' Unlike the merge helper, this method catches exceptions itself and reports them
            ' through the result.
            result.Message = ex.Message
            Return result

        Finally
            UrlVaultFileService.ClearSensitiveData(onlineVault)
        End Try
    End Function

    ''' <summary>
    ''' Chooses, without creating it, a backup path next to the local file: base name,
    ''' ".vaultid-mismatch-backup-", a local-time stamp to the second, then the original extension.
    ''' If that name is taken, -1, -2 and so on are appended until a free name is found. A missing
    ''' directory, name or extension falls back to the current directory, "UrlVault" or ".huv".
    ''' </summary>
    Private Shared Function CreateLocalMismatchBackup(localVaultFilePath As String) As String
        Dim directoryPath As String = Path.GetDirectoryName(localVaultFilePath)
        If String.IsNullOrWhiteSpace(directoryPath) Then
            directoryPath = Environment.CurrentDirectory
        End If

        Dim baseName As String = Path.GetFileNameWithoutExtension(localVaultFilePath)
        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "UrlVault"
        End If

        Dim extension As String = Path.GetExtension(localVaultFilePath)
        If String.IsNullOrWhiteSpace(extension) Then
            extension = ".huv"
        End If

        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss", CultureInfo.InvariantCulture)
        Dim backupPath As String = Path.Combine(directoryPath, baseName & ".vaultid-mismatch-backup-" & stamp & extension)

        ' Example: for urls.huv the first candidate is urls.vaultid-mismatch-backup-STAMP.huv,
        ' then urls.vaultid-mismatch-backup-STAMP-1.huv, where STAMP is the yyyyMMdd-HHmmss text.
        Dim counter As Integer = 1
        While File.Exists(backupPath)
            backupPath = Path.Combine(directoryPath, baseName & ".vaultid-mismatch-backup-" & stamp & "-" & counter.ToString(CultureInfo.InvariantCulture) & extension)
            counter += 1
        End While

        Return backupPath
    End Function

    ''' <summary>
    ''' Copies the backup over the local file when both paths are non-blank and the backup exists.
    ''' It returns quietly in every other case, and any exception from the copy is caught and
    ''' discarded.
    ''' </summary>
    Private Shared Sub RestoreLocalFromBackupSafe(localVaultFilePath As String, backupPath As String)
        Try
            If String.IsNullOrWhiteSpace(localVaultFilePath) OrElse String.IsNullOrWhiteSpace(backupPath) Then
                Return
            End If

            If Not File.Exists(backupPath) Then
                Return
            End If

            File.Copy(backupPath, localVaultFilePath, True)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deep copy: null strings become empty, ItemType is forced to the URL type, the note is copied
    ''' into a new buffer and both timestamps are normalized to UTC.
    ''' </summary>
    Private Shared Function CloneEntry(source As UrlItemPayload) As UrlItemPayload
        If source Is Nothing Then
            Return Nothing
        End If

        Return New UrlItemPayload With {
            .Id = If(source.Id, String.Empty),
            .ItemType = UrlVaultItemType,
            .AreaId = If(source.AreaId, String.Empty),
            .AreaNameSnapshot = If(source.AreaNameSnapshot, String.Empty),
            .CategoryId = If(source.CategoryId, String.Empty),
            .CategoryNameSnapshot = If(source.CategoryNameSnapshot, String.Empty),
            .Title = If(source.Title, String.Empty),
            .Url = If(source.Url, String.Empty),
            .NoteUtf8 = CloneBytes(source.NoteUtf8),
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Copy with a non-null id, the URL item type and both timestamps normalized to UTC.
    ''' </summary>
    Private Shared Function CloneTombstone(source As VaultItemTombstonePayload) As VaultItemTombstonePayload
        If source Is Nothing Then
            Return Nothing
        End If

        Return New VaultItemTombstonePayload With {
            .Id = If(source.Id, String.Empty),
            .ItemType = UrlVaultItemType,
            .DeletedAtUtc = NormalizeUtc(source.DeletedAtUtc),
            .SourceUpdatedAtUtc = NormalizeUtc(source.SourceUpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Copy used both for union-find records and for the merged output, so the loaded area objects
    ''' are never modified.
    ''' </summary>
    Private Shared Function CloneArea(source As VaultAreaDefinition) As VaultAreaDefinition
        If source Is Nothing Then
            Return Nothing
        End If

        Return New VaultAreaDefinition With {
            .Id = If(source.Id, String.Empty),
            .Name = If(source.Name, String.Empty),
            .IsActive = source.IsActive,
            .SortOrder = source.SortOrder,
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Copy whose AreaId callers overwrite with the final area id right afterwards.
    ''' </summary>
    Private Shared Function CloneCategory(source As VaultCategoryDefinition) As VaultCategoryDefinition
        If source Is Nothing Then
            Return Nothing
        End If

        Return New VaultCategoryDefinition With {
            .Id = If(source.Id, String.Empty),
            .AreaId = If(source.AreaId, String.Empty),
            .Name = If(source.Name, String.Empty),
            .IsActive = source.IsActive,
            .SortOrder = source.SortOrder,
            .CreatedAtUtc = NormalizeUtc(source.CreatedAtUtc),
            .UpdatedAtUtc = NormalizeUtc(source.UpdatedAtUtc)
        }
    End Function

    ''' <summary>
    ''' Null or empty input yields the shared empty array; any other input gets a new array of the
    ''' same length, filled by a block copy.
    ''' </summary>
    Private Shared Function CloneBytes(value As Byte()) As Byte()
        If value Is Nothing OrElse value.Length = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Dim copy(value.Length - 1) As Byte
        Buffer.BlockCopy(value, 0, copy, 0, value.Length)
        Return copy
    End Function

    ''' <summary>
    ''' Makes timestamps comparable. MinValue is returned as is, UTC is returned unchanged, Local is
    ''' converted, and Unspecified is relabelled as UTC without shifting the clock. Example: an
    ''' Unspecified 10:00 stays 10:00 UTC, while a Local 10:00 at UTC+2 becomes 08:00 UTC.
    ''' </summary>
    Private Shared Function NormalizeUtc(value As Date) As Date
        If value = Date.MinValue Then
            Return Date.MinValue
        End If

        If value.Kind = DateTimeKind.Utc Then
            Return value
        End If

        If value.Kind = DateTimeKind.Local Then
            Return value.ToUniversalTime()
        End If

        Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' The later of two normalized times; when they are equal, the left one is returned.
    ''' </summary>
    Private Shared Function MaxUtc(leftValue As Date, rightValue As Date) As Date
        Dim leftUtc As Date = NormalizeUtc(leftValue)
        Dim rightUtc As Date = NormalizeUtc(rightValue)

        Return If(leftUtc < rightUtc, rightUtc, leftUtc)
    End Function

    ''' <summary>
    ''' FTP and FTPS transport for a sync. If the remote file is missing, the folders are created
    ''' and the local encrypted file is uploaded as the first online copy, with no decryption or
    ''' merge. Otherwise the remote file is downloaded into memory and merged, and the saved local
    ''' file is uploaded when the merge asks for it.
    ''' </summary>
    Private Shared Function SyncFtpVault(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        ' Example: remote folder "backup\vault" and file "urls.huv" give remotePath
        ' "/backup/vault/urls.huv".
        Dim remoteFolder As String = NormalizeFtpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath As String = CombineFtpRemotePath(remoteFolder, onlineFileName)
        Dim remoteUri As Uri = BuildFtpUri(storage, remotePath)

        If Not FtpFileExists(storage, remoteUri) Then
            EnsureFtpDirectoryExists(storage, remoteFolder)
            UploadFtpFile(storage, remoteUri, localVaultFilePath)

            ' Success is read back from the server with a second existence check rather than
            ' assumed from the upload returning.
            Return New UrlVaultOnlineSyncResult() With {
                .Success = FtpFileExists(storage, remoteUri),
                .Created = True,
                .RemoteDisplayPath = remotePath,
                .Message = "Online-URL-Vault wurde initial erstellt."
            }
        End If

        Dim onlineEncryptedBytes As Byte() = Nothing
        ' The downloaded ciphertext is zeroed in Finally, whether merging succeeded or threw.
        Try
            onlineEncryptedBytes = DownloadFtpFileToBytes(storage, remoteUri)

            Dim result As UrlVaultOnlineSyncResult = MergeOnlineBytesIntoLocalFile(
                localVaultFilePath,
                onlineEncryptedBytes,
                masterPasswordBytes,
                remotePath
            )

            ' Uploads only after a successful merge. A VaultId mismatch or a load failure leaves
            ' the server untouched.
            If result.Success AndAlso result.OnlineUploadRequired Then
                UploadFtpFile(storage, remoteUri, localVaultFilePath)
                result.OnlineUploaded = True
            End If

            Return result
        Finally
            SecureZeroSafe(onlineEncryptedBytes)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the remote file and hands it to AdoptOnlineBytesAsLocalFile. A missing remote file
    ''' is reported without touching the local file.
    ''' </summary>
    Private Shared Function AdoptFtpVaultAsLocal(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        Dim remoteFolder As String = NormalizeFtpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath As String = CombineFtpRemotePath(remoteFolder, onlineFileName)
        Dim remoteUri As Uri = BuildFtpUri(storage, remotePath)

        If Not FtpFileExists(storage, remoteUri) Then
            Return New UrlVaultOnlineSyncResult() With {
                .Message = "Online-URL-Vault wurde nicht gefunden.",
                .RemoteDisplayPath = remotePath
            }
        End If

        Dim onlineEncryptedBytes As Byte() = Nothing
        Try
            onlineEncryptedBytes = DownloadFtpFileToBytes(storage, remoteUri)

            Return AdoptOnlineBytesAsLocalFile(
                localVaultFilePath,
                onlineEncryptedBytes,
                masterPasswordBytes,
                remotePath
            )
        Finally
            SecureZeroSafe(onlineEncryptedBytes)
        End Try
    End Function

    ''' <summary>
    ''' Purges tombstones over FTP in three steps. A full sync makes the local file hold both sides'
    ''' state, UrlVaultMaintenanceService purges it locally, and the purged file is uploaded. If
    ''' that upload fails, the local file is copied back from the backup path reported by the purge.
    ''' </summary>
    Private Shared Function CleanupFtpTombstones(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultMaintenanceResult

        Dim syncResult As UrlVaultOnlineSyncResult =
            SyncFtpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

        Dim finalResult As UrlVaultMaintenanceResult =
            ConvertSyncFailureForMaintenance(syncResult)

        ' A failed sync or a VaultId mismatch stops here, with the sync's details already copied
        ' into a maintenance result.
        If Not syncResult.Success OrElse syncResult.IsVaultIdMismatch Then
            Return finalResult
        End If

        ' From here on finalResult is the purge result, replacing the converted sync result.
        finalResult =
            UrlVaultMaintenanceService.CleanupLocalTombstones(
                localVaultFilePath,
                masterPasswordBytes
            )

        If Not finalResult.Success Then
            Return finalResult
        End If

        Dim remoteFolder As String = NormalizeFtpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath As String = CombineFtpRemotePath(remoteFolder, onlineFileName)
        Dim remoteUri As Uri = BuildFtpUri(storage, remotePath)

        finalResult.RemoteDisplayPath = remotePath

        ' Nothing was purged, so no second upload is made. The sync's own upload flags are
        ' reported instead.
        If finalResult.CleanedTombstoneCount <= 0 Then
            finalResult.OnlineChanged = syncResult.OnlineChanged
            finalResult.OnlineUploaded = syncResult.OnlineUploaded

            Return finalResult
        End If

        Try
            UploadFtpFile(storage, remoteUri, localVaultFilePath)

            finalResult.OnlineChanged = True
            finalResult.OnlineUploaded = True
            finalResult.Message &= " Online-Vault wurde ebenfalls aktualisiert."
        Catch ex As Exception
            ' Restores the local file from the backup path the purge step reported and marks the
            ' whole operation as failed.
            RestoreLocalFromBackupSafe(localVaultFilePath, finalResult.LocalBackupPath)

            finalResult.Success = False
            finalResult.Message =
                "Online-Upload der bereinigten URL-Vault ist fehlgeschlagen. Die lokale Vault wurde aus der Sicherung wiederhergestellt: " &
                ex.Message
        End Try

        Return finalResult
    End Function

    ''' <summary>
    ''' Builds one request per command with the configured credentials, sending a null password as
    ''' empty. TLS is on only when the trimmed protocol equals FTPS, ignoring case. Transfers are
    ''' binary in passive mode, connections are not reused, and both the response wait and each read
    ''' or write are limited to 30 seconds.
    ''' </summary>
    Private Shared Function CreateFtpRequest(storage As StorageSettings, requestUri As Uri, method As String) As FtpWebRequest
        Dim request As FtpWebRequest = CType(WebRequest.Create(requestUri), FtpWebRequest)

        request.Method = method
        request.Credentials = New NetworkCredential(storage.OnlineUserName, If(storage.OnlinePassword, String.Empty))
        request.EnableSsl = String.Equals(If(storage.OnlineProtocol, String.Empty).Trim(), "FTPS", StringComparison.OrdinalIgnoreCase)
        request.UseBinary = True
        request.UsePassive = True
        request.KeepAlive = False
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000

        Return request
    End Function

    ''' <summary>
    ''' Probes with a SIZE request. Any response means the file exists, status 550
    ''' (ActionNotTakenFileUnavailable) means it does not, and any other WebException is rethrown
    ''' after its response is closed.
    ''' </summary>
    Private Shared Function FtpFileExists(storage As StorageSettings, remoteFileUri As Uri) As Boolean
        Try
            Using response As FtpWebResponse = CType(CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.GetFileSize).GetResponse(), FtpWebResponse)
                Return True
            End Using
        Catch ex As WebException
            Dim ftpResponse As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)

            If ftpResponse IsNot Nothing AndAlso ftpResponse.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                ftpResponse.Close()
                Return False
            End If

            If ftpResponse IsNot Nothing Then
                ftpResponse.Close()
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates each folder level in turn with MKD, ignoring WebException at every level, since
    ''' creating a folder that already exists makes the request fail. Example: "/a/b" issues MKD for
    ''' /a, then for /a/b. The root needs nothing.
    ''' </summary>
    Private Shared Sub EnsureFtpDirectoryExists(storage As StorageSettings, remoteFolder As String)
        Dim currentFolder As String = NormalizeFtpRemoteFolder(remoteFolder)

        If currentFolder = "/" Then
            Return
        End If

        Dim accumulated As String = "/"

        For Each part As String In currentFolder.Split("/"c).Where(Function(value) Not String.IsNullOrWhiteSpace(value))
            accumulated = CombineFtpRemotePath(accumulated, part)

            Try
                Using response As FtpWebResponse = CType(CreateFtpRequest(storage, BuildFtpUri(storage, accumulated), WebRequestMethods.Ftp.MakeDirectory).GetResponse(), FtpWebResponse)
                End Using
            Catch ex As WebException
                ' Existierende Ordner ignorieren.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends the local file exactly as it is on disk, still encrypted, as an FTP upload.
    ''' ContentLength is taken from the file length, and the response is fetched after the request
    ''' stream closes, so the transfer has completed before the method returns.
    ''' </summary>
    Private Shared Sub UploadFtpFile(storage As StorageSettings, remoteFileUri As Uri, localVaultFilePath As String)
        Dim request As FtpWebRequest = CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.UploadFile)

        Using inputStream As FileStream = File.OpenRead(localVaultFilePath)
            request.ContentLength = inputStream.Length

            Using requestStream As Stream = request.GetRequestStream()
                inputStream.CopyTo(requestStream)
            End Using
        End Using

        Using response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
        End Using
    End Sub

    ''' <summary>
    ''' Reads through ReadStreamToLimitedBytes, so an oversized remote file fails while downloading
    ''' rather than after it has been fully buffered.
    ''' </summary>
    Private Shared Function DownloadFtpFileToBytes(storage As StorageSettings, remoteFileUri As Uri) As Byte()
        Using response As FtpWebResponse = CType(CreateFtpRequest(storage, remoteFileUri, WebRequestMethods.Ftp.DownloadFile).GetResponse(), FtpWebResponse)
            Using responseStream As Stream = response.GetResponseStream()
                If responseStream Is Nothing Then
                    Throw New IOException("Online-Datei konnte nicht als Stream gelesen werden.")
                End If

                Return ReadStreamToLimitedBytes(responseStream)
            End Using
        End Using
    End Function

    Private Shared Function BuildFtpUri(storage As StorageSettings, remotePath As String) As Uri
        Dim uriText As String = "ftp://" & storage.OnlineHost.Trim() & ":" & storage.OnlinePort.ToString(CultureInfo.InvariantCulture) & EscapeFtpRemotePath(remotePath)
        Return New Uri(uriText)
    End Function

    ''' <summary>
    ''' Produces an absolute folder with forward slashes, a leading slash and no trailing slash;
    ''' blank and "/" both become "/". Example: "data\sync\" becomes "/data/sync".
    ''' </summary>
    Private Shared Function NormalizeFtpRemoteFolder(value As String) As String
        Dim folderText As String = If(value, String.Empty).Trim().Replace("\", "/")

        If String.IsNullOrWhiteSpace(folderText) OrElse folderText = "/" Then
            Return "/"
        End If

        If Not folderText.StartsWith("/", StringComparison.Ordinal) Then
            folderText = "/" & folderText
        End If

        Return folderText.TrimEnd("/"c)
    End Function

    ''' <summary>
    ''' Joins folder and name with exactly one slash. Slashes around the name are stripped, so
    ''' "/urls.huv" under "/a" gives "/a/urls.huv".
    ''' </summary>
    Private Shared Function CombineFtpRemotePath(folder As String, name As String) As String
        Dim normalizedFolder As String = NormalizeFtpRemoteFolder(folder)
        Dim cleanName As String = If(name, String.Empty).Trim().Trim("/"c)

        If normalizedFolder = "/" Then
            Return "/" & cleanName
        End If

        Return normalizedFolder & "/" & cleanName
    End Function

    ''' <summary>
    ''' Percent-encodes each segment on its own, so characters such as a space, # or % cannot change
    ''' the URI's structure. Empty segments from doubled slashes are dropped, and the result always
    ''' starts with a single slash.
    ''' </summary>
    Private Shared Function EscapeFtpRemotePath(remotePath As String) As String
        Dim parts As IEnumerable(Of String) = If(remotePath, String.Empty) _
            .Replace("\", "/") _
            .Split("/"c) _
            .Where(Function(part) part.Length > 0) _
            .Select(Function(part) Uri.EscapeDataString(part))

        Return "/" & String.Join("/", parts)
    End Function

    ''' <summary>
    ''' SFTP counterpart of SyncFtpVault over one client, driven through reflection. Uploads pass
    ''' True as the third UploadFile argument to overwrite the remote file, and the first upload
    ''' sends the local encrypted file unchanged.
    ''' </summary>
    Private Shared Function SyncSftpVault(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        Dim remoteFolder As String = NormalizeSftpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath As String = CombineSftpRemotePath(remoteFolder, onlineFileName)

        Dim client As Object = Nothing
        Dim onlineEncryptedBytes As Byte() = Nothing

        Try
            ' One connection serves the existence check, the download and any upload. Finally
            ' disconnects and disposes it on every path.
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                EnsureSftpDirectoryExists(client, remoteFolder)

                Using inputStream As FileStream = File.OpenRead(localVaultFilePath)
                    InvokeObject(client, "UploadFile", inputStream, remotePath, True)
                End Using

                ' As in the FTP path, success is confirmed by asking the server whether the file
                ' now exists.
                Return New UrlVaultOnlineSyncResult() With {
                    .Success = CBool(InvokeFunction(client, "Exists", remotePath)),
                    .Created = True,
                    .RemoteDisplayPath = remotePath,
                    .Message = "Online-URL-Vault wurde initial erstellt."
                }
            End If

            ' The whole remote file is downloaded into memory before the size limit is checked.
            Using ms As New MemoryStream()
                InvokeObject(client, "DownloadFile", remotePath, ms)
                onlineEncryptedBytes = ToLimitedByteArray(ms)
            End Using

            Dim result As UrlVaultOnlineSyncResult = MergeOnlineBytesIntoLocalFile(
                localVaultFilePath,
                onlineEncryptedBytes,
                masterPasswordBytes,
                remotePath
            )

            If result.Success AndAlso result.OnlineUploadRequired Then
                Using inputStream As FileStream = File.OpenRead(localVaultFilePath)
                    InvokeObject(client, "UploadFile", inputStream, remotePath, True)
                End Using

                result.OnlineUploaded = True
            End If

            Return result

        Finally
            SecureZeroSafe(onlineEncryptedBytes)
            DisposeSftpClient(client)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the remote file over SFTP and hands it to AdoptOnlineBytesAsLocalFile. A missing
    ''' remote file is reported and nothing local changes.
    ''' </summary>
    Private Shared Function AdoptSftpVaultAsLocal(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultOnlineSyncResult

        Dim remoteFolder As String = NormalizeSftpRemoteFolder(storage.OnlineRemotePath)
        Dim remotePath As String = CombineSftpRemotePath(remoteFolder, onlineFileName)

        Dim client As Object = Nothing
        Dim onlineEncryptedBytes As Byte() = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            If Not CBool(InvokeFunction(client, "Exists", remotePath)) Then
                Return New UrlVaultOnlineSyncResult() With {
                    .Message = "Online-URL-Vault wurde nicht gefunden.",
                    .RemoteDisplayPath = remotePath
                }
            End If

            Using ms As New MemoryStream()
                InvokeObject(client, "DownloadFile", remotePath, ms)
                onlineEncryptedBytes = ToLimitedByteArray(ms)
            End Using

            Return AdoptOnlineBytesAsLocalFile(
                localVaultFilePath,
                onlineEncryptedBytes,
                masterPasswordBytes,
                remotePath
            )

        Finally
            SecureZeroSafe(onlineEncryptedBytes)
            DisposeSftpClient(client)
        End Try
    End Function

    ''' <summary>
    ''' Same three steps as CleanupFtpTombstones. SyncSftpVault disposes its client before
    ''' returning, so a new client is opened for the final upload.
    ''' </summary>
    Private Shared Function CleanupSftpTombstones(
        storage As StorageSettings,
        onlineFileName As String,
        localVaultFilePath As String,
        masterPasswordBytes As Byte()
    ) As UrlVaultMaintenanceResult

        Dim syncResult As UrlVaultOnlineSyncResult =
            SyncSftpVault(storage, onlineFileName, localVaultFilePath, masterPasswordBytes)

        Dim finalResult As UrlVaultMaintenanceResult =
            ConvertSyncFailureForMaintenance(syncResult)

        If Not syncResult.Success OrElse syncResult.IsVaultIdMismatch Then
            Return finalResult
        End If

        finalResult =
            UrlVaultMaintenanceService.CleanupLocalTombstones(
                localVaultFilePath,
                masterPasswordBytes
            )

        If Not finalResult.Success Then
            Return finalResult
        End If

        Dim remoteFolder As String =
            NormalizeSftpRemoteFolder(storage.OnlineRemotePath)

        Dim remotePath As String =
            CombineSftpRemotePath(remoteFolder, onlineFileName)

        finalResult.RemoteDisplayPath = remotePath

        ' Nothing was purged, so no second upload is made. The sync's own upload flags are reported
        ' instead.
        If finalResult.CleanedTombstoneCount <= 0 Then
            finalResult.OnlineChanged = syncResult.OnlineChanged
            finalResult.OnlineUploaded = syncResult.OnlineUploaded

            Return finalResult
        End If

        Dim client As Object = Nothing

        Try
            client = CreateSftpClient(storage)
            InvokeObject(client, "Connect")

            ' Runs again before the upload; for levels that already exist it only checks and
            ' creates nothing.
            EnsureSftpDirectoryExists(client, remoteFolder)

            Using inputStream As FileStream = File.OpenRead(localVaultFilePath)
                InvokeObject(client, "UploadFile", inputStream, remotePath, True)
            End Using

            finalResult.OnlineChanged = True
            finalResult.OnlineUploaded = True
            finalResult.Message &=
                " Online-Vault wurde ebenfalls aktualisiert."

        Catch ex As Exception

            ' Puts the backup reported by the purge step back in place, because the online copy
            ' did not receive the purged state.
            RestoreLocalFromBackupSafe(
                localVaultFilePath,
                finalResult.LocalBackupPath
            )

            finalResult.Success = False
            finalResult.Message =
                "Online-Upload der bereinigten URL-Vault ist fehlgeschlagen. Die lokale Vault wurde aus der Sicherung wiederhergestellt: " &
                ex.Message

        Finally
            DisposeSftpClient(client)
        End Try

        Return finalResult
    End Function

    ''' <summary>
    ''' Creates an SSH.NET SftpClient through reflection, so the library is needed only at run time.
    ''' Without a key path the host, port, user and password constructor is used; with a key path a
    ''' key-only ConnectionInfo is built. Either client is passed to SftpHostKeyTrust.Attach with
    ''' host and port before being returned.
    ''' </summary>
    Private Shared Function CreateSftpClient(storage As StorageSettings) As Object
        Dim sftpClientType As Type = ResolveType("Renci.SshNet.SftpClient, Renci.SshNet")

        ' A missing SSH.NET surfaces as an exception, and the outer worker turns its message into
        ' the result message.
        If sftpClientType Is Nothing Then
            Throw New InvalidOperationException("SFTP benötigt das NuGet-Paket SSH.NET (Renci.SshNet).")
        End If

        Dim host As String = storage.OnlineHost.Trim()
        Dim port As Integer = storage.OnlinePort
        Dim userName As String = storage.OnlineUserName.Trim()
        Dim password As String = If(storage.OnlinePassword, String.Empty)
        Dim keyPath As String = If(storage.SshPrivateKeyPath, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(keyPath) Then
            Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, host, port, userName, password), host, port)
        End If

        Dim privateKeyFileType As Type = ResolveType("Renci.SshNet.PrivateKeyFile, Renci.SshNet")
        Dim privateKeyAuthenticationMethodType As Type = ResolveType("Renci.SshNet.PrivateKeyAuthenticationMethod, Renci.SshNet")
        Dim connectionInfoType As Type = ResolveType("Renci.SshNet.ConnectionInfo, Renci.SshNet")
        Dim authenticationMethodType As Type = ResolveType("Renci.SshNet.AuthenticationMethod, Renci.SshNet")

        If privateKeyFileType Is Nothing OrElse
           privateKeyAuthenticationMethodType Is Nothing OrElse
           connectionInfoType Is Nothing OrElse
           authenticationMethodType Is Nothing Then

            Throw New InvalidOperationException("SSH.NET wurde gefunden, aber die benötigten SFTP-Typen konnten nicht geladen werden.")
        End If

        Dim privateKey As Object
        Dim keyPassphrase As String = If(storage.SshPrivateKeyPassphrase, String.Empty)

        ' A blank passphrase selects the one-argument PrivateKeyFile constructor; otherwise the
        ' passphrase is passed along.
        If String.IsNullOrWhiteSpace(keyPassphrase) Then
            privateKey = Activator.CreateInstance(privateKeyFileType, keyPath)
        Else
            privateKey = Activator.CreateInstance(privateKeyFileType, keyPath, keyPassphrase)
        End If

        ' The constructors expect arrays typed as PrivateKeyFile and AuthenticationMethod, so each
        ' array is created with that element type. An Object array would not match when the
        ' constructor is resolved by reflection.
        Dim keyArray As Array = Array.CreateInstance(privateKeyFileType, 1)
        keyArray.SetValue(privateKey, 0)

        Dim keyAuth As Object = Activator.CreateInstance(
            privateKeyAuthenticationMethodType,
            userName,
            keyArray
        )

        Dim authArray As Array = Array.CreateInstance(authenticationMethodType, 1)
        authArray.SetValue(keyAuth, 0)

        Dim connectionInfo As Object = Activator.CreateInstance(
            connectionInfoType,
            host,
            port,
            userName,
            authArray
        )

        Return SftpHostKeyTrust.Attach(Activator.CreateInstance(sftpClientType, connectionInfo), host, port)
    End Function

    ''' <summary>
    ''' Walks the folder one level at a time, keeping absolute paths absolute and relative ones
    ''' relative, and creates each level that Exists reports as missing. Example: "/home/u/vault"
    ''' checks /home, /home/u and /home/u/vault; "a/b" checks a, then a/b. "." and "/" need nothing.
    ''' </summary>
    Private Shared Sub EnsureSftpDirectoryExists(client As Object, remoteFolder As String)
        Dim folder As String = NormalizeSftpRemoteFolder(remoteFolder)

        If folder = "." OrElse folder = "/" Then
            Return
        End If

        Dim current As String = If(folder.StartsWith("/", StringComparison.Ordinal), "/", String.Empty)

        For Each part As String In folder.Split("/"c).Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso value <> ".")
            If String.IsNullOrWhiteSpace(current) OrElse current = "/" Then
                current = If(current = "/", "/" & part, part)
            Else
                current = current & "/" & part
            End If

            If Not CBool(InvokeFunction(client, "Exists", current)) Then
                InvokeObject(client, "CreateDirectory", current)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the FTP variant, no leading slash is added, so relative folders stay relative to the
    ''' server's working directory. Blank becomes ".", and trailing slashes are removed except from
    ''' "/" itself.
    ''' </summary>
    Private Shared Function NormalizeSftpRemoteFolder(value As String) As String
        Dim folderText As String = If(value, String.Empty).Trim().Replace("\", "/")

        If String.IsNullOrWhiteSpace(folderText) Then
            Return "."
        End If

        If folderText <> "/" Then
            folderText = folderText.TrimEnd("/"c)
        End If

        Return folderText
    End Function

    ''' <summary>
    ''' For "." the bare name is returned, so a vault with no configured folder lands in the
    ''' server's working directory.
    ''' </summary>
    Private Shared Function CombineSftpRemotePath(folder As String, name As String) As String
        Dim normalizedFolder As String = NormalizeSftpRemoteFolder(folder)
        Dim cleanName As String = If(name, String.Empty).Trim().Trim("/"c)

        If normalizedFolder = "." Then
            Return cleanName
        End If

        If normalizedFolder = "/" Then
            Return "/" & cleanName
        End If

        Return normalizedFolder & "/" & cleanName
    End Function

    ''' <summary>
    ''' Tolerates Nothing, since an exception can occur before the client exists. Disconnect errors
    ''' are ignored so that Dispose still runs.
    ''' </summary>
    Private Shared Sub DisposeSftpClient(client As Object)
        If client Is Nothing Then
            Return
        End If

        Try
            InvokeObject(client, "Disconnect")
        Catch
        End Try

        Dim disposable As IDisposable = TryCast(client, IDisposable)
        If disposable IsNot Nothing Then
            disposable.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Tries the assembly-qualified name first, which lets the runtime load the assembly. Failing
    ''' that, it searches already loaded assemblies by the text before the first comma, the bare
    ''' type name. It returns Nothing if both attempts fail.
    ''' </summary>
    Private Shared Function ResolveType(assemblyQualifiedName As String) As Type
        Dim resolved As Type = Type.GetType(assemblyQualifiedName, False)
        If resolved IsNot Nothing Then
            Return resolved
        End If

        Dim typeName As String = assemblyQualifiedName.Split(","c)(0)

        For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            resolved = asm.GetType(typeName, False)
            If resolved IsNot Nothing Then
                Return resolved
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Late-bound call to a public instance method. OptionalParamBinding lets methods with optional
    ''' parameters be called with fewer arguments, and a TargetInvocationException is unwrapped so
    ''' callers see the library's own exception and message.
    ''' </summary>
    Private Shared Sub InvokeObject(target As Object, methodName As String, ParamArray args As Object())
        Try
            target.GetType().InvokeMember(
                methodName,
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.OptionalParamBinding,
                Nothing,
                target,
                args)
        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' Same binding and unwrapping as InvokeObject, but returns the method's result, which callers
    ''' convert with CBool for Exists.
    ''' </summary>
    Private Shared Function InvokeFunction(target As Object, methodName As String, ParamArray args As Object()) As Object
        Try
            Return target.GetType().InvokeMember(
                methodName,
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.OptionalParamBinding,
                Nothing,
                target,
                args)
        Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Copies the stream in 64 KiB chunks and throws InvalidDataException as soon as the running
    ''' total passes 64 MiB, so at most one chunk beyond the limit is read before failing. The chunk
    ''' buffer is zeroed after a complete read.
    ''' </summary>
    Private Shared Function ReadStreamToLimitedBytes(source As Stream) As Byte()
        Using ms As New MemoryStream()
            Dim chunk As Byte() = New Byte(65535) {}
            Dim totalRead As Long = 0

            Do
                Dim read As Integer = source.Read(chunk, 0, chunk.Length)
                If read <= 0 Then
                    Exit Do
                End If

                totalRead += read
                If totalRead > MaxOnlineVaultBytes Then
                    Throw New InvalidDataException("Online-URL-Vault ist ungewöhnlich groß.")
                End If

                ms.Write(chunk, 0, read)
            Loop

            CryptographicOperations.ZeroMemory(chunk)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Size check for SFTP downloads, made after the data is already in memory. Nothing yields an
    ''' empty array.
    ''' </summary>
    Private Shared Function ToLimitedByteArray(memory As MemoryStream) As Byte()
        If memory Is Nothing Then
            Return Array.Empty(Of Byte)()
        End If

        If memory.Length > MaxOnlineVaultBytes Then
            Throw New InvalidDataException("Online-URL-Vault ist ungewöhnlich groß.")
        End If

        Return memory.ToArray()
    End Function

    ''' <summary>
    ''' Copies the sync outcome into a maintenance result, so a failed sync or a mismatch can be
    ''' returned directly, with the final local entry count becoming FinalEntryCount. A null sync
    ''' result produces a result carrying only a message.
    ''' </summary>
    Private Shared Function ConvertSyncFailureForMaintenance(
        syncResult As UrlVaultOnlineSyncResult
    ) As UrlVaultMaintenanceResult

        Dim result As New UrlVaultMaintenanceResult()

        If syncResult Is Nothing Then
            result.Message = "Online-Sync lieferte kein Ergebnis."
            Return result
        End If

        result.Success = syncResult.Success
        result.Message = syncResult.Message
        result.LocalChanged = syncResult.LocalChanged
        result.OnlineChanged = syncResult.OnlineChanged
        result.OnlineUploadRequired = syncResult.OnlineUploadRequired
        result.OnlineUploaded = syncResult.OnlineUploaded
        result.LocalBackupPath = syncResult.LocalBackupPath
        result.RemoteDisplayPath = syncResult.RemoteDisplayPath
        result.LocalVaultId = syncResult.LocalVaultId
        result.OnlineVaultId = syncResult.OnlineVaultId
        result.IsVaultIdMismatch = syncResult.IsVaultIdMismatch
        result.FinalEntryCount = syncResult.FinalLocalEntryCount

        Return result
    End Function

    ''' <summary>
    ''' Null-tolerant wrapper around CryptographicOperations.ZeroMemory for buffers that may never
    ''' have been assigned, such as a download that threw before returning.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(data As Byte())
        If data Is Nothing Then
            Return
        End If

        CryptographicOperations.ZeroMemory(data)
    End Sub

End Class
End Namespace
