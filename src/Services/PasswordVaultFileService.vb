' Creates, opens, saves and re-keys an encrypted password vault kept in a single .hpv file. The
' load, save and rewrap paths share one chain: check the arguments, read the file under a size
' cap, validate the header, derive a key from the master password with the header's KDF settings,
' decrypt with HeimdallCrypto, then deserialize the JSON and validate and normalize the whole
' payload. The create, save and rewrap paths hold an exclusive lock file for their whole
' read-check-write cycle and swap the target in through a temporary file. Results come back as a
' Boolean plus a German failure message. Key, salt, plaintext and ciphertext buffers are zeroed in
' Finally blocks.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports WPFLernenUI.Heimdall.Core
Imports WPFLernenUI.Heimdall.Models

Namespace Services
''' <summary>
''' Stateless, with no fields, so calls share nothing in memory; writers coordinate only through the
''' lock file.
''' </summary>
Public NotInheritable Class PasswordVaultFileService

    ''' <summary>
    ''' Required by ValidateCommonArguments and compared ignoring case, so "vault.HPV" is accepted.
    ''' </summary>
    Private Const VaultExtension As String = ".hpv"
    ''' <summary>
    ''' Written into the metadata SourceHint on every encryption and required exactly (ordinal) by
    ''' ValidateVaultMetadata on every decryption.
    ''' </summary>
    Private Const VaultSourceHint As String = "Heimdall Password Vault"
    ''' <summary>
    ''' Exact ItemType, case included, that every entry and tombstone must carry.
    ''' </summary>
    Private Const PasswordVaultItemType As String = "PasswordManager"
    ''' <summary>
    ''' Oldest payload version accepted on load. The newest accepted is 5, which is also the version
    ''' stamped on create and save, so a version 3 or 4 vault is written back as 5 on its next save.
    ''' </summary>
    Private Const MinSupportedPayloadVersion As Integer = 3

    ''' <summary>
    ''' Size caps: 64 MiB (67,108,864 bytes) for the encrypted file or byte input, 32 MiB for
    ''' decrypted JSON, and 64 KiB for the header's metadata block. The file cap also keeps the CInt
    ''' conversion in ReadFileLimited inside Integer range.
    ''' </summary>
    Private Const MaxVaultFileBytes As Long = 64L * 1024L * 1024L
    Private Const MaxPlainPayloadBytes As Integer = 32 * 1024 * 1024
    Private Const MaxMetadataBytes As UInteger = 64 * 1024

    ''' <summary>
    ''' Count limits, checked in ValidateVaultPayload before any per-item validation, so an
    ''' oversized list is rejected without walking it.
    ''' </summary>
    Private Const MaxEntries As Integer = 20000
    Private Const MaxTombstones As Integer = 50000
    Private Const MaxAreas As Integer = 500
    Private Const MaxCategories As Integer = 5000

    ''' <summary>
    ''' Per-field limits. The Chars values are compared with String.Length (UTF-16 code units) by
    ''' ValidateTextLength, and the Bytes values with array length by ValidateByteLength.
    ''' </summary>
    Private Const MaxIdChars As Integer = 128
    Private Const MaxAreaNameChars As Integer = 128
    Private Const MaxCategoryNameChars As Integer = 256
    Private Const MaxTitleChars As Integer = 512
    Private Const MaxUserNameChars As Integer = 2048
    Private Const MaxEmailChars As Integer = 2048
    Private Const MaxUrlChars As Integer = 8192
    Private Const MaxNotesChars As Integer = 1024 * 1024
    Private Const MaxSecretBytes As Integer = 64 * 1024
    Private Const MaxPinBytes As Integer = 4 * 1024
    Private Const MaxTotpBytes As Integer = 16 * 1024
    Private Const MaxRecoveryCodesBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' Private constructor: the type is only a set of shared functions and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new vault with three default areas, ten categories per area, revision 0 and no
    ''' entries, then encrypts and writes it. On success it returns True and the in-memory vault. On
    ''' failure vault is Nothing and failureReason holds a message; the vault file itself is only
    ''' written by the final SaveBytesAtomic call.
    ''' </summary>
    Public Shared Function CreateNewVaultFile(filePath As String,
                                              preferredVaultId As String,
                                              masterPasswordBytes As Byte(),
                                              ByRef vault As PasswordVaultPayload,
                                              ByRef failureReason As String) As Boolean

        ' Out parameters are reset first, so a False return never leaves a value the caller passed
        ' in.
        vault = Nothing
        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        Dim payloadPlain As Byte() = Nothing
        Dim encryptedVaultData As Byte() = Nothing
        Dim derivation As KeyDerivationResult = Nothing
        Dim saltCopy As Byte() = Nothing

        Try
            ' The lock is taken before the existence check, so two instances cannot both see the
            ' file missing and both create it. End Using, Return or an exception disposes the
            ' lock.
            Using AcquireVaultWriteLock(filePath)
                If File.Exists(filePath) Then
                    failureReason = "Die Passwortmanager-Datei existiert bereits."
                    Return False
                End If

                Dim nowUtc = DateTime.UtcNow
                ' A valid GUID in any form Guid.TryParse accepts is kept but rewritten in
                ' lowercase hyphenated D form. Null, blank or unparsable input gets a fresh GUID.
                ' Example: "{AAAAAAAA-BBBB-CCCC-DDDD-EEEEEEEEEEEE}" becomes
                ' "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee".
                Dim normalizedVaultId = If(preferredVaultId, String.Empty).Trim()

                Dim parsedVaultGuid As Guid
                If Not Guid.TryParse(normalizedVaultId, parsedVaultGuid) Then
                    normalizedVaultId = Guid.NewGuid().ToString("D")
                Else
                    normalizedVaultId = parsedVaultGuid.ToString("D")
                End If

                ' Categories are built from the areas just created, so each default category's
                ' AreaId names an existing area, as ValidateCategoryDefinition requires.
                Dim defaultAreas = CreateDefaultAreas(nowUtc)
                Dim defaultCategories = CreateDefaultCategories(defaultAreas, nowUtc)

                ' LastCleanupUtc stays at MinValue, which ValidateVaultPayload leaves untouched.
                ' CreatedAtUtc and UpdatedAtUtc must not be MinValue or validation would throw.
                vault = New PasswordVaultPayload() With {
                    .PayloadType = "HeimdallPasswordVault",
                    .PayloadVersion = 5,
                    .VaultId = normalizedVaultId,
                    .Revision = 0L,
                    .CreatedAtUtc = nowUtc,
                    .UpdatedAtUtc = nowUtc,
                    .CleanupGeneration = 0L,
                    .LastCleanupUtc = DateTime.MinValue,
                    .Areas = defaultAreas,
                    .Categories = defaultCategories,
                    .Settings = New PasswordVaultSettingsPayload() With {
                        .PreferredAreaFilterId = String.Empty
                    },
                    .Entries = New List(Of VaultItemPayload)(),
                    .Tombstones = New List(Of VaultItemTombstonePayload)()
                }

                ' The new vault runs through the same checks a later load will apply, so a file
                ' that could not be opened again is not written.
                ValidateVaultPayload(vault)
                payloadPlain = SerializeVault(vault)
                ValidatePlainPayloadSize(payloadPlain)

                ' KeyDerivationService supplies the key and salt. The KDF name, cost values and
                ' salt go into the header so that DeriveVaultKey can recompute the same key on
                ' load.
                derivation = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                ' The header gets its own copy of the salt because ClearDerivation zeroes
                ' derivation.Salt in Finally; both copies are zeroed there.
                saltCopy = CloneBytes(derivation.Salt)

                Dim kdfHeaderInfo = New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = derivation.KdfName,
                    .MemoryKiB = derivation.MemoryKiB,
                    .Iterations = derivation.Iterations,
                    .Parallelism = derivation.Parallelism,
                    .Salt = saltCopy
                }

                ' The vault id is stored as the metadata BatchId, and ValidateVaultMetadata
                ' compares it with the payload on every load.
                Dim metadata = CreateVaultMetadata(filePath, vault.VaultId)
                encryptedVaultData = HeimdallCrypto.EncryptBytesWithMetadata(
                    payloadPlain,
                    derivation.Key,
                    HeimdallCrypto.TypeFlags.GenericData,
                    metadata,
                    kdfHeaderInfo)

                ' Goes through a temporary file followed by a replace or move, so an interrupted
                ' write does not leave a half-written vault at filePath.
                SaveBytesAtomic(filePath, encryptedVaultData)
                Return True
            End Using

        Catch ex As CryptographicException
            ' Each catch turns an exception into a False return. Crypto errors and unexpected
            ' errors get fixed messages, while InvalidDataException and IOException pass on their
            ' own message, which the validators and the lock code write in German.
            vault = Nothing
            failureReason = "Die Passwortmanager-Datei konnte nicht verschlüsselt werden."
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
            failureReason = "Passwortmanager-Datei konnte nicht erstellt werden: " & ex.Message
            Return False
        Finally
            ' Runs on success and on failure. The returned vault is not cleared, because on
            ' success the caller owns it.
            ClearDerivation(derivation)
            SecureZeroSafe(saltCopy)
            SecureZeroSafe(payloadPlain)
            SecureZeroSafe(encryptedVaultData)
        End Try
    End Function

    ''' <summary>
    ''' Opens an existing vault with the master password without taking the write lock. On success
    ''' the vault has been validated and normalized in place: GUIDs are in D form and null lists are
    ''' replaced with empty ones. On failure vault is Nothing.
    ''' </summary>
    Public Shared Function LoadVaultWithPassword(filePath As String,
                                                 masterPasswordBytes As Byte(),
                                                 ByRef vault As PasswordVaultPayload,
                                                 ByRef failureReason As String) As Boolean

        vault = Nothing
        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        ' Early check for a clear message. ReadFileLimited checks again because the file can
        ' disappear in between.
        If Not File.Exists(filePath) Then
            failureReason = "Die Passwortmanager-Datei wurde nicht gefunden."
            Return False
        End If

        Dim encryptedVaultData As Byte() = Nothing
        Dim derivedKey As Byte() = Nothing
        Dim plainPayload As Byte() = Nothing

        Try
            encryptedVaultData = ReadFileLimited(filePath)

            ' The header is validated before key derivation, so out-of-range KDF costs or
            ' oversized length fields read from the file are rejected before the costly Argon2id
            ' step.
            Dim header = HeimdallCrypto.TryReadHeader(encryptedVaultData)
            ValidateVaultHeader(header)

            derivedKey = DeriveVaultKey(masterPasswordBytes, header)

            Dim loadedMetadata As HeimdallCrypto.EntryMetadata = Nothing
            ' Any CryptographicException from here, whatever its cause, is reported with the
            ' single message covering a wrong password or an altered file.
            plainPayload = HeimdallCrypto.DecryptBytesWithMetadata(
                encryptedVaultData,
                derivedKey,
                loadedMetadata)

            ' Plaintext size is checked before JSON parsing, so oversized plaintext never reaches
            ' the serializer.
            ValidatePlainPayloadSize(plainPayload)
            vault = DeserializeVault(plainPayload)
            ValidateVaultPayload(vault)
            ' Metadata is compared after ValidateVaultPayload because that call rewrites VaultId
            ' in D form, the same form in which BatchId was written.
            ValidateVaultMetadata(loadedMetadata, vault.VaultId)

            Return True

        Catch ex As CryptographicException
            ' vault is non-Nothing here when deserialization succeeded but a later check threw.
            ' Its entries' secret buffers are zeroed before it is dropped.
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Die Passwortmanager-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
            Return False
        Catch ex As JsonException
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Der Inhalt der Passwortmanager-Datei ist ungültig."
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
            failureReason = "Passwortmanager-Datei konnte nicht geladen werden: " & ex.Message
            Return False
        Finally
            ' encryptedVaultData is a buffer this method read itself, so zeroing it does not touch
            ' caller data.
            SecureZeroSafe(encryptedVaultData)
            SecureZeroSafe(derivedKey)
            SecureZeroSafe(plainPayload)
        End Try
    End Function

    ''' <summary>
    ''' Same pipeline as LoadVaultWithPassword but over ciphertext already in memory. No path,
    ''' extension, password-size or lock checks apply; only presence of the password and input, and
    ''' the input's size, are checked.
    ''' </summary>
    Public Shared Function LoadVaultWithPasswordFromBytes(encryptedDataSource As Byte(),
                                                           masterPasswordBytes As Byte(),
                                                           ByRef vault As PasswordVaultPayload,
                                                           ByRef failureReason As String) As Boolean

        vault = Nothing
        failureReason = Nothing

        If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
            failureReason = "Masterpasswort fehlt."
            Return False
        End If

        If encryptedDataSource Is Nothing OrElse encryptedDataSource.Length = 0 Then
            failureReason = "Verschlüsselte Passwortmanager-Daten fehlen."
            Return False
        End If

        ' With no file to measure, the input length itself is capped at the 64 MiB limit that
        ' ReadFileLimited enforces.
        If encryptedDataSource.Length > MaxVaultFileBytes Then
            failureReason = "Die verschlüsselte Passwortmanager-Datei ist ungewöhnlich groß."
            Return False
        End If

        Dim encryptedVaultData As Byte() = Nothing
        Dim derivedKey As Byte() = Nothing
        Dim plainPayload As Byte() = Nothing

        Try
            ' Works on a private copy so that zeroing in Finally does not wipe the caller's
            ' buffer.
            encryptedVaultData = CloneBytes(encryptedDataSource)

            Dim header = HeimdallCrypto.TryReadHeader(encryptedVaultData)
            ValidateVaultHeader(header)

            derivedKey = DeriveVaultKey(masterPasswordBytes, header)

            Dim loadedMetadata As HeimdallCrypto.EntryMetadata = Nothing
            plainPayload = HeimdallCrypto.DecryptBytesWithMetadata(
                encryptedVaultData,
                derivedKey,
                loadedMetadata)

            ValidatePlainPayloadSize(plainPayload)
            vault = DeserializeVault(plainPayload)
            ValidateVaultPayload(vault)
            ValidateVaultMetadata(loadedMetadata, vault.VaultId)

            Return True

        Catch ex As CryptographicException
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Die Passwortmanager-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
            Return False
        Catch ex As JsonException
            ClearSensitiveData(vault)
            vault = Nothing
            failureReason = "Der Inhalt der Passwortmanager-Datei ist ungültig."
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
            failureReason = "Passwortmanager-Datei konnte nicht aus dem RAM geladen werden: " & ex.Message
            Return False
        Finally
            SecureZeroSafe(encryptedVaultData)
            SecureZeroSafe(derivedKey)
            SecureZeroSafe(plainPayload)
        End Try
    End Function

    ''' <summary>
    ''' Writes the caller's edited vault back under optimistic concurrency. Inside the lock the
    ''' current file is decrypted and validated again, and the write goes ahead only if the file
    ''' still holds the same vault id and revision. On success Revision is one higher and
    ''' UpdatedAtUtc is the save time. The caller's vault is also normalized in place by
    ''' ValidateVaultPayload.
    ''' </summary>
    Public Shared Function SaveVaultWithPassword(filePath As String,
                                                 masterPasswordBytes As Byte(),
                                                 vault As PasswordVaultPayload,
                                                 ByRef failureReason As String) As Boolean

        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, masterPasswordBytes, failureReason) Then
            Return False
        End If

        If vault Is Nothing Then
            failureReason = "Passwortmanager-Payload fehlt."
            Return False
        End If

        If Not File.Exists(filePath) Then
            failureReason = "Die Passwortmanager-Datei wurde nicht gefunden."
            Return False
        End If

        Dim encryptedVaultData As Byte() = Nothing
        Dim currentPlainPayload As Byte() = Nothing
        Dim newPlainPayload As Byte() = Nothing
        Dim reencryptedVaultData As Byte() = Nothing
        Dim currentDerivedKey As Byte() = Nothing
        Dim derivation As KeyDerivationResult = Nothing
        Dim saltCopy As Byte() = Nothing
        Dim loadedVault As PasswordVaultPayload = Nothing

        ' Kept so the catches can undo the revision bump and timestamp if a later step fails,
        ' letting the caller retry with the same object.
        Dim previousRevision = vault.Revision
        Dim previousUpdatedAtUtc = vault.UpdatedAtUtc

        Try
            Using AcquireVaultWriteLock(filePath)
                encryptedVaultData = ReadFileLimited(filePath)

                Dim header = HeimdallCrypto.TryReadHeader(encryptedVaultData)
                ValidateVaultHeader(header)

                ' Decrypting the current file with the given password also confirms that the
                ' password still opens the file before anything is overwritten.
                currentDerivedKey = DeriveVaultKey(masterPasswordBytes, header)

                Dim loadedMetadata As HeimdallCrypto.EntryMetadata = Nothing
                currentPlainPayload = HeimdallCrypto.DecryptBytesWithMetadata(
                    encryptedVaultData,
                    currentDerivedKey,
                    loadedMetadata)

                ValidatePlainPayloadSize(currentPlainPayload)
                loadedVault = DeserializeVault(currentPlainPayload)
                ValidateVaultPayload(loadedVault)
                ValidateVaultMetadata(loadedMetadata, loadedVault.VaultId)

                ' The caller's vault passes the same validation as a loaded one. This also
                ' normalizes its VaultId, so the ordinal comparison below is not affected by case
                ' or braces.
                ValidateVaultPayload(vault)

                If Not String.Equals(loadedVault.VaultId, vault.VaultId, StringComparison.Ordinal) Then
                    failureReason = "Der geladene Tresor und die Zieldatei stimmen nicht überein."
                    Return False
                End If

                ' Optimistic concurrency check. Example: the caller loaded revision 7. If the file
                ' still has 7, the save writes 8. If another instance already saved 8, the
                ' revisions differ and this save is refused without writing.
                If loadedVault.Revision <> vault.Revision Then
                    failureReason = "Die Passwortmanager-Datei wurde zwischenzeitlich geändert. Bitte neu laden, bevor erneut gespeichert wird."
                    Return False
                End If

                ' Guards the increment below, since adding 1 to Long.MaxValue would overflow.
                If vault.Revision = Long.MaxValue Then
                    Throw New InvalidDataException("Die Revisionsnummer der Passwortmanager-Datei ist ungültig.")
                End If

                ' Type and version are stamped, so payloads of version 3 or 4 are written back as
                ' version 5.
                vault.PayloadType = "HeimdallPasswordVault"
                vault.PayloadVersion = 5
                vault.Revision += 1L
                vault.UpdatedAtUtc = DateTime.UtcNow

                newPlainPayload = SerializeVault(vault)
                ValidatePlainPayloadSize(newPlainPayload)

                ' Each save calls CreateDerivedKey again rather than reusing currentDerivedKey,
                ' and writes the resulting KDF settings into the new header.
                derivation = KeyDerivationService.CreateDerivedKey(masterPasswordBytes)
                saltCopy = CloneBytes(derivation.Salt)

                Dim kdfHeaderInfo = New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = derivation.KdfName,
                    .MemoryKiB = derivation.MemoryKiB,
                    .Iterations = derivation.Iterations,
                    .Parallelism = derivation.Parallelism,
                    .Salt = saltCopy
                }

                Dim metadata = CreateVaultMetadata(filePath, vault.VaultId)
                reencryptedVaultData = HeimdallCrypto.EncryptBytesWithMetadata(
                    newPlainPayload,
                    derivation.Key,
                    HeimdallCrypto.TypeFlags.GenericData,
                    metadata,
                    kdfHeaderInfo)

                SaveBytesAtomic(filePath, reencryptedVaultData)
                Return True
            End Using

        Catch ex As CryptographicException
            ' Revision and UpdatedAtUtc are restored so the caller's counter matches the file
            ' again, and a retry passes the revision check.
            vault.Revision = previousRevision
            vault.UpdatedAtUtc = previousUpdatedAtUtc
            failureReason = "Die Passwortmanager-Datei konnte mit dem Masterpasswort nicht geöffnet werden oder wurde verändert."
            Return False
        Catch ex As JsonException
            vault.Revision = previousRevision
            vault.UpdatedAtUtc = previousUpdatedAtUtc
            failureReason = "Der Inhalt der Passwortmanager-Datei ist ungültig."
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
            failureReason = "Passwortmanager-Datei konnte nicht gespeichert werden: " & ex.Message
            Return False
        Finally
            ' loadedVault serves only for comparison; its secrets are zeroed whether or not the
            ' save succeeded.
            ClearSensitiveData(loadedVault)

            SecureZeroSafe(encryptedVaultData)
            SecureZeroSafe(currentPlainPayload)
            SecureZeroSafe(newPlainPayload)
            SecureZeroSafe(reencryptedVaultData)
            SecureZeroSafe(currentDerivedKey)
            ClearDerivation(derivation)
            SecureZeroSafe(saltCopy)
        End Try
    End Function

    ''' <summary>
    ''' Changes the master password. The file is decrypted and fully validated with the old
    ''' password, and the ciphertext is then handed to RewrapEnvelope with the old key, a new key
    ''' and new KDF header settings. The payload is not re-serialized here, so this method leaves
    ''' its Revision and content unchanged.
    ''' </summary>
    Public Shared Function RewrapVaultPassword(filePath As String,
                                               oldMasterPasswordBytes As Byte(),
                                               newMasterPasswordBytes As Byte(),
                                               ByRef failureReason As String) As Boolean

        failureReason = Nothing

        If Not ValidateCommonArguments(filePath, oldMasterPasswordBytes, failureReason) Then
            Return False
        End If

        If newMasterPasswordBytes Is Nothing OrElse newMasterPasswordBytes.Length = 0 Then
            failureReason = "Neues Masterpasswort fehlt."
            Return False
        End If

        Dim encryptedVaultData As Byte() = Nothing
        Dim rewrappedVaultData As Byte() = Nothing
        Dim currentDerivedKey As Byte() = Nothing
        Dim derivation As KeyDerivationResult = Nothing
        Dim newSaltCopy As Byte() = Nothing
        Dim currentPlainPayload As Byte() = Nothing
        Dim loadedVault As PasswordVaultPayload = Nothing

        Try
            Using AcquireVaultWriteLock(filePath)
                ' No File.Exists check comes first. A missing file makes ReadFileLimited throw
                ' FileNotFoundException, an IOException, and its message is reported.
                encryptedVaultData = ReadFileLimited(filePath)

                Dim header = HeimdallCrypto.TryReadHeader(encryptedVaultData)
                ValidateVaultHeader(header)

                currentDerivedKey = DeriveVaultKey(oldMasterPasswordBytes, header)

                Dim loadedMetadata As HeimdallCrypto.EntryMetadata = Nothing
                currentPlainPayload = HeimdallCrypto.DecryptBytesWithMetadata(
                    encryptedVaultData,
                    currentDerivedKey,
                    loadedMetadata)

                ValidatePlainPayloadSize(currentPlainPayload)
                ' Decoding and validating the payload is only a check before rewrapping.
                ' loadedVault is never written and is cleared in Finally.
                loadedVault = DeserializeVault(currentPlainPayload)
                ValidateVaultPayload(loadedVault)
                ValidateVaultMetadata(loadedMetadata, loadedVault.VaultId)

                derivation = KeyDerivationService.CreateDerivedKey(newMasterPasswordBytes)
                newSaltCopy = CloneBytes(derivation.Salt)

                Dim newKdfHeaderInfo = New HeimdallCrypto.KdfHeaderInfo() With {
                    .KdfName = derivation.KdfName,
                    .MemoryKiB = derivation.MemoryKiB,
                    .Iterations = derivation.Iterations,
                    .Parallelism = derivation.Parallelism,
                    .Salt = newSaltCopy
                }

                ' RewrapEnvelope receives the original ciphertext, not the plaintext, together
                ' with both keys.
                rewrappedVaultData = HeimdallCrypto.RewrapEnvelope(
                    encryptedVaultData,
                    currentDerivedKey,
                    derivation.Key,
                    newKdfHeaderInfo)

                SaveBytesAtomic(filePath, rewrappedVaultData)
                Return True
            End Using

        Catch ex As CryptographicException
            ' Here a crypto failure is reported as a wrong old password or an altered file.
            failureReason = "Das bisherige Masterpasswort ist falsch oder die Passwortmanager-Datei wurde verändert."
            Return False
        Catch ex As InvalidDataException
            failureReason = ex.Message
            Return False
        Catch ex As IOException
            failureReason = ex.Message
            Return False
        Catch ex As Exception
            failureReason = "Passwortmanager-Datei konnte nicht neu gewrappt werden: " & ex.Message
            Return False
        Finally
            ClearSensitiveData(loadedVault)
            SecureZeroSafe(encryptedVaultData)
            SecureZeroSafe(rewrappedVaultData)
            SecureZeroSafe(currentDerivedKey)
            SecureZeroSafe(currentPlainPayload)
            ClearDerivation(derivation)
            SecureZeroSafe(newSaltCopy)
        End Try
    End Function

    ''' <summary>
    ''' Zeroes the four secret byte arrays of each non-null entry in place, replaces them with empty
    ''' arrays, blanks Notes and empties the Entries list. Strings cannot be zeroed in memory, so
    ''' Notes is only dropped. Titles, user names, URLs, areas and categories are not touched.
    ''' Nothing, or a vault whose Entries is Nothing, returns at once.
    ''' </summary>
    Public Shared Sub ClearSensitiveData(vault As PasswordVaultPayload)
        If vault Is Nothing OrElse vault.Entries Is Nothing Then
            Return
        End If

        For Each item In vault.Entries
            If item Is Nothing Then Continue For
            SecureZeroSafe(item.SecretUtf8)
            SecureZeroSafe(item.PinUtf8)
            SecureZeroSafe(item.TotpSecretUtf8)
            SecureZeroSafe(item.RecoveryCodesUtf8)

            item.SecretUtf8 = Array.Empty(Of Byte)()
            item.PinUtf8 = Array.Empty(Of Byte)()
            item.TotpSecretUtf8 = Array.Empty(Of Byte)()
            item.RecoveryCodesUtf8 = Array.Empty(Of Byte)()
            item.Notes = String.Empty
        Next

        ' After this the vault holds no entries at all, so saving it would write an empty entry
        ' list.
        vault.Entries.Clear()
    End Sub

    ''' <summary>
    ''' Creates the three default areas with new GUIDs and SortOrder 0, 1 and 2 in list order.
    ''' </summary>
    Private Shared Function CreateDefaultAreas(nowUtc As DateTime) As List(Of VaultAreaDefinition)
        Dim result As New List(Of VaultAreaDefinition)()
        Dim names = {"Privat", "Firma", "Verein"}

        For index As Integer = 0 To names.Length - 1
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
    ''' Creates one set of the ten default category names for each area, each with its own GUID and
    ''' with SortOrder 0 to 9 within its area. With the three default areas this gives 30
    ''' categories. A name may repeat across areas because uniqueness is keyed by AreaId plus name.
    ''' </summary>
    Private Shared Function CreateDefaultCategories(areas As List(Of VaultAreaDefinition), nowUtc As DateTime) As List(Of VaultCategoryDefinition)
        Dim result As New List(Of VaultCategoryDefinition)()
        Dim categoryNames = {
            "Login",
            "E-Mail",
            "Banking",
            "Shopping",
            "Social Media",
            "Server",
            "Software",
            "Lizenz",
            "Router / Netzwerk",
            "Sonstiges"
        }

        For Each area In areas
            For index As Integer = 0 To categoryNames.Length - 1
                result.Add(New VaultCategoryDefinition() With {
                    .Id = Guid.NewGuid().ToString("D"),
                    .AreaId = area.Id,
                    .Name = categoryNames(index),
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
    ''' Checks shared by the file-based operations: a non-blank path, the .hpv extension in any
    ''' case, and a master password of 1 to 1,048,576 bytes. On the first failed rule it sets
    ''' failureReason and returns False.
    ''' </summary>
    Private Shared Function ValidateCommonArguments(filePath As String,
                                                    masterPasswordBytes As Byte(),
                                                    ByRef failureReason As String) As Boolean

        If String.IsNullOrWhiteSpace(filePath) Then
            failureReason = "Pfad der Passwortmanager-Datei fehlt."
            Return False
        End If

        ' Example: "vault.hpv.bak" fails because GetExtension returns ".bak".
        If Not String.Equals(Path.GetExtension(filePath), VaultExtension, StringComparison.OrdinalIgnoreCase) Then
            failureReason = "Die Passwortmanager-Datei muss die Endung .hpv besitzen."
            Return False
        End If

        If masterPasswordBytes Is Nothing OrElse masterPasswordBytes.Length = 0 Then
            failureReason = "Masterpasswort der aktiven Sitzung fehlt."
            Return False
        End If

        If masterPasswordBytes.Length > 1024 * 1024 Then
            failureReason = "Masterpasswortdaten sind ungewöhnlich groß."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rejects the file before any key derivation unless the header shows generic data, the
    ''' direct-password Argon2id key mode, the KDF name Argon2id (any case), KDF parameters that
    ''' KeyDerivationService accepts, and metadata and content lengths within their caps. Every
    ''' rejection is an InvalidDataException, so callers show its message.
    ''' </summary>
    Private Shared Sub ValidateVaultHeader(header As HeimdallCrypto.HeaderInfo)
        If header Is Nothing Then
            Throw New InvalidDataException("Die Passwortmanager-Datei besitzt keinen gültigen Header.")
        End If

        If header.TypeFlag <> HeimdallCrypto.TypeFlags.GenericData Then
            Throw New InvalidDataException("Die ausgewählte Datei ist keine Passwortmanager-Datei.")
        End If

        If header.KeyMode <> HeimdallCrypto.KeySourceMode.DirectPasswordArgon2id Then
            Throw New InvalidDataException("Die Passwortmanager-Datei verwendet keinen passwortbasierten Schlüsselmodus.")
        End If

        If Not String.Equals(header.KdfName, "Argon2id", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei verwendet ein nicht unterstütztes KDF-Verfahren.")
        End If

        ' An ArgumentException from the parameter check is wrapped so that it reaches the
        ' InvalidDataException catch rather than the generic one.
        Try
            KeyDerivationService.ValidateParameters(
                header.KdfSalt,
                header.KdfMemoryKiB,
                header.KdfIterations,
                header.KdfParallelism)
        Catch ex As ArgumentException
            Throw New InvalidDataException("KDF-Parameter der Passwortmanager-Datei liegen außerhalb der Sicherheitsgrenzen.", ex)
        End Try

        If header.MetadataLength > MaxMetadataBytes Then
            Throw New InvalidDataException("Metadatenblock der Passwortmanager-Datei ist ungewöhnlich groß.")
        End If

        ' ContentLength is compared as an unsigned 64-bit value, so the Integer limit is widened
        ' with CULng instead of the header value being narrowed.
        If header.ContentLength > CULng(MaxPlainPayloadBytes) Then
            Throw New InvalidDataException("Nutzdatenblock der Passwortmanager-Datei ist ungewöhnlich groß.")
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the key from the password using only the salt and cost settings stored in the
    ''' header. It relies on ValidateVaultHeader having run first.
    ''' </summary>
    Private Shared Function DeriveVaultKey(masterPasswordBytes As Byte(),
                                           header As HeimdallCrypto.HeaderInfo) As Byte()

        Return KeyDerivationService.DeriveKey(
            masterPasswordBytes,
            header.KdfSalt,
            header.KdfMemoryKiB,
            header.KdfIterations,
            header.KdfParallelism)
    End Function

    ''' <summary>
    ''' FileName and a fresh timestamp are recorded on each write, but ValidateVaultMetadata does
    ''' not check them, so a renamed .hpv file still opens. SourceHint and BatchId are the fields
    ''' that are checked.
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
    ''' Ties the metadata returned by decryption to the decrypted payload. SourceHint must equal
    ''' VaultSourceHint and BatchId must equal the payload's normalized VaultId, both compared
    ''' ordinally.
    ''' </summary>
    Private Shared Sub ValidateVaultMetadata(metadata As HeimdallCrypto.EntryMetadata, vaultId As String)
        If metadata Is Nothing Then
            Throw New InvalidDataException("Authentifizierte Passwortmanager-Metadaten fehlen.")
        End If

        If Not String.Equals(metadata.SourceHint, VaultSourceHint, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die ausgewählte Datei besitzt nicht die Kennung eines Heimdall-Passworttresors.")
        End If

        If Not String.Equals(metadata.BatchId, vaultId, StringComparison.Ordinal) Then
            Throw New InvalidDataException("VaultId in Metadaten und Nutzdaten stimmt nicht überein.")
        End If
    End Sub

    ''' <summary>
    ''' The result is plaintext JSON, and both callers zero it in their Finally block.
    ''' </summary>
    Private Shared Function SerializeVault(vault As PasswordVaultPayload) As Byte()
        Return JsonSerializer.SerializeToUtf8Bytes(vault, CreateJsonOptions())
    End Function

    ''' <summary>
    ''' Rejects an empty or oversized buffer, then parses it. JSON consisting only of null
    ''' deserializes to Nothing and becomes an InvalidDataException. Malformed JSON raises
    ''' JsonException, which the load and save catches report with their own message.
    ''' </summary>
    Private Shared Function DeserializeVault(payloadPlain As Byte()) As PasswordVaultPayload
        If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
            Throw New InvalidDataException("Passwortmanager-Payload fehlt.")
        End If

        ValidatePlainPayloadSize(payloadPlain)

        Dim vault = JsonSerializer.Deserialize(Of PasswordVaultPayload)(payloadPlain, CreateJsonOptions())
        If vault Is Nothing Then
            Throw New InvalidDataException("Der Passwortmanager-Payload konnte nicht gelesen werden.")
        End If

        Return vault
    End Function

    ''' <summary>
    ''' Central validator for loaded and caller-supplied vaults. It throws InvalidDataException on
    ''' the first broken rule and also normalizes in place: GUIDs in D form, LastCleanupUtc in UTC,
    ''' null collections and settings replaced with empty ones, names trimmed, and missing
    ''' UpdatedAtUtc values filled from CreatedAtUtc.
    ''' </summary>
    Private Shared Sub ValidateVaultPayload(vault As PasswordVaultPayload)
        If vault Is Nothing Then
            Throw New InvalidDataException("Passwortmanager-Payload fehlt.")
        End If

        If Not String.Equals(vault.PayloadType, "HeimdallPasswordVault", StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die entschlüsselten Daten sind kein Heimdall-Passworttresor.")
        End If

        ' Accepts payload versions 3 through 5 inclusive.
        If vault.PayloadVersion < MinSupportedPayloadVersion OrElse vault.PayloadVersion > 5 Then
            Throw New InvalidDataException("Nicht unterstützte Passwortmanager-Payloadversion.")
        End If

        Dim parsedVaultId As Guid
        If Not Guid.TryParse(vault.VaultId, parsedVaultId) Then
            Throw New InvalidDataException("VaultId der Passwortmanager-Datei ist ungültig.")
        End If

        ' Writing the normalized id back means later ordinal comparisons, against the metadata
        ' BatchId and between file and caller vault, see the same text for the same GUID.
        vault.VaultId = parsedVaultId.ToString("D")

        If vault.Revision < 0L Then
            Throw New InvalidDataException("Revisionsnummer der Passwortmanager-Datei ist ungültig.")
        End If

        If vault.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit der Passwortmanager-Datei fehlt.")
        End If

        If vault.UpdatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Änderungszeit der Passwortmanager-Datei fehlt.")
        End If

        If vault.CleanupGeneration < 0L Then
            Throw New InvalidDataException("Bereinigungsgeneration der Passwortmanager-Datei ist ungültig.")
        End If

        ' MinValue means never cleaned up and is kept. Any other value is normalized to UTC kind.
        If vault.LastCleanupUtc <> DateTime.MinValue Then
            vault.LastCleanupUtc = NormalizeDateTimeToUtc(vault.LastCleanupUtc)
        End If


        ' Missing collections are replaced before the count checks, so the checks and loops below
        ' never see Nothing.
        If vault.Areas Is Nothing Then
            vault.Areas = New List(Of VaultAreaDefinition)()
        End If

        If vault.Categories Is Nothing Then
            vault.Categories = New List(Of VaultCategoryDefinition)()
        End If

        If vault.Settings Is Nothing Then
            vault.Settings = New PasswordVaultSettingsPayload()
        End If

        If vault.Entries Is Nothing Then
            vault.Entries = New List(Of VaultItemPayload)()
        End If

        If vault.Tombstones Is Nothing Then
            vault.Tombstones = New List(Of VaultItemTombstonePayload)()
        End If

        If vault.Areas.Count > MaxAreas Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält ungewöhnlich viele Bereiche.")
        End If

        If vault.Categories.Count > MaxCategories Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält ungewöhnlich viele Kategorien.")
        End If

        If vault.Entries.Count > MaxEntries Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält ungewöhnlich viele Einträge.")
        End If

        If vault.Tombstones.Count > MaxTombstones Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält ungewöhnlich viele Tombstones.")
        End If

        ' Area ids and names must be unique ignoring case. The areaIds set filled here is passed
        ' to category validation, so areas must be validated before categories.
        Dim uniqueAreaIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim uniqueAreaNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each area In vault.Areas
            ValidateAreaDefinition(area, uniqueAreaIds, uniqueAreaNames)
        Next

        Dim uniqueCategoryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim uniqueCategoryNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each category In vault.Categories
            ValidateCategoryDefinition(category, uniqueAreaIds, uniqueCategoryIds, uniqueCategoryNames)
        Next

        ' The preferred filter is normalized rather than validated. An unparsable value is cleared
        ' without error, and the id is not required to match an existing area.
        NormalizePreferredAreaFilter(vault.Settings)

        ' Entry ids collected here are reused to reject tombstones that name a live entry, so
        ' entries must be validated before tombstones.
        Dim uniqueIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each entry In vault.Entries
            ValidateVaultEntry(entry, uniqueIds)
        Next

        Dim tombstoneIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tombstone In vault.Tombstones
            ValidateVaultTombstone(tombstone, uniqueIds, tombstoneIds)
        Next
    End Sub

    ''' <summary>
    ''' Returns a UTC-kind value. Utc is returned unchanged, Local is converted with
    ''' ToUniversalTime, and Unspecified is relabeled as UTC without shifting the time. Example: an
    ''' Unspecified 10:00 stays 10:00 UTC, while a Local 10:00 in a UTC+2 zone becomes 08:00 UTC.
    ''' </summary>
    Private Shared Function NormalizeDateTimeToUtc(value As DateTime) As DateTime
        If value = DateTime.MinValue Then
            Return DateTime.MinValue
        End If

        If value.Kind = DateTimeKind.Utc Then
            Return value
        ElseIf value.Kind = DateTimeKind.Local Then
            Return value.ToUniversalTime()
        Else
            ' Unspecified kind
            Return DateTime.SpecifyKind(value, DateTimeKind.Utc)
        End If
    End Function

    ''' <summary>
    ''' Normalizes the area's Id and trims its Name. It then requires a non-blank name of at most
    ''' 128 characters, an id and a name not seen before (ignoring case), and a CreatedAtUtc. A
    ''' missing UpdatedAtUtc is set to CreatedAtUtc.
    ''' </summary>
    Private Shared Sub ValidateAreaDefinition(area As VaultAreaDefinition,
                                              areaIds As HashSet(Of String),
                                              areaNames As HashSet(Of String))

        If area Is Nothing Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen leeren Bereich.")
        End If

        area.Id = NormalizeRequiredGuid(area.Id, "Ein Bereich besitzt eine ungültige Id.")
        ' Trimming happens before the uniqueness check, so " Privat" and "privat" count as
        ' duplicates.
        area.Name = If(area.Name, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(area.Name) Then
            Throw New InvalidDataException("Ein Bereich besitzt keinen Namen.")
        End If

        ValidateTextLength(area.Name, MaxAreaNameChars, "Bereichsname")

        If Not areaIds.Add(area.Id) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält doppelte Bereichs-Ids.")
        End If

        If Not areaNames.Add(area.Name) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält doppelte Bereichsnamen.")
        End If

        If area.CreatedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Erstellungszeit eines Bereichs fehlt.")
        End If

        If area.UpdatedAtUtc = DateTime.MinValue Then
            area.UpdatedAtUtc = area.CreatedAtUtc
        End If
    End Sub

    ''' <summary>
    ''' Like ValidateAreaDefinition, plus the AreaId must name an area already added to areaIds.
    ''' Category names only have to be unique within one area.
    ''' </summary>
    Private Shared Sub ValidateCategoryDefinition(category As VaultCategoryDefinition,
                                                  areaIds As HashSet(Of String),
                                                  categoryIds As HashSet(Of String),
                                                  categoryKeys As HashSet(Of String))

        If category Is Nothing Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält eine leere Kategorie.")
        End If

        category.Id = NormalizeRequiredGuid(category.Id, "Eine Kategorie besitzt eine ungültige Id.")
        category.AreaId = NormalizeRequiredGuid(category.AreaId, "Eine Kategorie besitzt eine ungültige Bereichs-Id.")
        category.Name = If(category.Name, String.Empty).Trim()

        If Not areaIds.Contains(category.AreaId) Then
            Throw New InvalidDataException("Eine Kategorie verweist auf einen nicht vorhandenen Bereich.")
        End If

        If String.IsNullOrWhiteSpace(category.Name) Then
            Throw New InvalidDataException("Eine Kategorie besitzt keinen Namen.")
        End If

        ValidateTextLength(category.Name, MaxCategoryNameChars, "Kategoriename")

        If Not categoryIds.Add(category.Id) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält doppelte Kategorie-Ids.")
        End If

        ' The key combines the area GUID and the trimmed name and is compared ignoring case.
        ' Example: "Login" under area A and "Login" under area B give different keys and both
        ' pass, while "Login" and "login" under area A collide.
        Dim compositeKey = category.AreaId & "|" & category.Name
        If Not categoryKeys.Add(compositeKey) Then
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
    ''' Blank or unparsable ids become the empty string, and a valid one is rewritten in D form.
    ''' </summary>
    Private Shared Sub NormalizePreferredAreaFilter(settings As PasswordVaultSettingsPayload)
        If settings Is Nothing Then
            Return
        End If

        Dim preferredAreaId = If(settings.PreferredAreaFilterId, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(preferredAreaId) Then
            settings.PreferredAreaFilterId = String.Empty
            Return
        End If

        Dim parsedId As Guid
        If Guid.TryParse(preferredAreaId, parsedId) Then
            settings.PreferredAreaFilterId = parsedId.ToString("D")
        Else
            settings.PreferredAreaFilterId = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' An entry needs a GUID id that is unique among entries (ignoring case) and the exact ItemType
    ''' "PasswordManager". Area and category ids may be blank but must otherwise be GUIDs. Text and
    ''' byte fields are only length-checked, and null values pass.
    ''' </summary>
    Private Shared Sub ValidateVaultEntry(entry As VaultItemPayload, uniqueIds As HashSet(Of String))
        If entry Is Nothing Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen leeren Eintrag.")
        End If

        entry.Id = NormalizeRequiredGuid(entry.Id, "Ein Passwortmanager-Eintrag besitzt eine ungültige Id.")

        If Not uniqueIds.Add(entry.Id) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält doppelte Eintrags-Ids.")
        End If

        If Not String.Equals(entry.ItemType, PasswordVaultItemType, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen nicht unterstützten Eintragstyp.")
        End If

        ' These ids are checked only for GUID form. The code does not require them to match an
        ' area or category in this vault.
        entry.AreaId = NormalizeOptionalGuid(entry.AreaId, "Bereichs-Id eines Passwortmanager-Eintrags ist ungültig.")
        entry.CategoryId = NormalizeOptionalGuid(entry.CategoryId, "Kategorie-Id eines Passwortmanager-Eintrags ist ungültig.")

        ValidateTextLength(entry.AreaNameSnapshot, MaxAreaNameChars, "Bereichs-Snapshot")
        ValidateTextLength(entry.CategoryNameSnapshot, MaxCategoryNameChars, "Kategorie-Snapshot")
        ValidateTextLength(entry.Title, MaxTitleChars, "Titel")
        ValidateTextLength(entry.UserName, MaxUserNameChars, "Benutzername")
        ValidateTextLength(entry.Email, MaxEmailChars, "E-Mail")
        ValidateTextLength(entry.Url, MaxUrlChars, "URL")
        ValidateTextLength(entry.Notes, MaxNotesChars, "Notizen")

        ValidateByteLength(entry.SecretUtf8, MaxSecretBytes, "Passwort")
        ValidateByteLength(entry.PinUtf8, MaxPinBytes, "PIN")
        ValidateByteLength(entry.TotpSecretUtf8, MaxTotpBytes, "TOTP-Secret")
        ValidateByteLength(entry.RecoveryCodesUtf8, MaxRecoveryCodesBytes, "Wiederherstellungscodes")
    End Sub

    ''' <summary>
    ''' A tombstone needs a GUID id that is neither a live entry's id nor another tombstone's, the
    ''' same ItemType as entries, and a DeletedAtUtc. A set passed as Nothing skips its check.
    ''' </summary>
    Private Shared Sub ValidateVaultTombstone(tombstone As VaultItemTombstonePayload,
                                              activeEntryIds As HashSet(Of String),
                                              tombstoneIds As HashSet(Of String))
        If tombstone Is Nothing Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen leeren Tombstone.")
        End If

        tombstone.Id = NormalizeRequiredGuid(tombstone.Id, "Ein Tombstone besitzt eine ungültige Id.")

        If activeEntryIds IsNot Nothing AndAlso activeEntryIds.Contains(tombstone.Id) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen Tombstone zu einem aktiven Eintrag.")
        End If

        If tombstoneIds IsNot Nothing AndAlso Not tombstoneIds.Add(tombstone.Id) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält doppelte Tombstone-Ids.")
        End If

        If Not String.Equals(tombstone.ItemType, PasswordVaultItemType, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Die Passwortmanager-Datei enthält einen nicht unterstützten Tombstone-Typ.")
        End If

        If tombstone.DeletedAtUtc = DateTime.MinValue Then
            Throw New InvalidDataException("Löschzeit eines Tombstones fehlt.")
        End If
    End Sub

    ''' <summary>
    ''' Accepts any form Guid.TryParse accepts (braces, parentheses, no hyphens, any case) and
    ''' returns lowercase D form. Null or unparsable input throws with the given message.
    ''' </summary>
    Private Shared Function NormalizeRequiredGuid(value As String, errorMessage As String) As String
        Dim parsedId As Guid
        If Not Guid.TryParse(value, parsedId) Then
            Throw New InvalidDataException(errorMessage)
        End If

        Return parsedId.ToString("D")
    End Function

    ''' <summary>
    ''' Null or whitespace becomes the empty string instead of an error. Anything else is trimmed
    ''' and must then be a GUID.
    ''' </summary>
    Private Shared Function NormalizeOptionalGuid(value As String, errorMessage As String) As String
        Dim normalizedValue = If(value, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedValue) Then
            Return String.Empty
        End If

        Return NormalizeRequiredGuid(normalizedValue, errorMessage)
    End Function

    ''' <summary>
    ''' Null passes. The message is built from fieldName and is shared by area, category and entry
    ''' fields.
    ''' </summary>
    Private Shared Sub ValidateTextLength(value As String,
                                          maxChars As Integer,
                                          fieldName As String)

        If value IsNot Nothing AndAlso value.Length > maxChars Then
            Throw New InvalidDataException(fieldName & " eines Passwortmanager-Eintrags ist ungewöhnlich groß.")
        End If
    End Sub

    Private Shared Sub ValidateByteLength(value As Byte(),
                                          maxBytes As Integer,
                                          fieldName As String)

        If value IsNot Nothing AndAlso value.Length > maxBytes Then
            Throw New InvalidDataException(fieldName & " eines Passwortmanager-Eintrags ist ungewöhnlich groß.")
        End If
    End Sub

    ''' <summary>
    ''' Applied to plaintext before deserialization and after serialization, so neither direction
    ''' handles more than 32 MiB of JSON.
    ''' </summary>
    Private Shared Sub ValidatePlainPayloadSize(payloadPlain As Byte())
        If payloadPlain Is Nothing OrElse payloadPlain.Length = 0 Then
            Throw New InvalidDataException("Passwortmanager-Payload fehlt.")
        End If

        If payloadPlain.Length > MaxPlainPayloadBytes Then
            Throw New InvalidDataException("Der entschlüsselte Passwortmanager-Payload ist ungewöhnlich groß.")
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole file into one buffer sized from the length measured up front. If the file
    ''' shrinks during the read, a zero-byte Read raises EndOfStreamException. If it grew, the extra
    ''' byte found after the buffer is full raises IOException. Both are IOException types, so
    ''' callers pass the message on.
    ''' </summary>
    Private Shared Function ReadFileLimited(filePath As String) As Byte()
        Dim fileInfo As New FileInfo(filePath)

        If Not fileInfo.Exists Then
            Throw New FileNotFoundException("Die Passwortmanager-Datei wurde nicht gefunden.", filePath)
        End If

        ' An empty file is reported as invalid data rather than as a read error.
        If fileInfo.Length <= 0 Then
            Throw New InvalidDataException("Die Passwortmanager-Datei ist leer.")
        End If

        If fileInfo.Length > MaxVaultFileBytes Then
            Throw New InvalidDataException("Die Passwortmanager-Datei ist ungewöhnlich groß.")
        End If

        ' CInt cannot overflow here because the length was just capped at 64 MiB.
        Dim buffer(CInt(fileInfo.Length) - 1) As Byte
        Dim totalRead As Integer = 0

        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 64 * 1024, FileOptions.SequentialScan)
            While totalRead < buffer.Length
                Dim read = stream.Read(buffer, totalRead, buffer.Length - totalRead)
                If read <= 0 Then
                    Throw New EndOfStreamException("Die Passwortmanager-Datei wurde während des Lesens verändert.")
                End If

                totalRead += read
            End While

            ' ReadByte returns -1 only at end of stream. Any other value means the file is now
            ' longer than when it was measured.
            Dim sentinel = stream.ReadByte()
            If sentinel <> -1 Then
                Throw New IOException("Die Passwortmanager-Datei wurde während des Lesens verändert.")
            End If
        End Using

        Return buffer
    End Function


    ''' <summary>
    ''' Takes an exclusive lock by opening filePath plus ".lock" with FileShare.None. While the
    ''' returned stream is open, a second open fails with IOException, which is reported as another
    ''' instance editing the file. DeleteOnClose removes the lock file when the Using block disposes
    ''' the stream. Only the create, save and rewrap paths take this lock.
    ''' </summary>
    Private Shared Function AcquireVaultWriteLock(filePath As String) As FileStream
        ' The directory is created first so the lock file can be opened for a vault in a folder
        ' that does not exist yet.
        Dim directoryName = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryName) Then
            Directory.CreateDirectory(directoryName)
        End If

        Dim lockPath = filePath & ".lock"
        Try
            Return New FileStream(
                lockPath,
                FileMode.OpenOrCreate,
                FileAccess.ReadWrite,
                FileShare.None,
                bufferSize:=1,
                options:=FileOptions.DeleteOnClose)
        Catch ex As IOException
            Throw New IOException("Die Passwortmanager-Datei wird bereits von einer anderen Heimdall-Instanz bearbeitet.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes to a uniquely named temporary file beside the target, flushes it to disk, then swaps
    ''' it in. An existing target is replaced with File.Replace, which keeps the previous version as
    ''' filePath plus ".bak". A new target is simply moved into place.
    ''' </summary>
    Private Shared Sub SaveBytesAtomic(filePath As String, encryptedData As Byte())
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
            Throw New InvalidDataException("Verschlüsselte Passwortmanager-Daten fehlen.")
        End If

        If encryptedData.Length > MaxVaultFileBytes Then
            Throw New InvalidDataException("Die verschlüsselte Passwortmanager-Datei ist ungewöhnlich groß.")
        End If

        Dim directoryName = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryName) Then
            Directory.CreateDirectory(directoryName)
        End If

        ' The N-form GUID makes the name unique, and FileMode.CreateNew refuses to overwrite a
        ' file that already exists.
        Dim tempPath = filePath & ".tmp-" & Guid.NewGuid().ToString("N")
        Dim backupPath = filePath & ".bak"

        Try
            Using stream As New FileStream(
                tempPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None,
                64 * 1024,
                FileOptions.WriteThrough)

                stream.Write(encryptedData, 0, encryptedData.Length)
                ' Flush(True) pushes the data past operating-system buffers to disk before the
                ' swap.
                stream.Flush(True)
            End Using

            If File.Exists(filePath) Then
                ' Only one backup generation is kept. The old .bak is removed so that File.Replace
                ' can write the new one.
                If File.Exists(backupPath) Then
                    File.Delete(backupPath)
                End If

                File.Replace(tempPath, filePath, backupPath, True)
            Else
                File.Move(tempPath, filePath)
            End If
        Finally
            ' Removes the temporary file if the write or the swap failed. Delete errors are
            ' swallowed so that the original exception is the one that propagates.
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates fresh options on each call: compact output, exact-case property names and nesting
    ''' limited to 16 levels.
    ''' </summary>
    Private Shared Function CreateJsonOptions() As JsonSerializerOptions
        Return New JsonSerializerOptions() With {
            .WriteIndented = False,
            .PropertyNameCaseInsensitive = False,
            .MaxDepth = 16
        }
    End Function

    ''' <summary>
    ''' Returns a separate copy that can be zeroed independently. Null or empty input gives the
    ''' shared empty array.
    ''' </summary>
    Private Shared Function CloneBytes(value As Byte()) As Byte()
        If value Is Nothing OrElse value.Length = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        Return CType(value.Clone(), Byte())
    End Function

    ''' <summary>
    ''' Zeroes and drops the derived key and its salt. Nothing is allowed because the derivation may
    ''' never have been created.
    ''' </summary>
    Private Shared Sub ClearDerivation(derivation As KeyDerivationResult)
        If derivation IsNot Nothing Then
            SecureZeroSafe(derivation.Key)
            SecureZeroSafe(derivation.Salt)
            derivation.Key = Nothing
            derivation.Salt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Zeroes the buffer in place with CryptographicOperations.ZeroMemory. Null or empty buffers
    ''' are skipped.
    ''' </summary>
    Private Shared Sub SecureZeroSafe(buffer As Byte())
        If buffer Is Nothing OrElse buffer.Length = 0 Then
            Return
        End If

        CryptographicOperations.ZeroMemory(buffer)
    End Sub

End Class
End Namespace
