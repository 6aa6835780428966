' Keeps a notes vault in one encrypted file and creates, loads, saves and re-keys it as a JSON
' payload under a key derived from a password. Loading, saving and rewrapping follow the same
' order: obtain the encrypted bytes, check the header, derive the key from the header's KDF
' parameters, decrypt, check the size, deserialize, validate and normalize the payload, then match
' the authenticated metadata against the payload's VaultId. Creating, saving and rewrapping hold
' an exclusive lock file for the whole read-check-write sequence and write through a temp file
' with a backup. Saving with a fresh key also draws a new salt. The Boolean functions return False
' with a message in failureReason instead of throwing, and they wipe keys, salts and plaintext
' buffers in their Finally blocks.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services

    ''' <summary>
    ''' Kapselt Laden, Anlegen und sichere Speicherung der eigenständigen Notizen-Datei.
    ''' </summary>
    Public NotInheritable Class NotesVaultFileService
        ''' <summary>
        ''' The private constructor prevents instantiation, so every member is Shared and no state
        ''' is kept between calls apart from files on disk.
        ''' </summary>
        Private Sub New()
            ' Reiner statischer Dienst; keine Instanzen vorgesehen.
        End Sub

        ''' <summary>
        ''' ValidateCommonArguments compares this case-insensitively against Path.GetExtension, so
        ''' "notes.HNV" is accepted and "notes.hnv.bak" is rejected.
        ''' </summary>
        Private Const VaultExtension As String = ".hnv"
        ''' <summary>
        ''' Written into every file's metadata as SourceHint and required to match exactly (ordinal)
        ''' on load, which separates notes vaults from other files that use the same header type
        ''' flag.
        ''' </summary>
        Private Const VaultSourceHint As String = "Heimdall Notes Vault"
        ''' <summary>
        ''' Required exactly (ordinal, case-sensitive) as ItemType on every entry and tombstone.
        ''' </summary>
        Private Const NotesVaultItemType As String = "Notes"
        ''' <summary>
        ''' The version check in ValidateVaultPayload rejects values both below and above this
        ''' constant, so only exactly 1 is accepted, and saves always stamp this value.
        ''' </summary>
        Private Const MinSupportedPayloadVersion As Integer = 1
        ''' <summary>
        ''' 64 MiB, which is 67,108,864 bytes. It caps the encrypted file when reading from disk,
        ''' when loading from memory and when writing.
        ''' </summary>
        Private Const MaxVaultFileBytes As Long = 64L * 1024L * 1024L
        ''' <summary>
        ''' 32 MiB, which is 33,554,432 bytes. It caps the header's declared content length and the
        ''' decrypted or serialized JSON, so a payload that grows past it during editing can no
        ''' longer be saved.
        ''' </summary>
        Private Const MaxPlainPayloadBytes As Integer = 32 * 1024 * 1024
        ''' <summary>
        ''' 64 KiB, which is 65,536 bytes. It is compared against the header's MetadataLength before
        ''' any key derivation takes place.
        ''' </summary>
        Private Const MaxMetadataBytes As UInteger = 64UI * 1024UI
        ''' <summary>
        ''' The count limits below are checked before the per-item loops in ValidateVaultPayload, so
        ''' an oversized list is rejected before any element is examined.
        ''' </summary>
        Private Const MaxEntries As Integer = 20000
        Private Const MaxTombstones As Integer = 50000
        Private Const MaxAreas As Integer = 500
        Private Const MaxCategories As Integer = 5000
        ''' <summary>
        ''' Only NormalizeRequiredGuid limits Ids in practice, because every Id is reformatted into
        ''' the 36-character "D" Guid form.
        ''' </summary>
        Private Const MaxIdChars As Integer = 128
        Private Const MaxAreaNameChars As Integer = 128
        Private Const MaxCategoryNameChars As Integer = 256
        Private Const MaxTitleChars As Integer = 512
        ''' <summary>
        ''' 8 MiB, which is 8,388,608 bytes per note body. It is counted in bytes of ContentUtf8,
        ''' not in characters.
        ''' </summary>
        Private Const MaxContentBytes As Integer = 8 * 1024 * 1024

        ''' <summary>
        ''' Erstellt eine neue verschlüsselte Notizen-Datei sowie einen authentifizierten Initialzustand.
        ''' </summary>
        ''' <param name="filePath">Zielpfad der Notizen-Datei.</param>
        ''' <param name="preferredVaultId">Optionale globale VaultId.</param>
        ''' <param name="masterPasswordBytes">Masterpasswort der aktiven Anwendungssitzung.</param>
        ''' <param name="vault">Neu angelegter Notizen-Payload.</param>
        ''' <param name="failureReason">Sichere Fehlerbeschreibung nach fehlgeschlagenem Zugriff.</param>
        ''' <returns>True bei erfolgreicher Anlage.</returns>
        Public Shared Function CreateNewVaultFile(filePath As String, preferredVaultId As String, masterPasswordBytes As Byte(), ByRef vault As NotesVaultPayload, ByRef failureReason As String) As Boolean
            ' The ByRef outputs are reset first so that a caller never sees a stale vault or
            ' message from an earlier call after a False return.
            vault = Nothing
            failureReason = Nothing

            If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
                Return False
            End If

            Dim payloadPlain() As Byte = Nothing
            Dim encryptedData() As Byte = Nothing
            Dim derivation As KeyDerivationResult = Nothing
            Dim saltCopy() As Byte = Nothing

            Try
                ' The lock is taken before the existence check so that two processes cannot both
                ' find the file missing and then both create it.
                Using AcquireVaultWriteLock(filePath)
                    ' Creation never overwrites: an existing file, even one that is unreadable or
                    ' belongs to another vault, makes this return False.
                    If File.Exists(filePath) Then
                        failureReason = "Die Notizen-Datei existiert bereits."
                        Return False
                    End If

                    Dim nowUtc As DateTime = DateTime.UtcNow
                    ' A null or blank preferred Id becomes the empty string, fails Guid.TryParse
                    ' and so gets a random Guid. A valid one in any accepted format, for example
                    ' braced or upper case, is rewritten into lower-case hyphenated "D" form.
                    Dim initialVaultId As String = (If(preferredVaultId, String.Empty)).Trim()
                    Dim parsedVaultId As Guid
                    If Not Guid.TryParse(initialVaultId, parsedVaultId) Then
                        initialVaultId = Guid.NewGuid().ToString("D")
                    Else
                        initialVaultId = parsedVaultId.ToString("D")
                    End If

                    ' This yields three areas with SortOrder 0 to 2 and, through
                    ' CreateDefaultCategories, nine categories for each area, which is 27 in all
                    ' and far below MaxAreas and MaxCategories.
                    Dim areas As List(Of VaultAreaDefinition) = CreateDefaultAreas(nowUtc)
                    Dim categories As List(Of VaultCategoryDefinition) = CreateDefaultCategories(areas, nowUtc)

                    vault = New NotesVaultPayload() With {
                        .PayloadType = "HeimdallNotesVault",
                        .PayloadVersion = MinSupportedPayloadVersion,
                        .VaultId = initialVaultId,
                        .Revision = 0,
                        .CreatedAtUtc = nowUtc,
                        .UpdatedAtUtc = nowUtc,
                        .CleanupGeneration = 0,
                        .LastCleanupUtc = DateTime.MinValue,
                        .Areas = areas,
                        .Categories = categories,
                        .Settings = New NotesVaultSettingsPayload() With {
                            .PreferredAreaFilterId = String.Empty
                        },
                        .Entries = New List(Of NoteItemPayload)(),
                        .Tombstones = New List(Of VaultItemTombstonePayload)()
                    }

                    ' The freshly built payload is put through the same validation as a loaded
                    ' one, so a new file cannot be written in a shape that the load paths would
                    ' later reject.
                    ValidateVaultPayload(vault)
                    payloadPlain = SerializeVault(vault)
                    ValidatePlainPayloadSize(payloadPlain)

                    ' Each new file gets its own derived key and salt from KeyDerivationService.
                    ' Its KDF name and parameters go into the header so that DeriveVaultKey can
                    ' reproduce the key on load.
                    derivation = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                    ' The header receives a clone rather than derivation.Salt itself.
                    ' ClearDerivation and SecureZeroSafe later wipe both arrays separately.
                    saltCopy = CloneBytes(derivation.Salt)

                    Dim kdfHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                        .KdfName = derivation.KdfName,
                        .MemoryKiB = derivation.MemoryKiB,
                        .Iterations = derivation.Iterations,
                        .Parallelism = derivation.Parallelism,
                        .Salt = saltCopy
                    }

                    ' BatchId carries the VaultId. ValidateVaultMetadata compares it with the
                    ' decrypted payload, which ties the authenticated metadata to this exact
                    ' vault.
                    Dim metadata As HeimdallCrypto.EntryMetadata = CreateVaultMetadata(filePath, vault.VaultId)
                    encryptedData = HeimdallCrypto.EncryptBytesWithMetadata(payloadPlain, derivation.Key, HeimdallCrypto.TypeFlags.GenericData, metadata, kdfHeader)
                    ' The Return inside Using releases the lock file only after SaveBytesAtomic
                    ' has finished replacing or creating the target.
                    SaveBytesAtomic(filePath, encryptedData)
                    Return True
                End Using
            Catch ex As CryptographicException
                ' On any failure the half-built vault is dropped so that the caller gets Nothing
                ' together with the message. Only the messages for CryptographicException and the
                ' generic case are fixed text here; the others pass the exception message through.
                vault = Nothing
                failureReason = "Die Notizen-Datei konnte nicht verschlüsselt werden."
                Return False
            Catch ex As InvalidDataException
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As IOException
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As Exception
                vault = Nothing
                failureReason = "Notizen-Datei konnte nicht erstellt werden: " & ex.Message
                Return False
            Finally
                ' This runs on success and on failure alike. Zeroing encryptedData is possible
                ' because SaveBytesAtomic has already written the bytes to disk before the Return.
                ClearDerivation(derivation)
                SecureZeroSafe(saltCopy)
                SecureZeroSafe(payloadPlain)
                SecureZeroSafe(encryptedData)
            End Try
        End Function

        ''' <summary>
        ''' Lädt und validiert eine Notizen-Datei.
        ''' </summary>
        ''' <param name="filePath">Pfad der Notizen-Datei.</param>
        ''' <param name="masterPasswordBytes">Masterpasswort der aktiven Anwendungssitzung.</param>
        ''' <param name="vault">Erfolgreich geladener Notizen-Payload.</param>
        ''' <param name="failureReason">Sichere Fehlerbeschreibung nach fehlgeschlagenem Zugriff.</param>
        ''' <returns>True bei erfolgreicher Validierung.</returns>
        Public Shared Function LoadVaultWithPassword(filePath As String, masterPasswordBytes As Byte(), ByRef vault As NotesVaultPayload, ByRef failureReason As String) As Boolean
            ' This path takes no lock file: it only reads, and ReadFileLimited opens the file with
            ' FileShare.Read.
            vault = Nothing
            failureReason = Nothing

            If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
                Return False
            End If

            ' This gives a clear message for the common case. ReadFileLimited repeats the check
            ' because the file can disappear between the two calls, and its FileNotFoundException
            ' then lands in the IOException handler.
            If Not File.Exists(filePath) Then
                failureReason = "Die Notizen-Datei wurde nicht gefunden."
                Return False
            End If

            Dim encryptedData() As Byte = Nothing
            Dim derivedKey() As Byte = Nothing
            Dim payloadPlain() As Byte = Nothing

            Try
                ' The whole file is read into memory under the size limit before anything else, so
                ' the header and the ciphertext come from one consistent snapshot.
                encryptedData = ReadFileLimited(filePath)
                Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(encryptedData)
                ' Type, key mode, KDF name, KDF parameter bounds and block lengths are all checked
                ' before the costly key derivation. A foreign or oversized file therefore fails
                ' fast with an InvalidDataException.
                ValidateVaultHeader(header)
                ' The key is reproduced from the salt and parameters stored in this file's header,
                ' not from current defaults, so files written under other KDF settings still open
                ' if they stay within KeyDerivationService's bounds.
                derivedKey = DeriveVaultKey(masterPasswordBytes, header)

                Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                ' metadata is filled ByRef by the decryption. A wrong password or tampered data
                ' that surfaces as a CryptographicException is reported with one message covering
                ' both cases.
                payloadPlain = HeimdallCrypto.DecryptBytesWithMetadata(encryptedData, derivedKey, metadata)
                ' DeserializeVault repeats this size check, so the decrypted length is checked
                ' twice before the JSON parse starts.
                ValidatePlainPayloadSize(payloadPlain)
                vault = DeserializeVault(payloadPlain)
                ' Validation also normalizes the payload in place: Ids are reformatted, names
                ' trimmed, null lists replaced and missing UpdatedAtUtc values filled. The caller
                ' therefore receives the normalized form.
                ValidateVaultPayload(vault)
                ' This runs after ValidateVaultPayload because it needs the VaultId in its
                ' normalized "D" form to compare ordinally with BatchId.
                ValidateVaultMetadata(metadata, vault.VaultId)
                Return True
            Catch ex As CryptographicException
                ' vault is only non-Nothing here when a failure came after deserialization, for
                ' example during payload or metadata validation. Its note contents are then wiped
                ' before the reference is dropped.
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Die Notizen-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
                Return False
            Catch ex As JsonException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Der Inhalt der Notizen-Datei ist ungültig."
                Return False
            Catch ex As InvalidDataException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As IOException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As Exception
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Notizen-Datei konnte nicht geladen werden: " & ex.Message
                Return False
            Finally
                ' The returned vault is not touched here. Only the working buffers are wiped: the
                ' ciphertext copy, the derived key and the decrypted JSON.
                SecureZeroSafe(encryptedData)
                SecureZeroSafe(derivedKey)
                SecureZeroSafe(payloadPlain)
            End Try
        End Function

        ''' <summary>
        ''' Lädt und validiert eine in den RAM gelesene Notizen-Datei ohne vorherige Klartext-Temp-Datei.
        ''' </summary>
        ''' <param name="encryptedDataSource">Die verschlüsselte Notizen-Datei im RAM.</param>
        ''' <param name="masterPasswordBytes">Masterpasswort der aktiven Anwendungssitzung.</param>
        ''' <param name="vault">Erfolgreich geladener Notizen-Payload.</param>
        ''' <param name="failureReason">Sichere Fehlerbeschreibung nach fehlgeschlagenem Zugriff.</param>
        ''' <returns>True bei erfolgreicher Validierung.</returns>
        Public Shared Function LoadVaultWithPasswordFromBytes(encryptedDataSource() As Byte, masterPasswordBytes As Byte(), ByRef vault As NotesVaultPayload, ByRef failureReason As String) As Boolean
            vault = Nothing
            failureReason = Nothing

            ' Unlike the file-based paths this skips ValidateCommonArguments, since there is no
            ' path to check, so the 1 MiB password size cap does not apply here.
            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                failureReason = "Masterpasswort fehlt."
                Return False
            End If

            If encryptedDataSource Is Nothing OrElse encryptedDataSource.Length = 0 Then
                failureReason = "Verschlüsselte Notizen-Daten fehlen."
                Return False
            End If

            ' Example: a 70,000,000-byte buffer exceeds 67,108,864 and is refused before any
            ' parsing.
            If encryptedDataSource.Length > MaxVaultFileBytes Then
                failureReason = "Die verschlüsselte Notizen-Datei ist ungewöhnlich groß."
                Return False
            End If

            Dim encryptedData() As Byte = Nothing
            Dim derivedKey() As Byte = Nothing
            Dim payloadPlain() As Byte = Nothing

            Try
                ' Working on a clone lets the Finally block zero encryptedData without destroying
                ' the caller's buffer. Wiping encryptedDataSource remains the caller's job.
                encryptedData = CloneBytes(encryptedDataSource)
                Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(encryptedData)
                ValidateVaultHeader(header)
                derivedKey = DeriveVaultKey(masterPasswordBytes, header)

                Dim metadata As HeimdallCrypto.EntryMetadata = Nothing
                payloadPlain = HeimdallCrypto.DecryptBytesWithMetadata(encryptedData, derivedKey, metadata)
                ValidatePlainPayloadSize(payloadPlain)
                vault = DeserializeVault(payloadPlain)
                ValidateVaultPayload(vault)
                ValidateVaultMetadata(metadata, vault.VaultId)
                Return True
            Catch ex As CryptographicException
                ' The handlers match LoadVaultWithPassword, apart from the wording of the generic
                ' message.
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Die Notizen-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
                Return False
            Catch ex As JsonException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Der Inhalt der Notizen-Datei ist ungültig."
                Return False
            Catch ex As InvalidDataException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As IOException
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = ex.Message
                Return False
            Catch ex As Exception
                ClearSensitiveData(vault)
                vault = Nothing
                failureReason = "Notizen-Datei konnte nicht aus dem RAM geladen werden: " & ex.Message
                Return False
            Finally
                SecureZeroSafe(encryptedData)
                SecureZeroSafe(derivedKey)
                SecureZeroSafe(payloadPlain)
            End Try
        End Function

        ''' <summary>
        ''' Speichert eine vorhandene Notizen-Datei erneut und erhöht ihre Revision.
        ''' </summary>
        ''' <param name="filePath">Ziel-Notizen-Datei.</param>
        ''' <param name="masterPasswordBytes">Masterpasswort der aktiven Anwendungssitzung.</param>
        ''' <param name="vault">Zu speichernder Notizen-Payload.</param>
        ''' <param name="failureReason">Sichere Fehlerbeschreibung nach fehlgeschlagenem Zugriff.</param>
        ''' <returns>True bei erfolgreicher Speicherung.</returns>
        Public Shared Function SaveVaultWithPassword(filePath As String, masterPasswordBytes As Byte(), vault As NotesVaultPayload, ByRef failureReason As String) As Boolean
            ' vault is taken ByVal but is a reference, so this function changes the caller's
            ' object: it normalizes it, increments Revision and sets UpdatedAtUtc. Only Revision
            ' and UpdatedAtUtc are restored on failure.
            failureReason = Nothing

            If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
                Return False
            End If

            If vault Is Nothing Then
                failureReason = "Notizen-Payload fehlt."
                Return False
            End If

            ' Saving requires an existing file because the current on-disk state must be decrypted
            ' to check VaultId and Revision. New files go through CreateNewVaultFile.
            If Not File.Exists(filePath) Then
                failureReason = "Die Notizen-Datei wurde nicht gefunden."
                Return False
            End If

            Dim previousEncryptedData() As Byte = Nothing
            Dim previousPayloadPlain() As Byte = Nothing
            Dim payloadPlain() As Byte = Nothing
            Dim encryptedData() As Byte = Nothing
            Dim derivedKey() As Byte = Nothing
            Dim derived As KeyDerivationResult = Nothing
            Dim saltCopy() As Byte = Nothing
            Dim currentVault As NotesVaultPayload = Nothing

            ' These values are captured before the Try so that every handler can restore them if
            ' the save fails after the increment.
            Dim previousRevision As Long = vault.Revision
            Dim previousUpdatedAtUtc As DateTime = vault.UpdatedAtUtc

            Try
                ' The lock covers the read of the current file, the revision check and the final
                ' replace, so no other writer that uses this lock can interleave between the check
                ' and the write.
                Using AcquireVaultWriteLock(filePath)
                    previousEncryptedData = ReadFileLimited(filePath)
                    Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(previousEncryptedData)
                    ValidateVaultHeader(header)

                    ' This key comes from the existing file's header. It is used only to decrypt
                    ' the current contents, and a new key with a new salt is derived for writing.
                    derivedKey = DeriveVaultKey(masterPasswordBytes, header)
                    Dim currentMetadata As HeimdallCrypto.EntryMetadata = Nothing
                    previousPayloadPlain = HeimdallCrypto.DecryptBytesWithMetadata(previousEncryptedData, derivedKey, currentMetadata)
                    ValidatePlainPayloadSize(previousPayloadPlain)

                    ' The current file is fully validated as well. A corrupted or foreign target
                    ' makes the save fail instead of being silently overwritten.
                    currentVault = DeserializeVault(previousPayloadPlain)
                    ValidateVaultPayload(currentVault)
                    ValidateVaultMetadata(currentMetadata, currentVault.VaultId)

                    ' Validating the caller's payload normalizes its VaultId to "D" form, so the
                    ' ordinal comparison that follows does not fail merely on formatting such as
                    ' case or braces.
                    ValidateVaultPayload(vault)
                    If Not String.Equals(currentVault.VaultId, vault.VaultId, StringComparison.Ordinal) Then
                        failureReason = "Der geladene Tresor und die Zieldatei stimmen nicht überein."
                        Return False
                    End If

                    ' This is an optimistic concurrency check. Example: the caller loaded Revision
                    ' 5; if the file still holds 5 it is written as 6; if another save has already
                    ' written 6, this returns False and the caller must reload.
                    If currentVault.Revision <> vault.Revision Then
                        failureReason = "Die Notizen-Datei wurde zwischenzeitlich geändert. Bitte neu laden, bevor erneut gespeichert wird."
                        Return False
                    End If

                    ' This guard keeps the following increment from overflowing. Long arithmetic
                    ' in VB would throw there, and this way the failure becomes an
                    ' InvalidDataException with a message.
                    If vault.Revision = Long.MaxValue Then
                        Throw New InvalidDataException("Die Revisionsnummer der Notizen-Datei ist ungültig.")
                    End If

                    ' The type and version are re-stamped so that the written payload always
                    ' passes the exact-match checks in ValidateVaultPayload, whatever the caller
                    ' set.
                    vault.PayloadType = "HeimdallNotesVault"
                    vault.PayloadVersion = MinSupportedPayloadVersion
                    vault.Revision += 1
                    vault.UpdatedAtUtc = DateTime.UtcNow

                    payloadPlain = SerializeVault(vault)
                    ValidatePlainPayloadSize(payloadPlain)

                    ' Each save draws a new salt and derives a new key from the same password, so
                    ' consecutive versions of the file never share key material.
                    derived = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                    saltCopy = CloneBytes(derived.Salt)
                    Dim kdfHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                        .KdfName = derived.KdfName,
                        .MemoryKiB = derived.MemoryKiB,
                        .Iterations = derived.Iterations,
                        .Parallelism = derived.Parallelism,
                        .Salt = saltCopy
                    }

                    Dim metadata As HeimdallCrypto.EntryMetadata = CreateVaultMetadata(filePath, vault.VaultId)
                    encryptedData = HeimdallCrypto.EncryptBytesWithMetadata(payloadPlain, derived.Key, HeimdallCrypto.TypeFlags.GenericData, metadata, kdfHeader)
                    ' SaveBytesAtomic keeps the previous file as ".bak" and replaces the target
                    ' only after the new bytes are fully written and flushed.
                    SaveBytesAtomic(filePath, encryptedData)
                    Return True
                End Using
            Catch ex As CryptographicException
                ' Restoring Revision and UpdatedAtUtc lets the caller retry with the same object.
                ' Other normalizations from validation, such as the reformatted Ids, stay in
                ' place.
                vault.Revision = previousRevision
                vault.UpdatedAtUtc = previousUpdatedAtUtc
                failureReason = "Die Notizen-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
                Return False
            Catch ex As JsonException
                vault.Revision = previousRevision
                vault.UpdatedAtUtc = previousUpdatedAtUtc
                failureReason = "Der Inhalt der Notizen-Datei ist ungültig."
                Return False
            Catch ex As InvalidDataException
                vault.Revision = previousRevision
                vault.UpdatedAtUtc = previousUpdatedAtUtc
                failureReason = ex.Message
                Return False
            Catch ex As IOException
                vault.Revision = previousRevision
                vault.UpdatedAtUtc = previousUpdatedAtUtc
                failureReason = ex.Message
                Return False
            Catch ex As Exception
                vault.Revision = previousRevision
                vault.UpdatedAtUtc = previousUpdatedAtUtc
                failureReason = "Notizen-Datei konnte nicht gespeichert werden: " & ex.Message
                Return False
            Finally
                ' currentVault is a private copy decoded from disk and is never returned, so its
                ' note contents are always wiped, including on success.
                ClearSensitiveData(currentVault)
                SecureZeroSafe(previousEncryptedData)
                SecureZeroSafe(previousPayloadPlain)
                SecureZeroSafe(payloadPlain)
                SecureZeroSafe(encryptedData)
                SecureZeroSafe(derivedKey)
                ClearDerivation(derived)
                SecureZeroSafe(saltCopy)
            End Try
        End Function

        ''' <summary>
        ''' Ändert das Masterpasswort des Tresors ohne Neuverschlüsselung des Payloads.
        ''' </summary>
        Public Shared Function RewrapVaultPassword(filePath As String, oldMasterPasswordBytes As Byte(), newMasterPasswordBytes As Byte(), ByRef failureReason As String) As Boolean
            ' Only the old password goes through ValidateCommonArguments, and the new one is
            ' checked below only for null or empty. The file's existence is not checked up front;
            ' a missing file surfaces from ReadFileLimited through the IOException handler.
            failureReason = Nothing
            If Not ValidateCommonArguments(filePath, oldMasterPasswordBytes, failureReason) Then
                Return False
            End If
            If newMasterPasswordBytes Is Nothing OrElse newMasterPasswordBytes.Length = 0 Then
                failureReason = "Neues Masterpasswort fehlt."
                Return False
            End If

            Dim previousEncryptedData() As Byte = Nothing
            Dim newEncryptedData() As Byte = Nothing
            Dim oldDerivedKey() As Byte = Nothing
            Dim derivation As KeyDerivationResult = Nothing
            Dim newSaltCopy() As Byte = Nothing
            Dim payloadForValidation() As Byte = Nothing
            Dim currentVault As NotesVaultPayload = Nothing

            Try
                ' The lock is held while the file is read and verified and while the rewrapped
                ' bytes are written.
                Using AcquireVaultWriteLock(filePath)
                    previousEncryptedData = ReadFileLimited(filePath)
                    Dim header As HeimdallCrypto.HeaderInfo = HeimdallCrypto.TryReadHeader(previousEncryptedData)
                    ValidateVaultHeader(header)

                    oldDerivedKey = DeriveVaultKey(oldMasterPasswordBytes, header)
                    Dim currentMetadata As HeimdallCrypto.EntryMetadata = Nothing
                    ' The full payload is decrypted and validated purely as proof that the old
                    ' password is correct and the file is an intact notes vault. The decrypted
                    ' data itself is not used for the new file.
                    payloadForValidation = HeimdallCrypto.DecryptBytesWithMetadata(previousEncryptedData, oldDerivedKey, currentMetadata)
                    ValidatePlainPayloadSize(payloadForValidation)
                    currentVault = DeserializeVault(payloadForValidation)
                    ValidateVaultPayload(currentVault)
                    ValidateVaultMetadata(currentMetadata, currentVault.VaultId)

                    ' The new password gets its own salt and KDF parameters, which form the new
                    ' header passed to RewrapEnvelope.
                    derivation = KeyDerivationService.CreateDerivedKey(newMasterPasswordBytes)
                    newSaltCopy = CloneBytes(derivation.Salt)
                    Dim newHeader As New HeimdallCrypto.KdfHeaderInfo() With {
                        .KdfName = derivation.KdfName,
                        .MemoryKiB = derivation.MemoryKiB,
                        .Iterations = derivation.Iterations,
                        .Parallelism = derivation.Parallelism,
                        .Salt = newSaltCopy
                    }
                    ' The original file bytes, the old and new keys and the new header are handed
                    ' to HeimdallCrypto.RewrapEnvelope, and its output is written unchanged. This
                    ' path neither increments Revision nor builds new metadata.
                    newEncryptedData = HeimdallCrypto.RewrapEnvelope(previousEncryptedData, oldDerivedKey, derivation.Key, newHeader)
                    SaveBytesAtomic(filePath, newEncryptedData)
                    Return True
                End Using
            Catch ex As CryptographicException
                ' Every CryptographicException here, including any raised during the rewrap
                ' itself, is reported as a wrong old password or a modified file.
                failureReason = "Das bisherige Masterpasswort ist falsch oder die Notizen-Datei wurde verändert."
                Return False
            Catch ex As InvalidDataException
                failureReason = ex.Message
                Return False
            Catch ex As IOException
                failureReason = ex.Message
                Return False
            Catch ex As Exception
                failureReason = "Notizen-Datei konnte nicht neu gewrappt werden: " & ex.Message
                Return False
            Finally
                ' The validation copy of the payload and both key sets are wiped whether or not
                ' the rewrap succeeded.
                ClearSensitiveData(currentVault)
                SecureZeroSafe(previousEncryptedData)
                SecureZeroSafe(newEncryptedData)
                SecureZeroSafe(oldDerivedKey)
                SecureZeroSafe(payloadForValidation)
                ClearDerivation(derivation)
                SecureZeroSafe(newSaltCopy)
            End Try
        End Function

        ''' <summary>
        ''' Clears only the notes themselves: each body is zeroed and then replaced by an empty
        ''' array, and title and name snapshots are blanked. Areas, categories, settings and
        ''' tombstones stay unchanged. Strings cannot be overwritten in .NET, so blanking them only
        ''' drops the references.
        ''' </summary>
        Public Shared Sub ClearSensitiveData(vault As NotesVaultPayload)
            If vault Is Nothing OrElse vault.Entries Is Nothing Then
                Return
            End If
            For Each entry As NoteItemPayload In vault.Entries
                If entry Is Nothing Then
                    Continue For
                End If
                ' The content array is zeroed in place first, so any other reference to the same
                ' array also sees zeros.
                SecureZeroSafe(entry.ContentUtf8)
                entry.ContentUtf8 = Array.Empty(Of Byte)()
                entry.Title = String.Empty
                entry.AreaNameSnapshot = String.Empty
                entry.CategoryNameSnapshot = String.Empty
            Next
            ' The list is emptied after the loop, because clearing it during the For Each would
            ' invalidate the enumerator.
            vault.Entries.Clear()
        End Sub

        ''' <summary>
        ''' Every call produces fresh random Ids. Two new vaults therefore never share area Ids,
        ''' even though their area names are identical.
        ''' </summary>
        Private Shared Function CreateDefaultAreas(nowUtc As DateTime) As List(Of VaultAreaDefinition)
            Dim names As String() = {"Privat", "Firma", "Verein"}
            Dim result As New List(Of VaultAreaDefinition)()
            For index As Integer = 0 To names.Length - 1
                ' SortOrder follows the array position, so the order of the names above is the
                ' order shown: 0, 1 and 2.
                result.Add(New VaultAreaDefinition() With {
                    .Id = Guid.NewGuid().ToString("D"),
                    .Name = names(index),
                    .IsActive = True,
                    .SortOrder = index,
                    .CreatedAtUtc = nowUtc,
                    .UpdatedAtUtc = nowUtc
                })
            Next
            Return result
        End Function

        ''' <summary>
        ''' The categories are created per area. Each area gets its own set of nine categories with
        ''' distinct Ids but the same names, which is allowed because the uniqueness key in
        ''' ValidateCategoryDefinition includes the AreaId.
        ''' </summary>
        Private Shared Function CreateDefaultCategories(areas As List(Of VaultAreaDefinition), nowUtc As DateTime) As List(Of VaultCategoryDefinition)
            Dim names As String() = {"Allgemein", "Ideen", "Aufgaben", "Projekte", "Besprechungen", "Anleitungen", "Checklisten", "Archiv", "Sonstiges"}
            Dim result As New List(Of VaultCategoryDefinition)()
            ' The areas must already carry their final Ids, because each category stores area.Id
            ' as its AreaId and validation later requires that Id to exist.
            For Each area As VaultAreaDefinition In areas
                For index As Integer = 0 To names.Length - 1
                    result.Add(New VaultCategoryDefinition() With {
                        .Id = Guid.NewGuid().ToString("D"),
                        .AreaId = area.Id,
                        .Name = names(index),
                        .IsActive = True,
                        .SortOrder = index,
                        .CreatedAtUtc = nowUtc,
                        .UpdatedAtUtc = nowUtc
                    })
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' These are shared argument checks for the path-based public functions. They return False
        ''' with a message instead of throwing, so they run before any Try block.
        ''' </summary>
        Private Shared Function ValidateCommonArguments(filePath As String, masterPasswordBytes As Byte(), ByRef failureReason As String) As Boolean
            If String.IsNullOrWhiteSpace(filePath) Then
                failureReason = "Pfad der Notizen-Datei fehlt."
                Return False
            End If

            ' Path.GetExtension returns only the last extension, so a temp or backup name such as
            ' "x.hnv.bak" fails this check.
            If Not String.Equals(Path.GetExtension(filePath), VaultExtension, StringComparison.OrdinalIgnoreCase) Then
                failureReason = "Die Notizen-Datei muss die Endung .hnv besitzen."
                Return False
            End If

            If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
                failureReason = "Masterpasswort der aktiven Sitzung fehlt."
                Return False
            End If

            ' 1024 * 1024 is 1,048,576 bytes; larger password buffers are refused before any key
            ' derivation is attempted.
            If masterPasswordBytes.Length > 1024 * 1024 Then
                failureReason = "Masterpasswortdaten sind ungewöhnlich groß."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Throws InvalidDataException for every rejection, which the callers turn into the message
        ''' text. A Nothing header, as returned by TryReadHeader for unreadable data, is treated as
        ''' a missing header.
        ''' </summary>
        Private Shared Sub ValidateVaultHeader(header As HeimdallCrypto.HeaderInfo)
            If header Is Nothing Then
                Throw New InvalidDataException("Die Notizen-Datei besitzt keinen gültigen Header.")
            End If
            ' Notes vaults are written with TypeFlags.GenericData, so only that flag is accepted
            ' here.
            If header.TypeFlag <> HeimdallCrypto.TypeFlags.GenericData Then
                Throw New InvalidDataException("Die ausgewählte Datei ist keine Notizen-Datei.")
            End If
            If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
                Throw New InvalidDataException("Die Notizen-Datei verwendet keinen passwortbasierten Schlüsselmodus.")
            End If
            If Not String.Equals(header.KdfName, "Argon2id", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Die Notizen-Datei verwendet ein nicht unterstütztes KDF-Verfahren.")
            End If
            ' An ArgumentException from KeyDerivationService.ValidateParameters is rewrapped as
            ' InvalidDataException, so it reaches a specific handler with this message instead of
            ' the generic fallback.
            Try
                KeyDerivationService.ValidateParameters(header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
            Catch ex As ArgumentException
                Throw New InvalidDataException("KDF-Parameter der Notizen-Datei liegen außerhalb der Sicherheitsgrenzen.", ex)
            End Try
            ' These declared lengths are checked before decryption, so an oversized metadata or
            ' content block is refused without deriving a key.
            If header.MetadataLength > MaxMetadataBytes Then
                Throw New InvalidDataException("Metadatenblock der Notizen-Datei ist ungewöhnlich groß.")
            End If
            If header.ContentLength > CULng(MaxPlainPayloadBytes) Then
                Throw New InvalidDataException("Nutzdatenblock der Notizen-Datei ist ungewöhnlich groß.")
            End If
        End Sub

        ''' <summary>
        ''' Uses the salt and cost parameters stored in the file header, which are the values
        ''' ValidateVaultHeader has just checked, so a key is never derived from unchecked
        ''' parameters.
        ''' </summary>
        Private Shared Function DeriveVaultKey(masterPasswordBytes As Byte(), header As HeimdallCrypto.HeaderInfo) As Byte()
            Return KeyDerivationService.DeriveKey(masterPasswordBytes, header.KdfSalt, header.KdfMemoryKiB, header.KdfIterations, header.KdfParallelism)
        End Function

        ''' <summary>
        ''' SourceHint and BatchId are the only fields that ValidateVaultMetadata checks later.
        ''' FileName and ModifiedUtcTicks are recorded on each write but are not compared on load.
        ''' </summary>
        Private Shared Function CreateVaultMetadata(filePath As String, vaultId As String) As HeimdallCrypto.EntryMetadata
            Return New HeimdallCrypto.EntryMetadata() With {
                .FileName = Path.GetFileName(filePath),
                .SourceHint = VaultSourceHint,
                .BatchId = vaultId,
                .ModifiedUtcTicks = DateTime.UtcNow.Ticks
            }
        End Function

        ''' <summary>
        ''' The metadata is the part authenticated by HeimdallCrypto alongside the payload.
        ''' Requiring BatchId to equal the decrypted VaultId means that two valid vault files cannot
        ''' have their metadata and payload mixed.
        ''' </summary>
        Private Shared Sub ValidateVaultMetadata(metadata As HeimdallCrypto.EntryMetadata, vaultId As String)
            If metadata Is Nothing Then
                Throw New InvalidDataException("Authentifizierte Notizen-Metadaten fehlen.")
            End If
            If Not String.Equals(metadata.SourceHint, VaultSourceHint, StringComparison.Ordinal) Then
                Throw New InvalidDataException("Die ausgewählte Datei besitzt nicht die Kennung eines Heimdall-Notizen-Vaults.")
            End If
            If Not String.Equals(metadata.BatchId, vaultId, StringComparison.Ordinal) Then
                Throw New InvalidDataException("VaultId in Metadaten und Nutzdaten stimmt nicht überein.")
            End If
        End Sub

        ''' <summary>
        ''' The output is compact UTF-8 JSON, with property names taken directly from the model
        ''' types as set in CreateJsonOptions.
        ''' </summary>
        Private Shared Function SerializeVault(vault As NotesVaultPayload) As Byte()
            Return JsonSerializer.SerializeToUtf8Bytes(vault, CreateJsonOptions())
        End Function

        ''' <summary>
        ''' An empty or oversized buffer is rejected before parsing. A JSON literal "null"
        ''' deserializes to Nothing and is turned into InvalidDataException here, while malformed
        ''' JSON raises JsonException to the callers.
        ''' </summary>
        Private Shared Function DeserializeVault(payloadPlain() As Byte) As NotesVaultPayload
            If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
                Throw New InvalidDataException("Notizen-Payload fehlt.")
            End If
            ' This repeats the callers' size check so that the function keeps the 32 MiB bound
            ' even when used on its own.
            ValidatePlainPayloadSize(payloadPlain)
            Dim result As NotesVaultPayload = JsonSerializer.Deserialize(Of NotesVaultPayload)(payloadPlain, CreateJsonOptions())
            If result Is Nothing Then
                Throw New InvalidDataException("Der Notizen-Payload konnte nicht gelesen werden.")
            End If
            Return result
        End Function

        ''' <summary>
        ''' This validates and normalizes in one pass and changes the payload in place: Ids are put
        ''' into "D" form, names trimmed, null lists replaced with empty ones and missing
        ''' UpdatedAtUtc values filled. The first violation throws InvalidDataException, which can
        ''' leave the payload partly normalized.
        ''' </summary>
        Private Shared Sub ValidateVaultPayload(vault As NotesVaultPayload)
            If vault Is Nothing Then
                Throw New InvalidDataException("Notizen-Payload fehlt.")
            End If
            If Not String.Equals(vault.PayloadType, "HeimdallNotesVault", StringComparison.Ordinal) Then
                Throw New InvalidDataException("Die entschlüsselten Daten sind kein Heimdall-Notizen-Vault.")
            End If
            ' Written as a range but both bounds are the same constant, so only PayloadVersion 1
            ' passes.
            If vault.PayloadVersion < MinSupportedPayloadVersion OrElse vault.PayloadVersion > MinSupportedPayloadVersion Then
                Throw New InvalidDataException("Nicht unterstützte Notizen-Payloadversion.")
            End If

            Dim parsedVaultId As Guid
            If Not Guid.TryParse(vault.VaultId, parsedVaultId) Then
                Throw New InvalidDataException("VaultId der Notizen-Datei ist ungültig.")
            End If
            ' The parsed Id is written back in canonical lower-case "D" form.
            ' SaveVaultWithPassword and ValidateVaultMetadata compare VaultIds ordinally and
            ' depend on this.
            vault.VaultId = parsedVaultId.ToString("D")

            If vault.Revision < 0 Then
                Throw New InvalidDataException("Revisionsnummer der Notizen-Datei ist ungültig.")
            End If
            If vault.CreatedAtUtc = DateTime.MinValue Then
                Throw New InvalidDataException("Erstellungszeit der Notizen-Datei fehlt.")
            End If
            If vault.UpdatedAtUtc = DateTime.MinValue Then
                Throw New InvalidDataException("Änderungszeit der Notizen-Datei fehlt.")
            End If
            If vault.CleanupGeneration < 0 Then
                Throw New InvalidDataException("Bereinigungsgeneration der Notizen-Datei ist ungültig.")
            End If
            ' DateTime.MinValue means that no cleanup has ever run and is left as it is. Any other
            ' value is coerced to a UTC Kind.
            If vault.LastCleanupUtc <> DateTime.MinValue Then
                vault.LastCleanupUtc = NormalizeDateTimeToUtc(vault.LastCleanupUtc)
            End If

            ' Missing lists are accepted as empty rather than rejected, so JSON that omits a list
            ' still loads, and the count checks below never see Nothing.
            If vault.Areas Is Nothing Then
                vault.Areas = New List(Of VaultAreaDefinition)()
            End If
            If vault.Categories Is Nothing Then
                vault.Categories = New List(Of VaultCategoryDefinition)()
            End If
            If vault.Settings Is Nothing Then
                vault.Settings = New NotesVaultSettingsPayload()
            End If
            If vault.Entries Is Nothing Then
                vault.Entries = New List(Of NoteItemPayload)()
            End If
            If vault.Tombstones Is Nothing Then
                vault.Tombstones = New List(Of VaultItemTombstonePayload)()
            End If
            ' Counts are checked before the per-item loops, so oversized lists are refused without
            ' validating each element.
            If vault.Areas.Count > MaxAreas Then
                Throw New InvalidDataException("Die Notizen-Datei enthält ungewöhnlich viele Bereiche.")
            End If
            If vault.Categories.Count > MaxCategories Then
                Throw New InvalidDataException("Die Notizen-Datei enthält ungewöhnlich viele Kategorien.")
            End If
            If vault.Entries.Count > MaxEntries Then
                Throw New InvalidDataException("Die Notizen-Datei enthält ungewöhnlich viele Einträge.")
            End If
            If vault.Tombstones.Count > MaxTombstones Then
                Throw New InvalidDataException("Die Notizen-Datei enthält ungewöhnlich viele Tombstones.")
            End If

            ' OrdinalIgnoreCase makes "Privat" and "privat" count as duplicate area names. Ids are
            ' already in lower-case "D" form at this point, so their case never matters.
            Dim areaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim areaNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each area As VaultAreaDefinition In vault.Areas
                ValidateAreaDefinition(area, areaIds, areaNames)
            Next

            ' The areas must be validated first: categories are checked against the areaIds set
            ' filled by the loop above.
            Dim categoryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim categoryKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each category As VaultCategoryDefinition In vault.Categories
                ValidateCategoryDefinition(category, areaIds, categoryIds, categoryKeys)
            Next

            ' The preferred filter is cleaned up rather than validated: an invalid value is reset
            ' and never causes an exception.
            NormalizePreferredAreaFilter(vault.Settings)

            ' Entries go before tombstones because each tombstone is checked against the set of
            ' active entry Ids collected here.
            Dim activeEntryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each entry As NoteItemPayload In vault.Entries
                ValidateVaultEntry(entry, activeEntryIds)
            Next

            ' A tombstone Id may not match any live entry Id, and tombstone Ids must be unique
            ' among themselves.
            Dim tombstoneIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each tombstone As VaultItemTombstonePayload In vault.Tombstones
                ValidateVaultTombstone(tombstone, activeEntryIds, tombstoneIds)
            Next
        End Sub

        ''' <summary>
        ''' Example: with a local offset of UTC+2, a Local value of 12:00 becomes 10:00 UTC, and
        ''' MinValue stays MinValue.
        ''' </summary>
        Private Shared Function NormalizeDateTimeToUtc(value As DateTime) As DateTime
            If value = DateTime.MinValue Then
                Return DateTime.MinValue
            End If

            If value.Kind = DateTimeKind.Utc Then
                Return value
            End If

            If value.Kind = DateTimeKind.Local Then
                Return value.ToUniversalTime()
            End If

            ' A value with Kind Unspecified is relabelled as UTC without any shift in clock time.
            Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
        End Function

        ''' <summary>
        ''' The area's Id and Name are normalized in place before the uniqueness checks, so "{ID}"
        ''' and "id" count as the same Id, and " Firma " and "firma" count as the same name.
        ''' </summary>
        Private Shared Sub ValidateAreaDefinition(area As VaultAreaDefinition, areaIds As HashSet(Of String), areaNames As HashSet(Of String))
            If area Is Nothing Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen leeren Bereich.")
            End If
            area.Id = NormalizeRequiredGuid(area.Id, "Ein Bereich besitzt eine ungültige Id.")
            area.Name = (If(area.Name, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(area.Name) Then
                Throw New InvalidDataException("Ein Bereich besitzt keinen Namen.")
            End If
            ValidateTextLength(area.Name, MaxAreaNameChars, "Bereichsname")
            ' HashSet.Add returns False for a value already present, which is how the duplicates
            ' are detected.
            If Not areaIds.Add(area.Id) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält doppelte Bereichs-Ids.")
            End If
            If Not areaNames.Add(area.Name) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält doppelte Bereichsnamen.")
            End If
            If area.CreatedAtUtc = DateTime.MinValue Then
                Throw New InvalidDataException("Erstellungszeit eines Bereichs fehlt.")
            End If
            ' A missing UpdatedAtUtc is filled from CreatedAtUtc instead of being rejected, while
            ' a missing CreatedAtUtc is still an error.
            If area.UpdatedAtUtc = DateTime.MinValue Then
                area.UpdatedAtUtc = area.CreatedAtUtc
            End If
        End Sub

        ''' <summary>
        ''' Categories are unique by Id across the vault and by name within their area. Their AreaId
        ''' must name an area already added to areaIds.
        ''' </summary>
        Private Shared Sub ValidateCategoryDefinition(category As VaultCategoryDefinition, areaIds As HashSet(Of String), categoryIds As HashSet(Of String), categoryKeys As HashSet(Of String))
            If category Is Nothing Then
                Throw New InvalidDataException("Die Notizen-Datei enthält eine leere Kategorie.")
            End If
            category.Id = NormalizeRequiredGuid(category.Id, "Eine Kategorie besitzt eine ungültige Id.")
            category.AreaId = NormalizeRequiredGuid(category.AreaId, "Eine Kategorie besitzt eine ungültige Bereichs-Id.")
            category.Name = (If(category.Name, String.Empty)).Trim()
            ' An unparseable AreaId has already thrown in NormalizeRequiredGuid, so failing here
            ' means the Id is well formed but names no area in this vault.
            If Not areaIds.Contains(category.AreaId) Then
                Throw New InvalidDataException("Eine Kategorie verweist auf einen nicht vorhandenen Bereich.")
            End If
            If String.IsNullOrWhiteSpace(category.Name) Then
                Throw New InvalidDataException("Eine Kategorie besitzt keinen Namen.")
            End If
            ValidateTextLength(category.Name, MaxCategoryNameChars, "Kategoriename")
            If Not categoryIds.Add(category.Id) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält doppelte Kategorie-Ids.")
            End If
            ' Example key: "<areaId>|Ideen". With the case-insensitive set, "Ideen" and "ideen"
            ' collide in one area, while the same name under another AreaId gives a different key.
            Dim key As String = category.AreaId & "|" & category.Name
            If Not categoryKeys.Add(key) Then
                Throw New InvalidDataException("Ein Bereich enthält doppelte Kategorienamen.")
            End If
            If category.CreatedAtUtc = DateTime.MinValue Then
                Throw New InvalidDataException("Erstellungszeit einer Kategorie fehlt.")
            End If
            If category.UpdatedAtUtc = DateTime.MinValue Then
                category.UpdatedAtUtc = category.CreatedAtUtc
            End If
        End Sub

        ''' <summary>
        ''' Only the Id format is checked: a parseable Id is canonicalized even if no area carries
        ''' it, and blank or unparseable text becomes the empty string, meaning no preferred filter.
        ''' </summary>
        Private Shared Sub NormalizePreferredAreaFilter(settings As NotesVaultSettingsPayload)
            If settings Is Nothing Then
                Return
            End If

            Dim preferredAreaFilterId As String = (If(settings.PreferredAreaFilterId, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(preferredAreaFilterId) Then
                settings.PreferredAreaFilterId = String.Empty
                Return
            End If

            Dim parsedAreaId As Guid
            If Guid.TryParse(preferredAreaFilterId, parsedAreaId) Then
                settings.PreferredAreaFilterId = parsedAreaId.ToString("D")
            Else
                settings.PreferredAreaFilterId = String.Empty
            End If
        End Sub

        ''' <summary>
        ''' Entry Ids are normalized before the duplicate check, so two spellings of the same Guid
        ''' are caught. The set filled here is then used by the tombstone validation.
        ''' </summary>
        Private Shared Sub ValidateVaultEntry(entry As NoteItemPayload, uniqueIds As HashSet(Of String))
            If entry Is Nothing Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen leeren Eintrag.")
            End If
            entry.Id = NormalizeRequiredGuid(entry.Id, "Ein Notizen-Eintrag besitzt eine ungültige Id.")
            If Not uniqueIds.Add(entry.Id) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält doppelte Eintrags-Ids.")
            End If
            If Not String.Equals(entry.ItemType, NotesVaultItemType, StringComparison.Ordinal) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen nicht unterstützten Eintragstyp.")
            End If
            ' AreaId and CategoryId may be blank and are then stored as the empty string. Only
            ' their Guid format is checked; whether they name an existing area or category is not.
            entry.AreaId = NormalizeOptionalGuid(entry.AreaId, "Bereichs-Id eines Notizen-Eintrags ist ungültig.")
            entry.CategoryId = NormalizeOptionalGuid(entry.CategoryId, "Kategorie-Id eines Notizen-Eintrags ist ungültig.")
            ' The name snapshots and the title may be Nothing, which ValidateTextLength lets
            ' through. The lengths are counted in UTF-16 characters, with byte limits only for the
            ' content.
            ValidateTextLength(entry.AreaNameSnapshot, MaxAreaNameChars, "Bereichs-Snapshot")
            ValidateTextLength(entry.CategoryNameSnapshot, MaxCategoryNameChars, "Kategorie-Snapshot")
            ValidateTextLength(entry.Title, MaxTitleChars, "Titel")
            ValidateByteLength(entry.ContentUtf8, MaxContentBytes, "Notizinhalt")
        End Sub


        ''' <summary>
        ''' activeEntryIds and tombstoneIds may be Nothing, in which case the corresponding check is
        ''' skipped.
        ''' </summary>
        Private Shared Sub ValidateVaultTombstone(tombstone As VaultItemTombstonePayload, activeEntryIds As HashSet(Of String), tombstoneIds As HashSet(Of String))
            If tombstone Is Nothing Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen leeren Tombstone.")
            End If
            tombstone.Id = NormalizeRequiredGuid(tombstone.Id, "Ein Tombstone besitzt eine ungültige Id.")
            ' An Id that is both a live entry and a tombstone would mark an existing note as
            ' deleted, so such a file is rejected.
            If activeEntryIds IsNot Nothing AndAlso activeEntryIds.Contains(tombstone.Id) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen Tombstone zu einem aktiven Eintrag.")
            End If
            If tombstoneIds IsNot Nothing AndAlso Not tombstoneIds.Add(tombstone.Id) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält doppelte Tombstone-Ids.")
            End If
            If Not String.Equals(tombstone.ItemType, NotesVaultItemType, StringComparison.Ordinal) Then
                Throw New InvalidDataException("Die Notizen-Datei enthält einen nicht unterstützten Tombstone-Typ.")
            End If
            If tombstone.DeletedAtUtc = DateTime.MinValue Then
                Throw New InvalidDataException("Löschzeit eines Tombstones fehlt.")
            End If
        End Sub

        ''' <summary>
        ''' Accepts any format that Guid.TryParse understands and always returns the hyphenated
        ''' lower-case "D" form. Nothing, blank or unparseable input throws with the given message.
        ''' </summary>
        Private Shared Function NormalizeRequiredGuid(value As String, errorMessage As String) As String
            Dim parsed As Guid
            If Not Guid.TryParse(value, parsed) Then
                Throw New InvalidDataException(errorMessage)
            End If
            Return parsed.ToString("D")
        End Function

        ''' <summary>
        ''' Blank input, including Nothing, becomes the empty string. Anything else must parse as a
        ''' Guid or it throws.
        ''' </summary>
        Private Shared Function NormalizeOptionalGuid(value As String, errorMessage As String) As String
            Dim optionalGuidText As String = (If(value, String.Empty)).Trim()
            If String.IsNullOrWhiteSpace(optionalGuidText) Then
                Return String.Empty
            End If
            Return NormalizeRequiredGuid(optionalGuidText, errorMessage)
        End Function

        ''' <summary>
        ''' Nothing counts as valid here; callers that require a value check for it separately.
        ''' </summary>
        Private Shared Sub ValidateTextLength(value As String, maxChars As Integer, fieldName As String)
            If value Is Nothing Then
                Return
            End If

            If value.Length > maxChars Then
                Throw New InvalidDataException(fieldName & " der Notizen-Vault ist ungewöhnlich groß.")
            End If
        End Sub

        ''' <summary>
        ''' Nothing passes, and the limit applies to the array's byte length.
        ''' </summary>
        Private Shared Sub ValidateByteLength(value As Byte(), maxBytes As Integer, fieldName As String)
            If value Is Nothing Then
                Return
            End If

            If value.Length > maxBytes Then
                Throw New InvalidDataException(fieldName & " der Notizen-Vault ist ungewöhnlich groß.")
            End If
        End Sub

        ''' <summary>
        ''' This is shared by the create, load, save and rewrap paths for both decrypted and freshly
        ''' serialized JSON. Empty data counts as a missing payload.
        ''' </summary>
        Private Shared Sub ValidatePlainPayloadSize(payloadPlain As Byte())
            If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
                Throw New InvalidDataException("Notizen-Payload fehlt.")
            End If
            If payloadPlain.Length > MaxPlainPayloadBytes Then
                Throw New InvalidDataException("Der entschlüsselte Notizen-Payload ist ungewöhnlich groß.")
            End If
        End Sub

        ''' <summary>
        ''' Reads the whole file into one exactly sized array. The size limits are checked before
        ''' allocating, and a file that changes length while being read is detected.
        ''' </summary>
        Private Shared Function ReadFileLimited(filePath As String) As Byte()
            Dim fileInfo As New FileInfo(filePath)
            If Not fileInfo.Exists Then
                Throw New FileNotFoundException("Die Notizen-Datei wurde nicht gefunden.", filePath)
            End If
            If fileInfo.Length <= 0 Then
                Throw New InvalidDataException("Die Notizen-Datei ist leer.")
            End If
            If fileInfo.Length > MaxVaultFileBytes Then
                Throw New InvalidDataException("Die Notizen-Datei ist ungewöhnlich groß.")
            End If

            ' VB array bounds are inclusive. For a 1,000-byte file this declares indices 0 to 999,
            ' exactly 1,000 bytes, and the earlier limit keeps the length within Integer range for
            ' CInt.
            Dim data(CInt(fileInfo.Length - 1)) As Byte
            Dim index As Integer = 0
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 64 * 1024, FileOptions.SequentialScan)
                ' Stream.Read may return fewer bytes than asked for, so the loop continues until
                ' the array is full. A zero return means the file became shorter than FileInfo
                ' reported.
                While index < data.Length
                    Dim readCount As Integer = stream.Read(data, index, data.Length - index)
                    If readCount <= 0 Then
                        Throw New EndOfStreamException("Die Notizen-Datei wurde während des Lesens verändert.")
                    End If
                    index += readCount
                End While
                ' One more byte after the array is full means the file grew after its length was
                ' taken, so the snapshot would be incomplete.
                If stream.ReadByte() <> -1 Then
                    Throw New IOException("Die Notizen-Datei wurde während des Lesens verändert.")
                End If
            End Using
            Return data
        End Function

        Private Shared Function AcquireVaultWriteLock(filePath As String) As FileStream
            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If
            ' Locking a side file instead of the vault itself leaves the vault free to be read,
            ' and replaced by File.Replace, while the lock is held.
            Dim lockPath As String = filePath & ".lock"
            Try
                ' DeleteOnClose removes the lock file when the stream is disposed, and a buffer
                ' size of 1 turns off meaningful buffering. If another process already holds the
                ' file, the resulting IOException is rethrown with a clearer message.
                Return New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, 1, FileOptions.DeleteOnClose)
            Catch ex As IOException
                Throw New IOException("Die Notizen-Datei wird bereits von einer anderen Heimdall-Instanz bearbeitet.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Writes the new bytes to a uniquely named temp file next to the target, flushes them to
        ''' disk and only then swaps them into place, so the target is never left partly written.
        ''' </summary>
        Private Shared Sub SaveBytesAtomic(filePath As String, encryptedData() As Byte)
            If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
                Throw New InvalidDataException("Verschlüsselte Notizen-Daten fehlen.")
            End If
            If encryptedData.Length > MaxVaultFileBytes Then
                Throw New InvalidDataException("Die verschlüsselte Notizen-Datei ist ungewöhnlich groß.")
            End If

            Dim directoryPath As String = Path.GetDirectoryName(filePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' The "N" format gives 32 hex digits without hyphens, which together with
            ' FileMode.CreateNew prevents reuse of a leftover temp file.
            Dim tempPath As String = filePath & ".tmp-" & Guid.NewGuid().ToString("N")
            Dim backupPath As String = filePath & ".bak"
            Try
                ' WriteThrough and Flush(True) ask the operating system to push the data to the
                ' storage device before the swap.
                Using stream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 64 * 1024, FileOptions.WriteThrough)
                    stream.Write(encryptedData, 0, encryptedData.Length)
                    stream.Flush(True)
                End Using

                ' The first write of a new vault has nothing to replace or back up, so it is a
                ' plain move. Later writes use Replace to keep a backup.
                If File.Exists(filePath) Then
                    If File.Exists(backupPath) Then
                        File.Delete(backupPath)
                    End If
                    ' File.Replace moves the current file to ".bak" and puts the temp file in its
                    ' place. The last argument, True, ignores metadata merge errors. Any old
                    ' backup was deleted just before, so only one generation is kept.
                    File.Replace(tempPath, filePath, backupPath, True)
                Else
                    File.Move(tempPath, filePath)
                End If
            Finally
                ' The temp file only still exists if the write or the swap failed. Errors while
                ' deleting it are swallowed so that the original exception is the one that
                ' propagates.
                If File.Exists(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                End If
            End Try
        End Sub

        ''' <summary>
        ''' A new options object is built on each call. Exact property-name matching and a nesting
        ''' limit of 16 apply to both serialization and deserialization.
        ''' </summary>
        Private Shared Function CreateJsonOptions() As JsonSerializerOptions
            Return New JsonSerializerOptions() With {
                .WriteIndented = False,
                .PropertyNameCaseInsensitive = False,
                .MaxDepth = 16
            }
        End Function

        ''' <summary>
        ''' Returns an independent copy, so wiping the copy leaves the source untouched. Nothing or
        ''' empty input yields an empty array, never Nothing.
        ''' </summary>
        Private Shared Function CloneBytes(value As Byte()) As Byte()
            If value Is Nothing OrElse value.Length = 0 Then
                Return Array.Empty(Of Byte)()
            End If
            Return DirectCast(value.Clone(), Byte())
        End Function

        ''' <summary>
        ''' Zeroes the key and salt arrays held by the derivation result, then drops the references.
        ''' Nothing is ignored, so it can run in Finally even when derivation was never reached.
        ''' </summary>
        Private Shared Sub ClearDerivation(derivation As KeyDerivationResult)
            If derivation Is Nothing Then
                Return
            End If
            SecureZeroSafe(derivation.Key)
            SecureZeroSafe(derivation.Salt)
            derivation.Key = Nothing
            derivation.Salt = Nothing
        End Sub

        ''' <summary>
        ''' Nothing and empty buffers are skipped. Otherwise CryptographicOperations.ZeroMemory
        ''' overwrites the buffer in a way the JIT does not remove as a dead store.
        ''' </summary>
        Private Shared Sub SecureZeroSafe(buffer() As Byte)
            If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
                CryptographicOperations.ZeroMemory(buffer)
            End If
        End Sub

    End Class

End Namespace
